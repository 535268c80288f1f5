' Keeps two TreeViews, tvwImmissione and tvwEstrazione, in step with the Sottosistema elements
' stored flat under the Immissione and Estrazione children of the shared Chilkat node
' mFunctionXml.xmlCanaliVentilazione, each tree a five-level hierarchy under one in-memory
' TrattoEsterno root. Loaded finds or creates that node under xmlElemento, then CaricaImmissione
' and CaricaEstrazione rebuild the bound lists, linking each element to its parent through its
' Riferimento description and Riferimento_Guid. Selecting a node records its level and guid,
' clears the other tree and loads the shared datiTratto editor. The buttons add, duplicate, delete
' or clear segments by changing the XML and the lists together and then rebinding; Salva saves
' through datiTratto, and aggiornaTvw copies the saved values back into the tree. Option Compare
' Text makes every string = and Select Case comparison here case-insensitive, including guid,
' description and type-name matches.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Collections.ObjectModel
Imports C1.WPF.FlexGrid
Imports Chilkat

Public Class ucAriaDistribuzione

    ''' <summary>
    ''' Level of the current selection in one tree, set by the two SelectedItemChanged handlers:
    ''' nullo for no or unrecognised selection, esterno for the TrattoEsterno root, padre for a
    ''' DistVTrattoEsterno, figlio for a DistVTratto, and figlio1 to figlio3 for DistVTratto1 to
    ''' DistVTratto3. The button handlers switch on it to pick which level to add, duplicate or
    ''' delete.
    ''' </summary>
    Public Enum tipoSelDistV
        nullo = 0
        esterno = 1
        padre = 2
        figlio = 3
        figlio1 = 4
        figlio2 = 5
        figlio3 = 6
    End Enum

    ''' <summary>
    ''' The caller assigns this before the control loads; Loaded then replaces it with its
    ''' Ventilazione child, found or created, so afterwards it refers to that node rather than to
    ''' the element originally passed in. Salva walks from an Impianto element in the same way when
    ''' the shared node is still missing.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml = New Chilkat.Xml
    ''' <summary>
    ''' ItemsSource of tvwImmissione. CaricaImmissione clears it and adds exactly one TrattoEsterno
    ''' root, and most handlers index element 0 directly, so it must have run (through Loaded)
    ''' before any button or selection event touches this tree.
    ''' </summary>
    Private listDistribuzioniVI As List(Of TrattoEsterno) = New List(Of TrattoEsterno)
    ''' <summary>
    ''' Same role for tvwEstrazione, filled by CaricaEstrazione with one root at index 0.
    ''' </summary>
    Private listDistribuzioniVE As List(Of TrattoEsterno) = New List(Of TrattoEsterno)
    ''' <summary>
    ''' Level selected in tvwImmissione. Each selection handler resets the other tree's level to
    ''' nullo, so after a selection at most one of tipoSelImmiss and tipoSelEstraz is non-nullo,
    ''' which aggiornaTvw relies on to choose which tree to refresh.
    ''' </summary>
    Private tipoSelImmiss As tipoSelDistV = tipoSelDistV.nullo
    Private tipoSelEstraz As tipoSelDistV = tipoSelDistV.nullo

    ''' <summary>
    ''' Guid of the selected segment; an empty string when the root, nothing, or an unrecognised
    ''' item is selected, and after any delete. aggiornaTvw uses it to find both the XML element and
    ''' the tree node to refresh.
    ''' </summary>
    Private selectedGuid As String = ""

    ''' <summary>
    ''' Resolves the shared XML node first, then fills both trees, sets the buttons and hides the
    ''' editor until a segment is chosen; the order matters because loading reads
    ''' mFunctionXml.xmlCanaliVentilazione.
    ''' </summary>
    Private Sub ucAriaDistribuzione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If Not xmlElemento Is Nothing Then
            ' Two cases: xmlElemento holds a Ventilazione child, so the code descends into it and
            ' reuses or adds Distribuzione_Aria; or it is another kind of element, so both nodes
            ' are created under it. When xmlElemento is itself a Ventilazione element (matched
            ' case-insensitively) neither branch runs and the shared node keeps whatever it
            ' already held.
            If xmlElemento.HasChildWithTag("Ventilazione") Then
                ' Reassigning xmlElemento means a later Loaded, which WPF raises again each time
                ' the control is put back into a visual tree, sees the Ventilazione tag and does
                ' not nest a second Ventilazione element.
                xmlElemento = xmlElemento.GetChildWithTag("Ventilazione")
                If Not xmlElemento Is Nothing Then
                    mFunctionXml.xmlCanaliVentilazione = xmlElemento.GetChildWithTag("Distribuzione_Aria")

                    If mFunctionXml.xmlCanaliVentilazione Is Nothing Then
                        mFunctionXml.xmlCanaliVentilazione = xmlElemento.NewChild("Distribuzione_Aria", "")
                    End If
                End If
            ElseIf xmlElemento.Tag <> "Ventilazione" Then
                ' New elements start empty; Sottosistema entries appear only when a button adds
                ' them.
                xmlElemento = xmlElemento.NewChild("Ventilazione", "")
                mFunctionXml.xmlCanaliVentilazione = xmlElemento.NewChild("Distribuzione_Aria", "")
            End If
        End If

        ' Does nothing when the shared node is still Nothing, leaving both lists empty.
        leggiDistribuzioni()

        'ABILITAZIONE PULSANTI
        pulsantiImmissione()
        ' When neither tree has a selected item, both groups take the no-selection state: adding
        ' enabled, duplicating and deleting disabled.
        pulsantiEstrazione()

        ' Kept collapsed until a segment carrying a guid is selected.
        datiTratto.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Runs when tvwImmissione's selection changes. It clears tvwEstrazione first so only one tree
    ''' shows a selection, then classifies the new item by type to set tipoSelImmiss and
    ''' selectedGuid and to feed the shared datiTratto editor, and finally refreshes both button
    ''' groups.
    ''' </summary>
    Private Sub tvwImmissione_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwImmissione.SelectedItemChanged
        ' A change to Nothing is ignored, so clearing this tree from the Estrazione handler does
        ' not wipe the state that handler has just set.
        If Not e.NewValue Is Nothing Then
            unselectTreeViewItem(tvwEstrazione)
            If Not tvwImmissione.SelectedItem Is Nothing Then
                ' Keeps the rule that at most one of the two selection levels is non-nullo.
                tipoSelEstraz = tipoSelDistV.nullo
                ' Dispatch compares the item's ToString with each type's full name, which works
                ' only while these node classes keep Object.ToString's default of returning the
                ' type name; Option Compare Text makes the match case-insensitive.
                Select Case e.NewValue.ToString
                    Case GetType(TrattoEsterno).ToString
                        ' The root has no XML element of its own, so selecting it clears
                        ' selectedGuid and empties and hides the editor.
                        selectedGuid = ""
                        datiTratto.Azzera()
                        datiTratto.Visibility = Windows.Visibility.Collapsed
                        tipoSelImmiss = tipoSelDistV.esterno
                    Case GetType(DistVTrattoEsterno).ToString
                        Dim distVtmp As DistVTrattoEsterno
                        distVtmp = CType(tvwImmissione.SelectedItem, DistVTrattoEsterno)

                        ' The guid goes both to selectedGuid and to datiTratto, so aggiornaTvw
                        ' later looks up the same element the editor saved; the parent's
                        ' description and guid are handed over as well.
                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        ' Only a non-empty guid loads the editor. In Visual Basic a Nothing string
                        ' also compares equal to an empty string, so a node without a guid leaves
                        ' the panel as it was.
                        If datiTratto.selectedGuid <> "" Then
                            ' The Immissione handler passes tipoCanale 0 and the Estrazione one 1.
                            ' It is set before inizializza and caricaDati, and the panel is made
                            ' visible only after the data has been loaded.
                            datiTratto.tipoCanale = 0
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If


                        ' Recorded after the editor work; pulsantiImmissione below reads it to
                        ' enable the buttons.
                        tipoSelImmiss = tipoSelDistV.padre
                    Case GetType(DistVTratto).ToString
                        Dim distVtmp As DistVTratto
                        distVtmp = CType(tvwImmissione.SelectedItem, DistVTratto)

                        ' When the node has no guid, the root's IsSelected is set instead, and the
                        ' Nothing guid then skips the editor load below.
                        If distVtmp.Guid Is Nothing Then listDistribuzioniVI(0).IsSelected = True

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 0
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelImmiss = tipoSelDistV.figlio
                    ' The DistVTratto1 to DistVTratto3 cases repeat the DistVTratto steps with
                    ' their own cast, recording figlio1 to figlio3 respectively.
                    Case GetType(DistVTratto1).ToString
                        Dim distVtmp As DistVTratto1
                        distVtmp = CType(tvwImmissione.SelectedItem, DistVTratto1)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 0
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelImmiss = tipoSelDistV.figlio1
                    Case GetType(DistVTratto2).ToString
                        Dim distVtmp As DistVTratto2
                        distVtmp = CType(tvwImmissione.SelectedItem, DistVTratto2)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 0
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelImmiss = tipoSelDistV.figlio2
                    Case GetType(DistVTratto3).ToString
                        Dim distVtmp As DistVTratto3
                        distVtmp = CType(tvwImmissione.SelectedItem, DistVTratto3)
                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre

                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 0
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If

                        tipoSelImmiss = tipoSelDistV.figlio3
                    ' Any unrecognised item type is treated like no selection: the editor is
                    ' emptied and hidden.
                    Case Else
                        selectedGuid = ""
                        datiTratto.Azzera()
                        datiTratto.Visibility = Windows.Visibility.Collapsed
                        tipoSelImmiss = tipoSelDistV.nullo
                End Select

                ' Both groups are refreshed because tvwEstrazione has just lost its selection.
                pulsantiImmissione()
                pulsantiEstrazione()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of tvwImmissione_SelectedItemChanged for the Estrazione tree: it clears
    ''' tvwImmissione, resets tipoSelImmiss to nullo, classifies the item the same way and passes
    ''' tipoCanale 1 to the shared editor.
    ''' </summary>
    Private Sub tvwEstrazione_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEstrazione.SelectedItemChanged
        If Not e.NewValue Is Nothing Then
            unselectTreeViewItem(tvwImmissione)
            ' Checked again after unselecting the other tree, since the cast below reads
            ' SelectedItem rather than e.NewValue.
            If Not tvwEstrazione.SelectedItem Is Nothing Then
                tipoSelImmiss = tipoSelDistV.nullo
                ' Same type-name dispatch as the other handler, case-insensitive under Option
                ' Compare Text.
                Select Case e.NewValue.ToString
                    Case GetType(TrattoEsterno).ToString
                        selectedGuid = ""
                        datiTratto.Azzera()
                        datiTratto.Visibility = Windows.Visibility.Collapsed
                        tipoSelEstraz = tipoSelDistV.esterno
                    ' A top-level segment fills the editor from its own guid together with its
                    ' parent's description and guid.
                    Case GetType(DistVTrattoEsterno).ToString
                        Dim distVtmp As DistVTrattoEsterno
                        distVtmp = CType(tvwEstrazione.SelectedItem, DistVTrattoEsterno)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            ' 1 tells the shared datiTratto editor this segment belongs to the
                            ' Estrazione tree, where the other handler passes 0.
                            datiTratto.tipoCanale = 1
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If


                        tipoSelEstraz = tipoSelDistV.padre
                    ' Deeper levels follow the same steps, differing only in the cast and the
                    ' level recorded.
                    Case GetType(DistVTratto).ToString
                        Dim distVtmp As DistVTratto
                        distVtmp = CType(tvwEstrazione.SelectedItem, DistVTratto)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 1
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelEstraz = tipoSelDistV.figlio
                    Case GetType(DistVTratto1).ToString
                        Dim distVtmp As DistVTratto1
                        distVtmp = CType(tvwEstrazione.SelectedItem, DistVTratto1)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 1
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelEstraz = tipoSelDistV.figlio1
                    Case GetType(DistVTratto2).ToString
                        Dim distVtmp As DistVTratto2
                        distVtmp = CType(tvwEstrazione.SelectedItem, DistVTratto2)

                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 1
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelEstraz = tipoSelDistV.figlio2
                    Case GetType(DistVTratto3).ToString
                        Dim distVtmp As DistVTratto3
                        distVtmp = CType(tvwEstrazione.SelectedItem, DistVTratto3)
                        selectedGuid = distVtmp.Guid
                        datiTratto.selectedGuid = distVtmp.Guid
                        datiTratto.descPadre = distVtmp.Padre
                        datiTratto.GuidPadre = distVtmp.GuidPadre
                        If datiTratto.selectedGuid <> "" Then
                            datiTratto.tipoCanale = 1
                            datiTratto.inizializza()
                            datiTratto.caricaDati()
                            datiTratto.panDati.Visibility = Windows.Visibility.Visible
                            datiTratto.Visibility = Windows.Visibility.Visible
                        End If
                        tipoSelEstraz = tipoSelDistV.figlio3
                    ' Unrecognised items clear the selection state just as in the other tree.
                    Case Else
                        selectedGuid = ""
                        datiTratto.Azzera()
                        datiTratto.Visibility = Windows.Visibility.Collapsed
                        tipoSelEstraz = tipoSelDistV.nullo
                End Select

                ' Refreshing both groups brings the Immissione buttons in line with the selection
                ' just cleared there.
                pulsantiImmissione()
                pulsantiEstrazione()
            End If
        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Sezione gestione pulsanti selezione treeview
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Sub btnAggImmiss_Click(sender As Object, e As RoutedEventArgs) Handles btnAggImmiss.Click
        ' Adds a child below the selected Immissione node. The selection level picks the level
        ' argument for aggiungiImmissione, which is the parent's level: a padre selection passes 1
        ' and creates a DistVTratto, figlio passes 2 for a DistVTratto1, figlio1 passes 3, figlio2
        ' passes 4 for a DistVTratto3.
        unselectTreeViewItem(tvwEstrazione)
        Select Case tipoSelImmiss
            ' With no selection or the root selected, a top-level segment is created whose parent
            ' description is "(Aria esterna)" and whose parent guid is the fixed string shown;
            ' CaricaImmissione later recognises top-level segments by that Riferimento text, not
            ' by the guid.
            Case tipoSelDistV.nullo, tipoSelDistV.esterno
                aggiungiImmissione("(Aria esterna)", 0, "00000000")
                tvwImmissione.ItemsSource = listDistribuzioniVI
            ' The parent is passed as description plus guid: the level-1 branch of
            ' aggiungiImmissione finds it by description alone, deeper levels require both to
            ' match.
            Case tipoSelDistV.padre
                Dim distVTratto0 = CType(tvwImmissione.SelectedItem, DistVTrattoEsterno)
                'Non devo controllare tratti figli perchè NO UP DI CATEGORIA SCONSIGLIATO!!!

                aggiungiImmissione(distVTratto0.Descrizione, 1, distVTratto0.Guid)

                tvwImmissione.ItemsSource = listDistribuzioniVI
            Case tipoSelDistV.figlio
                ' Expanding the parent keeps the new child, which is created with IsSelected True,
                ' in view.
                Dim selTratto = CType(tvwImmissione.SelectedItem, DistVTratto)
                aggiungiImmissione(selTratto.Descrizione, 2, selTratto.Guid)
                selTratto.IsExpanded = True
                tvwImmissione.ItemsSource = listDistribuzioniVI

            Case tipoSelDistV.figlio1
                Dim selTratto1 = CType(tvwImmissione.SelectedItem, DistVTratto1)
                aggiungiImmissione(selTratto1.Descrizione, 3, selTratto1.Guid)
                selTratto1.IsExpanded = True
                tvwImmissione.ItemsSource = listDistribuzioniVI

            Case tipoSelDistV.figlio2
                Dim selTratto2 = CType(tvwImmissione.SelectedItem, DistVTratto2)
                aggiungiImmissione(selTratto2.Descrizione, 4, selTratto2.Guid)
                selTratto2.IsExpanded = True
                tvwImmissione.ItemsSource = listDistribuzioniVI

            Case tipoSelDistV.figlio3
                Dim selTratto3 = CType(tvwImmissione.SelectedItem, DistVTratto3)
                aggiungiImmissione(selTratto3.Descrizione, 5, selTratto3.Guid)
                selTratto3.IsExpanded = True
                tvwImmissione.ItemsSource = listDistribuzioniVI

        End Select
        ' Only the Immissione buttons are refreshed; tvwEstrazione was cleared without changing
        ' tipoSelEstraz.
        pulsantiImmissione()
    End Sub

    ''' <summary>
    ''' Same as btnAggImmiss_Click for the Estrazione tree, except that each non-root branch first
    ''' checks that an item is still selected: with no selection the cast gives Nothing and the
    ''' handler returns before the button refresh.
    ''' </summary>
    Private Sub btnAggEstraz_Click(sender As Object, e As RoutedEventArgs) Handles btnAggEstraz.Click
        unselectTreeViewItem(tvwImmissione)
        Select Case tipoSelEstraz
            ' Same top-level path as in the other tree, with "(Aria esterna)" as parent
            ' description and the fixed parent guid.
            Case tipoSelDistV.nullo, tipoSelDistV.esterno
                aggiungiEstrazione("(Aria esterna)", 0, "00000000")
                tvwEstrazione.ItemsSource = listDistribuzioniVE
            Case tipoSelDistV.padre
                Dim distVTratto0 = CType(tvwEstrazione.SelectedItem, DistVTrattoEsterno)
                'Non devo controllare tratti figli perchè NO UP DI CATEGORIA SCONSIGLIATO!!!
                If Not distVTratto0 Is Nothing Then
                    aggiungiEstrazione(distVTratto0.Descrizione, 1, distVTratto0.Guid)
                    ' Here the padre node is expanded as well, so its new DistVTratto child is
                    ' visible straight away.
                    distVTratto0.IsExpanded = True
                    tvwEstrazione.ItemsSource = listDistribuzioniVE
                Else
                    Exit Sub
                End If
            Case tipoSelDistV.figlio
                Dim selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto)
                If Not selTratto Is Nothing Then
                    aggiungiEstrazione(selTratto.Descrizione, 2, selTratto.Guid)
                    selTratto.IsExpanded = True
                    tvwEstrazione.ItemsSource = listDistribuzioniVE
                Else
                    Exit Sub
                End If


            Case tipoSelDistV.figlio1
                Dim selTratto1 = CType(tvwEstrazione.SelectedItem, DistVTratto1)
                If Not selTratto1 Is Nothing Then
                    aggiungiEstrazione(selTratto1.Descrizione, 3, selTratto1.Guid)
                    selTratto1.IsExpanded = True
                    tvwEstrazione.ItemsSource = listDistribuzioniVE
                Else
                    Exit Sub
                End If


            Case tipoSelDistV.figlio2
                Dim selTratto2 = CType(tvwEstrazione.SelectedItem, DistVTratto2)
                If Not selTratto2 Is Nothing Then
                    aggiungiEstrazione(selTratto2.Descrizione, 4, selTratto2.Guid)
                    selTratto2.IsExpanded = True
                    tvwEstrazione.ItemsSource = listDistribuzioniVE
                Else
                    Exit Sub
                End If


            Case tipoSelDistV.figlio3
                Dim selTratto3 = CType(tvwEstrazione.SelectedItem, DistVTratto3)
                If Not selTratto3 Is Nothing Then
                    aggiungiEstrazione(selTratto3.Descrizione, 5, selTratto3.Guid)
                    selTratto3.IsExpanded = True
                    tvwEstrazione.ItemsSource = listDistribuzioniVE
                Else
                    Exit Sub
                End If

        End Select

        ' Reached after an add or after the root path; the early Exit Sub branches skip it.
        pulsantiEstrazione()
    End Sub

    ''' <summary>
    ''' Duplicates the selected Immissione segment. Only a figlio selection does anything; padre
    ''' matches an empty case and other levels match none.
    ''' </summary>
    Private Sub btnDuplImmiss_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplImmiss.Click
        Select Case tipoSelImmiss
            Case tipoSelDistV.padre
            Case tipoSelDistV.figlio
                Dim selTratto As DistVTratto
                Dim xTmp As Chilkat.Xml
                Dim ntmp As Chilkat.Xml
                Dim xImmissione As Chilkat.Xml

                selTratto = CType(tvwImmissione.SelectedItem, DistVTratto)

                ' The element is copied by round-tripping its text through GetXml and LoadXml into
                ' a new Chilkat.Xml, which gives a separate tree that can be appended without
                ' moving the original.
                xTmp = getElementoSelezionato(selTratto.Guid, "Immissione")
                ntmp = New Chilkat.Xml
                ntmp.LoadXml(xTmp.GetXml)
                If Not ntmp Is Nothing Then
                    If mFunctionXml.xmlCanaliVentilazione.HasChildWithTag("Immissione") Then
                        xImmissione = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Immissione")
                    Else
                        xImmissione = mFunctionXml.xmlCanaliVentilazione.NewChild("Immissione", "")
                    End If

                    selTratto.Guid = getGUID()
                    ' The copy needs its own guid attribute because elements and nodes are matched
                    ' by guid. It keeps Riferimento and Riferimento_Guid, so on reload it appears
                    ' as a sibling of the original; the original's children are separate elements
                    ' pointing at the original guid, so none of them are copied.
                    ntmp.UpdateAttribute("guid", selTratto.Guid)

                    ' AddChildTree appends the copy at the end of the container, which keeps it
                    ' after its parent in document order as CaricaImmissione requires.
                    xImmissione.AddChildTree(ntmp)
                    ' The whole tree is rebuilt from XML rather than patched, so the copy lands
                    ' under the same parent as the original.
                    CaricaImmissione()
                    tvwImmissione.ItemsSource = listDistribuzioniVI

                    xImmissione = Nothing
                End If
                ntmp = Nothing
        End Select

    End Sub

    ''' <summary>
    ''' Estrazione counterpart of btnDuplImmiss_Click; here both figlio and figlio1 selections can
    ''' be duplicated, each by the same copy, new-guid, append and reload steps.
    ''' </summary>
    Private Sub btnDuplEstraz_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplEstraz.Click
        Select Case tipoSelEstraz
            ' Copy, give it a fresh guid attribute, append it to the Estrazione container and
            ' rebuild the tree from XML.
            Case tipoSelDistV.figlio
                Dim selTratto As DistVTratto
                Dim xTmp As Chilkat.Xml
                Dim ntmp As Chilkat.Xml
                Dim xEstrazione As Chilkat.Xml

                selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto)

                xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                ntmp = New Chilkat.Xml
                ntmp.LoadXml(xTmp.GetXml)
                If Not ntmp Is Nothing Then
                    If mFunctionXml.xmlCanaliVentilazione.HasChildWithTag("Estrazione") Then
                        xEstrazione = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione")
                    Else
                        xEstrazione = mFunctionXml.xmlCanaliVentilazione.NewChild("Estrazione", "")
                    End If

                    selTratto.Guid = getGUID()
                    ntmp.UpdateAttribute("guid", selTratto.Guid)

                    xEstrazione.AddChildTree(ntmp)
                    CaricaEstrazione()
                    tvwEstrazione.ItemsSource = listDistribuzioniVE

                    xEstrazione = Nothing
                End If
                ntmp = Nothing

            ' Same steps as the figlio branch, with a DistVTratto1 cast; the copy keeps its
            ' Riferimento so it reloads as a sibling under the same DistVTratto.
            Case tipoSelDistV.figlio1
                Dim selTratto As DistVTratto1
                Dim xTmp As Chilkat.Xml
                Dim ntmp As Chilkat.Xml
                Dim xEstrazione As Chilkat.Xml

                selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto1)

                xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                ntmp = New Chilkat.Xml
                ntmp.LoadXml(xTmp.GetXml)
                If Not ntmp Is Nothing Then
                    If mFunctionXml.xmlCanaliVentilazione.HasChildWithTag("Estrazione") Then
                        xEstrazione = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione")
                    Else
                        xEstrazione = mFunctionXml.xmlCanaliVentilazione.NewChild("Estrazione", "")
                    End If

                    selTratto.Guid = getGUID()
                    ntmp.UpdateAttribute("guid", selTratto.Guid)

                    xEstrazione.AddChildTree(ntmp)
                    CaricaEstrazione()
                    tvwEstrazione.ItemsSource = listDistribuzioniVE

                    xEstrazione = Nothing
                End If
                ntmp = Nothing
        End Select


    End Sub

    ''' <summary>
    ''' Deletes the selected Immissione segment from both the XML and the bound list after a Yes/No
    ''' prompt. Each level finds the list position its own way: the upper two by description
    ''' lookups, the deeper three by a full search on description and guid.
    ''' </summary>
    Private Sub btnElimImmiss_Click(sender As Object, e As RoutedEventArgs) Handles btnElimImmiss.Click
        Dim xTmp As Chilkat.Xml
        If MsgBox("L'azione richiesta prevede la cancellazione di uno o più elementi." & vbCrLf &
                  "Si desidera continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical,
                  "IXDEZA") = vbYes Then
            ' No case handles the root or an empty selection; those fall through to the final
            ' unselect and button refresh.
            Select Case tipoSelImmiss
                Case tipoSelDistV.padre
                    Dim distVTratto0 = CType(tvwImmissione.SelectedItem, DistVTrattoEsterno)
                    'Non devo controllare tratti figli perchè NO UP DI CATEGORIA SCONSIGLIATO!!!
                    Dim idxT As Integer
                    'Cerco quale tratto è selezionato tra quelli inseriti con getIdxTrattoPadre
                    idxT = getIdxTrattoPadre(listDistribuzioniVI(0), distVTratto0.Descrizione)
                    'Cerco il tratto selezionato in xCanali e lo rimuovo
                    xTmp = getElementoSelezionato(distVTratto0.Guid, "Immissione")
                    ' The list index came from the description alone, so with two top-level
                    ' segments sharing a description the first one's index is used, while the XML
                    ' element is found by guid.
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        ' Also removes the Sottosistema elements whose Riferimento_Guid names the
                        ' deleted segment, that is, those linked directly to it.
                        CercaFigliXeliminarli(distVTratto0.Guid, "Immissione")
                        'Elimino il tratto selezionato da listDistVt()
                        listDistribuzioniVI(0).Tratti.RemoveAt(idxT)
                        'Ricarico i dati
                        tvwImmissione.ItemsSource = Nothing
                        ' Setting ItemsSource to Nothing first forces the TreeView to regenerate
                        ' its items: assigning the same List(Of) again would not be a change, and
                        ' a List(Of) raises no change notifications itself.
                        tvwImmissione.ItemsSource = listDistribuzioniVI
                        'Deseleziono tutto poiché non ci sono + figli
                        selectedGuid = ""
                        ' In this branch the state is reset only when the XML element was found;
                        ' otherwise list and selection stay as they were.
                        tipoSelImmiss = tipoSelDistV.nullo
                    End If
                    xTmp = Nothing
                Case tipoSelDistV.figlio
                    Dim selTratto = CType(tvwImmissione.SelectedItem, DistVTratto)
                    Dim idxP As Integer
                    Dim idxF As Integer
                    ' The parent is found by the child's Padre description and the child by its
                    ' own description within that parent; both lookups must succeed, since their
                    ' indices are used without a check.
                    idxP = getIdxTrattoPadre(listDistribuzioniVI(0), selTratto.Padre)
                    idxF = getIdxTrattoFiglio(listDistribuzioniVI(0).Tratti(idxP), selTratto.Descrizione)

                    xTmp = getElementoSelezionato(selTratto.Guid, "Immissione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        CercaFigliXeliminarli(selTratto.Guid, "Immissione")
                        'Elimino il tratto selezionato da listDistVt()
                        listDistribuzioniVI(0).Tratti(idxP).TrattiFigli.RemoveAt(idxF)
                        'Ricarico i dati
                        tvwImmissione.ItemsSource = Nothing
                        tvwImmissione.ItemsSource = listDistribuzioniVI
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    ' Here the reset runs even when no XML element matched.
                    tipoSelImmiss = tipoSelDistV.nullo
                ' A DistVTratto1 is removed by a search over the whole tree rather than by the
                ' description indices computed first.
                Case tipoSelDistV.figlio1
                    Dim selTratto = CType(tvwImmissione.SelectedItem, DistVTratto1)
                    Dim idxP, idxF, idxF1 As Integer

                    idxP = getIdxTrattoPadre(listDistribuzioniVI(0), selTratto.Padre)
                    ' Padre names a second-level segment, which the top segments often don't match.
                    If idxP > -1 Then idxF = getIdxTrattoFiglio(listDistribuzioniVI(0).Tratti(idxP), selTratto.Descrizione)

                    xTmp = getElementoSelezionato(selTratto.Guid, "Immissione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        CercaFigliXeliminarli(selTratto.Guid, "Immissione")

                        ' The search matches both Descrizione and Guid. Exit For leaves only the
                        ' innermost loop, right after RemoveAt, so that loop never reads past the
                        ' shortened collection, whose upper bound For fixed at the start; the
                        ' outer loops go on scanning other collections.
                        If listDistribuzioniVI(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Descrizione = selTratto.Descrizione And
                                        listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = selTratto.Guid Then
                                            'RimuoviFratello selezionato dai fratelli di listDistV
                                            idxF1 = k
                                            listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.RemoveAt(idxF1)
                                            Exit For
                                        End If
                                    Next
                                Next
                            Next
                        End If

                        tvwImmissione.ItemsSource = Nothing
                        tvwImmissione.ItemsSource = listDistribuzioniVI


                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelImmiss = tipoSelDistV.nullo
                ' A DistVTratto2 is removed by the same kind of search one level deeper, after its
                ' XML element and its directly linked elements.
                Case tipoSelDistV.figlio2
                    Dim selTratto = CType(tvwImmissione.SelectedItem, DistVTratto2)

                    Dim idxT As Integer

                    xTmp = getElementoSelezionato(selTratto.Guid, "Immissione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()

                        CercaFigliXeliminarli(selTratto.Guid, "Immissione")

                        ' Searching every branch makes the removal independent of the Padre
                        ' description stored on the node.
                        If listDistribuzioniVI(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        For h = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                            If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Descrizione = selTratto.Descrizione And
                                            listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = selTratto.Guid Then
                                                'RimuoviFratello selezionato dai fratelli di listDistV
                                                idxT = h
                                                listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.RemoveAt(idxT)
                                                Exit For
                                            End If
                                        Next
                                    Next
                                Next
                            Next
                        End If

                        tvwImmissione.ItemsSource = Nothing
                        tvwImmissione.ItemsSource = listDistribuzioniVI
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelImmiss = tipoSelDistV.nullo
                ' The deepest level skips CercaFigliXeliminarli: the add button is disabled while
                ' a figlio3 node is selected and aggiungiImmissione has no branch below
                ' DistVTratto3.
                Case tipoSelDistV.figlio3
                    Dim selTratto = CType(tvwImmissione.SelectedItem, DistVTratto3)
                    Dim idxT As Integer

                    xTmp = getElementoSelezionato(selTratto.Guid, "Immissione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()

                        ' Removal uses z, the position within TrattiFigli3, again followed by Exit
                        ' For to leave the loop over the shortened collection.
                        If listDistribuzioniVI(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        For h = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                            For z = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Count - 1)
                                                If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Descrizione = selTratto.Descrizione And
                                                listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Guid = selTratto.Guid Then
                                                    'RimuoviFratello selezionato dai fratelli di listDistV
                                                    idxT = h
                                                    listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.RemoveAt(z)
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        End If

                        tvwImmissione.ItemsSource = Nothing
                        tvwImmissione.ItemsSource = listDistribuzioniVI
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelImmiss = tipoSelDistV.nullo
            End Select

            ' Clears whatever selection remains and recomputes the buttons; with no item selected
            ' they fall back to the no-selection state.
            unselectTreeViewItem(tvwImmissione)
            pulsantiImmissione()
        End If

    End Sub

    ''' <summary>
    ''' Removes from the stag container every Sottosistema that points at guidp through
    ''' Riferimento_Guid, one step of the link chain. Callers pass the guid of the segment they have
    ''' just removed.
    ''' </summary>
    Private Sub CercaFigliXeliminarli(guidp As String, stag As String)
        Dim xTmp As Chilkat.Xml

        ' The container is looked up by tag; when it is missing there is nothing to remove.
        xTmp = mFunctionXml.xmlCanaliVentilazione.FindChild(stag)

        If Not xTmp Is Nothing Then
            Dim xChild As Chilkat.Xml
            xChild = mFunctionXml.XMLPointerToPath(xTmp, "Sottosistema")
            Do While Not xChild Is Nothing
                ' The next sibling is read before RemoveFromTree, because a detached node no
                ' longer leads on to the rest of the container.
                Dim xDopo As Chilkat.Xml = xChild.NextSibling
                ' Comparison is case-insensitive; elements with a blank Riferimento_Guid never
                ' match a non-empty guidp and stay.
                If mFunctionXml.XMLValueFromPath(xChild, "Riferimento_Guid") = guidp Then
                    xChild.RemoveFromTree()
                End If
                xChild = xDopo
            Loop
        End If
        xTmp = Nothing
    End Sub

    ''' <summary>
    ''' Estrazione counterpart of btnElimImmiss_Click, running the same per-level steps on
    ''' listDistribuzioniVE and the Estrazione container after the same prompt.
    ''' </summary>
    Private Sub btnElimEstraz_Click(sender As Object, e As RoutedEventArgs) Handles btnElimEstraz.Click
        Dim xTmp As Chilkat.Xml
        If MsgBox("L'azione richiesta prevede la cancellazione di uno o più elementi." & vbCrLf &
                  "Si desidera continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical,
                  "IXDEZA") = vbYes Then
            ' As in the other tree, the root and an empty selection have no case and only get the
            ' final unselect and button refresh.
            Select Case tipoSelEstraz
                Case tipoSelDistV.padre
                    Dim distVTratto0 = CType(tvwEstrazione.SelectedItem, DistVTrattoEsterno)
                    'Non devo controllare tratti figli perchè NO UP DI CATEGORIA SCONSIGLIATO!!!
                    Dim idxT As Integer

                    'Cerco quale tratto è selezionato tra quelli inseriti con getIdxTrattoPadre
                    idxT = getIdxTrattoPadre(listDistribuzioniVE(0), distVTratto0.Descrizione)
                    'Cerco il tratto selezionato in xCanali e lo rimuovo
                    xTmp = getElementoSelezionato(distVTratto0.Guid, "Estrazione")
                    ' The XML element is found by guid; the list index above came from the
                    ' description.
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        CercaFigliXeliminarli(distVTratto0.Guid, "Estrazione")
                        'Elimino il tratto selezionato da listDistVt()
                        listDistribuzioniVE(0).Tratti.RemoveAt(idxT)
                        'Ricarico i dati
                        tvwEstrazione.ItemsSource = Nothing
                        tvwEstrazione.ItemsSource = listDistribuzioniVE
                        'Deseleziono tutto poiché non ci sono + figli
                        selectedGuid = ""
                        tipoSelEstraz = tipoSelDistV.nullo
                    End If
                    xTmp = Nothing
                ' Parent and child indices come from description lookups and must both be valid,
                ' since RemoveAt uses them directly.
                Case tipoSelDistV.figlio
                    Dim selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto)
                    Dim idxP As Integer
                    Dim idxF As Integer
                    idxP = getIdxTrattoPadre(listDistribuzioniVE(0), selTratto.Padre)
                    idxF = getIdxTrattoFiglio(listDistribuzioniVE(0).Tratti(idxP), selTratto.Descrizione)

                    xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        CercaFigliXeliminarli(selTratto.Guid, "Estrazione")
                        'Elimino il tratto selezionato da listDistVt()
                        listDistribuzioniVE(0).Tratti(idxP).TrattiFigli.RemoveAt(idxF)
                        'Ricarico i dati
                        tvwEstrazione.ItemsSource = Nothing
                        tvwEstrazione.ItemsSource = listDistribuzioniVE
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelEstraz = tipoSelDistV.nullo

                ' A DistVTratto1 is located by description and guid across the whole tree, as in
                ' the Immissione version.
                Case tipoSelDistV.figlio1
                    Dim selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto1)
                    Dim idxP As Integer
                    Dim idxF As Integer
                    Dim idxF1 As Integer
                    idxP = getIdxTrattoPadre(listDistribuzioniVE(0), selTratto.Padre)
                    ' Padre names a second-level segment, which the top segments often don't match.
                    If idxP > -1 Then idxF = getIdxTrattoFiglio(listDistribuzioniVE(0).Tratti(idxP), selTratto.Descrizione)

                    xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()
                        CercaFigliXeliminarli(selTratto.Guid, "Estrazione")

                        ' Exit For right after RemoveAt stops the inner loop before it can index
                        ' past the shortened TrattiFigli1.
                        If listDistribuzioniVE(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Descrizione = selTratto.Descrizione And
                                        listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = selTratto.Guid Then
                                            'RimuoviFratello selezionato dai fratelli di listDistV
                                            idxF1 = k
                                            listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.RemoveAt(idxF1)
                                            Exit For
                                        End If
                                    Next
                                Next
                            Next
                        End If

                        tvwEstrazione.ItemsSource = Nothing
                        tvwEstrazione.ItemsSource = listDistribuzioniVE


                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelEstraz = tipoSelDistV.nullo
                ' Same search one level deeper for a DistVTratto2.
                Case tipoSelDistV.figlio2
                    Dim selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto2)

                    Dim idxT As Integer

                    xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()

                        CercaFigliXeliminarli(selTratto.Guid, "Estrazione")

                        If listDistribuzioniVE(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        For h = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                            If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Descrizione = selTratto.Descrizione And
                                            listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = selTratto.Guid Then
                                                'RimuoviFratello selezionato dai fratelli di listDistV
                                                idxT = h
                                                listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.RemoveAt(idxT)
                                                Exit For
                                            End If
                                        Next
                                    Next
                                Next
                            Next
                        End If

                        tvwEstrazione.ItemsSource = Nothing
                        tvwEstrazione.ItemsSource = listDistribuzioniVE
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelEstraz = tipoSelDistV.nullo

                ' Deepest level: no linked elements are looked for, matching the Immissione
                ' version.
                Case tipoSelDistV.figlio3
                    Dim selTratto = CType(tvwEstrazione.SelectedItem, DistVTratto3)
                    Dim idxT As Integer

                    xTmp = getElementoSelezionato(selTratto.Guid, "Estrazione")
                    If Not xTmp Is Nothing Then
                        xTmp.RemoveFromTree()

                        If listDistribuzioniVE(0).Tratti.Count > 0 Then
                            For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                                For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                    For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                        For h = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                            For z = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Count - 1)
                                                If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Descrizione = selTratto.Descrizione And
                                                listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Guid = selTratto.Guid Then
                                                    idxT = h
                                                    'RimuoviFratello selezionato dai fratelli di listDistV
                                                    listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.RemoveAt(z)
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        End If
                        'Ricarico i dati
                        tvwEstrazione.ItemsSource = Nothing
                        tvwEstrazione.ItemsSource = listDistribuzioniVE
                    End If
                    xTmp = Nothing
                    'Deseleziono tutto poiché non ci sono + figli
                    selectedGuid = ""
                    tipoSelEstraz = tipoSelDistV.nullo

            End Select

            ' Clears the remaining selection and recomputes the Estrazione buttons from the nullo
            ' level.
            unselectTreeViewItem(tvwEstrazione)
            pulsantiEstrazione()
        End If
    End Sub

    ''' <summary>
    ''' After a warning prompt, removes every child of the Immissione container and gives the root a
    ''' new empty Tratti collection, then resets the selection state.
    ''' </summary>
    Private Sub btnAzzeraImmiss_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraImmiss.Click
        Dim xTmp, xChild As Chilkat.Xml
        If MsgBox("Attenzione!" & vbCrLf &
                  "Questa operazione elimina tutti gli elementi inseriti. Continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical,
                  "IXDEZA") = vbYes Then
            ' With no shared node only the in-memory tree is emptied.
            If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
                'Rimuovo tutto dalla treeview
                xTmp = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Immissione")
                If Not xTmp Is Nothing Then
                    ' FirstChild is read again after each removal, so the loop ends exactly when
                    ' the container is empty; stepping with NextSibling from a removed node would
                    ' not reach the rest.
                    xChild = xTmp.FirstChild
                    Do While Not xChild Is Nothing
                        xChild.RemoveFromTree()
                        xChild = xTmp.FirstChild
                    Loop
                End If
            End If

            xChild = Nothing
            xTmp = Nothing

            ' The root gets a new empty collection rather than a Clear; the ItemsSource reset
            ' below rebuilds the tree from it.
            listDistribuzioniVI(0).Tratti = New Collections.ObjectModel.ObservableCollection(Of DistVTrattoEsterno)
            tvwImmissione.ItemsSource = Nothing
            tvwImmissione.ItemsSource = listDistribuzioniVI

            selectedGuid = ""
            tipoSelImmiss = tipoSelDistV.nullo
            ' The tree now shows only the root, so any leftover selection is cleared and the
            ' buttons drop back to the no-selection state.
            unselectTreeViewItem(tvwImmissione)
            pulsantiImmissione()
        End If
    End Sub

    ''' <summary>
    ''' Estrazione counterpart of btnAzzeraImmiss_Click, emptying the Estrazione container and
    ''' listDistribuzioniVE's root.
    ''' </summary>
    Private Sub btnAzzeraEstraz_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraEstraz.Click
        Dim xTmp, xChild As Chilkat.Xml
        If MsgBox("Attenzione!" & vbCrLf &
                  "Questa operazione elimina tutti gli elementi inseriti. Continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical,
                  "IXDEZA") = vbYes Then
            If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
                'Rimuovo tutto dalla treeview
                xTmp = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione")
                If Not xTmp Is Nothing Then
                    xChild = xTmp.FirstChild
                    Do While Not xChild Is Nothing
                        xChild.RemoveFromTree()
                        xChild = xTmp.FirstChild
                    Loop
                End If
            End If

            xChild = Nothing
            xTmp = Nothing

            ' Same replacement of the root's Tratti with a new empty collection, picked up by the
            ' rebind.
            listDistribuzioniVE(0).Tratti = New Collections.ObjectModel.ObservableCollection(Of DistVTrattoEsterno)
            tvwEstrazione.ItemsSource = Nothing
            tvwEstrazione.ItemsSource = listDistribuzioniVE

            selectedGuid = ""
            tipoSelEstraz = tipoSelDistV.nullo
            unselectTreeViewItem(tvwEstrazione)
            pulsantiEstrazione()
        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Fine sezione gestione pulsanti selezione treeview

    Private Sub unselectTreeViewItem(pTreeView As TreeView)
        ' Clears the selection of either tree without touching tipoSelImmiss, tipoSelEstraz or
        ' selectedGuid; callers reset those themselves.
        If Not pTreeView.SelectedItem Is Nothing Then
            ' A TreeViewItem is deselected directly; a bound data item is deselected through its
            ' own IsSelected property, identified by comparing type names as in the selection
            ' handlers.
            If TypeOf pTreeView.SelectedItem Is TreeViewItem Then
                CType(pTreeView.SelectedItem, TreeViewItem).IsSelected = False
            Else
                Select Case pTreeView.SelectedItem.ToString
                    Case GetType(TrattoEsterno).ToString
                        Dim selectedTrattoEst As TrattoEsterno
                        selectedTrattoEst = CType(pTreeView.SelectedItem, TrattoEsterno)
                        selectedTrattoEst.IsSelected = False
                        ' Each case also sets IsExpanded, so a branch stays open after its
                        ' selection is cleared.
                        selectedTrattoEst.IsExpanded = True
                    Case GetType(DistVTrattoEsterno).ToString
                        Dim selectedTrattoEst As DistVTrattoEsterno
                        selectedTrattoEst = CType(pTreeView.SelectedItem, DistVTrattoEsterno)
                        selectedTrattoEst.IsSelected = False
                        selectedTrattoEst.IsExpanded = True
                    Case GetType(DistVTratto).ToString
                        Dim selectedTratto0 As DistVTratto
                        selectedTratto0 = CType(pTreeView.SelectedItem, DistVTratto)
                        selectedTratto0.IsSelected = False
                        selectedTratto0.IsExpanded = True
                    Case GetType(DistVTratto1).ToString
                        Dim selectedTratto1 As DistVTratto1
                        selectedTratto1 = CType(pTreeView.SelectedItem, DistVTratto1)
                        selectedTratto1.IsSelected = False
                        selectedTratto1.IsExpanded = True
                    Case GetType(DistVTratto2).ToString
                        Dim selectedTratto2 As DistVTratto2
                        selectedTratto2 = CType(pTreeView.SelectedItem, DistVTratto2)
                        selectedTratto2.IsSelected = False
                        selectedTratto2.IsExpanded = True
                    Case GetType(DistVTratto3).ToString
                        Dim selectedTratto3 As DistVTratto3
                        selectedTratto3 = CType(pTreeView.SelectedItem, DistVTratto3)
                        selectedTratto3.IsSelected = False
                        selectedTratto3.IsExpanded = True
                End Select

            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds listDistribuzioniVI from the Immissione container in two passes and binds it to
    ''' tvwImmissione, always leaving exactly one TrattoEsterno root, even when the XML is missing
    ''' or empty. Node objects from earlier loads, with their IsSelected and IsExpanded state, are
    ''' discarded.
    ''' </summary>
    Public Sub CaricaImmissione()
        Dim xChild As Chilkat.Xml
        Dim extTmp As TrattoEsterno
        Dim distVTmp As DistVTrattoEsterno
        Dim descPTmp As String, guidPTmp As String
        Dim newXmlC As Chilkat.Xml = New Chilkat.Xml

        tvwImmissione.ItemsSource = Nothing
        listDistribuzioniVI.Clear()

        ' The root exists only in memory; no XML element stands for it.
        extTmp = New TrattoEsterno("Aria esterna")
        extTmp.ColoreV = "Black"
        extTmp.ImageV = "Waves"
        extTmp.IsExpanded = True
        extTmp.IsSelected = False
        extTmp.Tratti.Clear()


        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            If mFunctionXml.xmlCanaliVentilazione.NumChildren > 0 Then

                'Inserisco la 1° coppia aria esterna - tratto 1

                If Not mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione") Is Nothing Then
                    ' First pass: the first element with children whose Riferimento is "(Aria
                    ' esterna)" becomes the top-level DistVTrattoEsterno, and Exit Do stops the
                    ' scan there, so later elements with that Riferimento are not added in this
                    ' pass.
                    xChild = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Immissione").FirstChild()

                    Do While Not xChild Is Nothing
                        ' Elements with no child nodes are skipped in both passes.
                        If xChild.NumChildren > 0 Then
                            distVTmp = New DistVTrattoEsterno
                            If mFunctionXml.XMLValueFromPath(xChild, "Riferimento") = "(Aria esterna)" Then
                                ' A missing guid attribute is generated and written into the XML,
                                ' so the node and its element share an identifier from then on.
                                If xChild.GetAttrValue("guid") Is Nothing Then
                                    distVTmp.Guid = getGUID()
                                    xChild.AddAttribute("guid", distVTmp.Guid)
                                Else
                                    distVTmp.Guid = xChild.GetAttrValue("guid")
                                End If
                                distVTmp.Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                                ' Numeric fields go through LoadNum and are stored as formatted
                                ' text: N02 keeps two decimals and N00 none, so in an en-US
                                ' culture 1234.56 becomes "1,234.56" for Portata and "1,235" for
                                ' Wve.
                                distVTmp.Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                                distVTmp.Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                                distVTmp.Padre = mFunctionXml.XMLValueFromPath(xChild, "Riferimento")
                                distVTmp.Lunghezza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Lunghezza")).ToString("N02")
                                distVTmp.Trasmittanza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Trasmittanza_Termica|Valore")).ToString("N02")
                                distVTmp.ImageV = "LooksOne"
                                distVTmp.ColoreV = "Blue"
                                distVTmp.IsExpanded = True
                                distVTmp.TrattiFigli.Clear()
                                ' This segment's description and guid seed the parent for the
                                ' second pass.
                                descPTmp = distVTmp.Descrizione
                                guidPTmp = distVTmp.Guid

                                extTmp.Tratti.Add(distVTmp)
                                Exit Do
                            End If
                        End If
                        xChild = xChild.NextSibling
                    Loop
                End If
            End If
        End If


        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            ' newXmlC is a separate copy of the whole container; Caricatxv removes from this copy
            ' each element it attaches, so no element is attached twice while the live XML keeps
            ' all of them.
            newXmlC.LoadXml(mFunctionXml.xmlCanaliVentilazione.GetXml)
            If mFunctionXml.xmlCanaliVentilazione.NumChildren > 0 Then
                If Not mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione") Is Nothing Then
                    xChild = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Immissione").FirstChild()
                    Do While Not xChild Is Nothing
                        If xChild.NumChildren > 0 Then
                            ' Second pass: for every other element, Caricatxv first attaches all
                            ' elements still in the copy whose Riferimento (and Riferimento_Guid
                            ' when set) points at the element visited before, then this element
                            ' becomes the parent for the next call. With A on top, B under A and C
                            ' under B in document order, visiting B attaches B under A and
                            ' visiting C attaches C under B. Children must therefore follow their
                            ' parent in document order, which appending new elements at the end
                            ' keeps.
                            If mFunctionXml.XMLValueFromPath(xChild, "Riferimento") <> "(Aria esterna)" Then
                                Caricatxv(newXmlC, descPTmp, guidPTmp, extTmp, "Immissione")
                                ' The element's own guid, generated and stored when missing,
                                ' becomes the parent guid for the next Caricatxv call.
                                If xChild.GetAttrValue("guid") Is Nothing Then
                                    guidPTmp = getGUID()
                                    xChild.AddAttribute("guid", guidPTmp)
                                Else
                                    guidPTmp = xChild.GetAttrValue("guid")
                                End If
                                ' Together with the guid above, the description identifies this
                                ' element as the next parent.
                                descPTmp = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                            End If
                        End If
                        xChild = xChild.NextSibling
                    Loop
                End If
            End If
        End If


        ' The root is added once, after both passes, and the list is bound again.
        listDistribuzioniVI.Add(extTmp)

        tvwImmissione.ItemsSource = listDistribuzioniVI
        xChild = Nothing
    End Sub


    ''' <summary>
    ''' Attaches under the node whose guid is guidP every Sottosistema of the copied container xnC
    ''' whose Riferimento equals descP and whose Riferimento_Guid is blank or equals guidP. Each new
    ''' node is one level below that parent, and each matched element is removed from xnC so no
    ''' later call can attach it again.
    ''' </summary>
    Private Sub Caricatxv(xnC As Chilkat.Xml, descP As String, guidP As String, ByRef exttmp As TrattoEsterno, stag As String)
        Dim xTmp, xChild As Chilkat.Xml
        Dim idxF, idxF1, idxF2, idxF3, idxF4, tLivello As Integer

        ' getidxTxw returns the parent's level (2 to 6) and leaves its path in idxF to idxF4; one
        ' lookup serves every match here, since all share that parent.
        tLivello = getidxTxw(guidP, idxF, idxF1, idxF2, idxF3, idxF4, exttmp)
        xTmp = xnC.FindChild(stag)

        If Not xTmp Is Nothing Then
            xChild = mFunctionXml.XMLPointerToPath(xTmp, "Sottosistema")
            Do While Not xChild Is Nothing
                ' Saved before RemoveFromTree, which detaches xChild from its siblings.
                Dim xDopo As Chilkat.Xml = xChild.NextSibling
                Dim found As Boolean = False
                If mFunctionXml.XMLValueFromPath(xChild, "Riferimento") = descP Then
                    ' A blank Riferimento_Guid falls back to matching by description alone; when
                    ' it is set, description and guid must both agree.
                    If mFunctionXml.XMLValueFromPath(xChild, "Riferimento_Guid") = "" Then
                        found = True
                    Else
                        If mFunctionXml.XMLValueFromPath(xChild, "Riferimento_Guid") = guidP Then found = True
                    End If
                    If found Then
                        Dim nuovoTratto As Object
                        ' Level mapping: a DistVTrattoEsterno parent (2) gives a DistVTratto, 3 a
                        ' DistVTratto1, 4 a DistVTratto2, 5 a DistVTratto3. nuovoTratto is typed
                        ' Object, so the property assignments below are late-bound, which needs
                        ' Option Strict Off.
                        Select Case tLivello + 1
                            Case 3
                                nuovoTratto = New DistVTratto
                            Case 4
                                nuovoTratto = New DistVTratto1
                            Case 5
                                nuovoTratto = New DistVTratto2
                            Case 6
                                nuovoTratto = New DistVTratto3
                        End Select
                        ' As in the first pass, a missing guid is generated and written back, here
                        ' into the copy.
                        If xChild.GetAttrValue("guid") Is Nothing Then
                            nuovoTratto.Guid = getGUID()
                            xChild.AddAttribute("guid", nuovoTratto.Guid)
                        Else
                            nuovoTratto.Guid = xChild.GetAttrValue("guid")
                        End If
                        nuovoTratto.Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                        nuovoTratto.Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                        nuovoTratto.Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                        ' Padre takes the description passed in rather than the element's own
                        ' Riferimento; the match above makes them equal apart from letter case.
                        nuovoTratto.Padre = descP
                        nuovoTratto.Lunghezza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Lunghezza")).ToString("N02")
                        nuovoTratto.Trasmittanza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Trasmittanza_Termica|Valore")).ToString("N02")

                        ' Example: with guidP found at Tratti(1).TrattiFigli(0), getidxTxw returns
                        ' 3 with idxF 1 and idxF1 0, so a DistVTratto1 goes into
                        ' Tratti(1).TrattiFigli(0).TrattiFigli1 with the Looks3 icon in red.
                        Select Case tLivello + 1
                            Case 3
                                exttmp.Tratti(idxF).TrattiFigli.Add(CType(nuovoTratto, DistVTratto))
                                nuovoTratto.ImageV = "LooksTwo"
                                nuovoTratto.ColoreV = "Orange"
                            Case 4
                                exttmp.Tratti(idxF).TrattiFigli(idxF1).TrattiFigli1.Add(CType(nuovoTratto, DistVTratto1))
                                nuovoTratto.ImageV = "Looks3"
                                nuovoTratto.ColoreV = "Red"
                            Case 5
                                exttmp.Tratti(idxF).TrattiFigli(idxF1).TrattiFigli1(idxF2).TrattiFigli2.Add(CType(nuovoTratto, DistVTratto2))
                                nuovoTratto.ImageV = "Looks4"
                                nuovoTratto.ColoreV = "Green"
                            Case 6
                                exttmp.Tratti(idxF).TrattiFigli(idxF1).TrattiFigli1(idxF2).TrattiFigli2(idxF3).TrattiFigli3.Add(CType(nuovoTratto, DistVTratto3))
                                nuovoTratto.ImageV = "Looks5"
                                nuovoTratto.ColoreV = "Pink"
                        End Select

                        ' Removing the element from the copy marks it as attached.
                        xChild.RemoveFromTree()
                    End If
                End If
                xChild = xDopo
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Same two-pass rebuild as CaricaImmissione, reading the Estrazione container into
    ''' listDistribuzioniVE and binding it to tvwEstrazione; it also always leaves exactly one root.
    ''' </summary>
    Public Sub CaricaEstrazione()
        Dim xChild As Chilkat.Xml
        Dim extTmp As TrattoEsterno
        Dim distVTmp As DistVTrattoEsterno
        Dim descPTmp As String, guidPTmp As String
        Dim newXmlC As Chilkat.Xml = New Chilkat.Xml

        tvwEstrazione.ItemsSource = Nothing
        listDistribuzioniVE.Clear()

        extTmp = New TrattoEsterno("Aria esterna")
        extTmp.ColoreV = "Black"
        extTmp.ImageV = "Waves"
        extTmp.IsExpanded = True
        extTmp.IsSelected = False
        extTmp.Tratti.Clear()

        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            If mFunctionXml.xmlCanaliVentilazione.NumChildren > 0 Then

                'Inserisco la 1° coppia aria esterna - tratto 1

                If Not mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione") Is Nothing Then
                    ' First pass over the Estrazione container: only the first element whose
                    ' Riferimento is "(Aria esterna)" becomes a top-level segment.
                    xChild = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione").FirstChild()

                    Do While Not xChild Is Nothing
                        If xChild.NumChildren > 0 Then
                            distVTmp = New DistVTrattoEsterno
                            If mFunctionXml.XMLValueFromPath(xChild, "Riferimento") = "(Aria esterna)" Then
                                If xChild.GetAttrValue("guid") Is Nothing Then
                                    distVTmp.Guid = getGUID()
                                    xChild.AddAttribute("guid", distVTmp.Guid)
                                Else
                                    distVTmp.Guid = xChild.GetAttrValue("guid")
                                End If
                                distVTmp.Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                                distVTmp.Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                                distVTmp.Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                                distVTmp.Padre = mFunctionXml.XMLValueFromPath(xChild, "Riferimento")
                                distVTmp.Lunghezza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Lunghezza")).ToString("N02")
                                distVTmp.Trasmittanza = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Calcolo_Analitico|Trasmittanza_Termica|Valore")).ToString("N02")
                                distVTmp.ImageV = "LooksOne"
                                distVTmp.ColoreV = "Blue"
                                distVTmp.IsExpanded = True
                                distVTmp.TrattiFigli.Clear()
                                descPTmp = distVTmp.Descrizione
                                guidPTmp = distVTmp.Guid

                                extTmp.Tratti.Add(distVTmp)
                                Exit Do
                            End If
                        End If
                        xChild = xChild.NextSibling
                    Loop
                End If
            End If
        End If

        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            ' The copy lets Caricatxv remove each attached element without touching the live
            ' Estrazione elements.
            newXmlC.LoadXml(mFunctionXml.xmlCanaliVentilazione.GetXml)
            If mFunctionXml.xmlCanaliVentilazione.NumChildren > 0 Then
                If Not mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione") Is Nothing Then
                    xChild = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione").FirstChild()
                    Do While Not xChild Is Nothing
                        If xChild.NumChildren > 0 Then
                            If mFunctionXml.XMLValueFromPath(xChild, "Riferimento") <> "(Aria esterna)" Then
                                ' As in the other tree, this call looks for children of the
                                ' element visited just before, then the current element becomes
                                ' the next parent.
                                Caricatxv(newXmlC, descPTmp, guidPTmp, extTmp, "Estrazione")
                                If xChild.GetAttrValue("guid") Is Nothing Then
                                    guidPTmp = getGUID()
                                    xChild.AddAttribute("guid", guidPTmp)
                                Else
                                    guidPTmp = xChild.GetAttrValue("guid")
                                End If
                                descPTmp = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                            End If
                        End If
                        xChild = xChild.NextSibling
                    Loop
                End If
            End If
        End If


        ' Root added once after both passes, then bound.
        listDistribuzioniVE.Add(extTmp)
        tvwEstrazione.ItemsSource = listDistribuzioniVE
        xChild = Nothing
    End Sub

    ''' <summary>
    ''' Searches the tree under exttmp depth-first for guidl and returns its level: 2 for a Tratti
    ''' entry, 3 for TrattiFigli, up to 6 for TrattiFigli3, or 0, the Integer default, when nothing
    ''' matches. The index parameters are ByRef and double as loop variables, so after a match they
    ''' hold its path, for instance i, j and z for a level-4 hit; indices deeper than the hit keep
    ''' whatever their loops last left.
    ''' </summary>
    Private Function getidxTxw(guidl As String, ByRef i As Integer, ByRef j As Integer, ByRef z As Integer, ByRef w As Integer, ByRef x As Integer, exttmp As TrattoEsterno) As Integer
        If exttmp.Tratti.Count > 0 Then
            For i = 0 To (exttmp.Tratti.Count - 1)
                ' A top-level match leaves i at its index through Exit For; deeper matches use
                ' Exit Function, so every enclosing loop variable keeps its position. Guids
                ' compare case-insensitively.
                If exttmp.Tratti(i).Guid = guidl Then
                    getidxTxw = 2
                    Exit For
                Else
                    For j = 0 To (exttmp.Tratti(i).TrattiFigli.Count - 1)
                        If exttmp.Tratti(i).TrattiFigli(j).Guid = guidl Then
                            getidxTxw = 3
                            Exit Function
                        Else
                            For z = 0 To (exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                If exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1(z).Guid = guidl Then
                                    getidxTxw = 4
                                    Exit Function
                                Else
                                    For w = 0 To (exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1(z).TrattiFigli2.Count - 1)
                                        If exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1(z).TrattiFigli2(w).Guid = guidl Then
                                            getidxTxw = 5
                                            Exit Function
                                        Else
                                            For x = 0 To (exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1(z).TrattiFigli2(w).TrattiFigli3.Count - 1)
                                                If exttmp.Tratti(i).TrattiFigli(j).TrattiFigli1(z).TrattiFigli2(w).TrattiFigli3(x).Guid = guidl Then
                                                    getidxTxw = 6
                                                    Exit Function
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the index of the first top-level segment whose Descrizione equals descPadre,
    ''' case-insensitively, or -1 when none does or the list is empty; with two segments both
    ''' described as "Nuovo tratto", both lookups give 0.
    ''' </summary>
    Private Function getIdxTrattoPadre(trattoExt As TrattoEsterno, descPadre As String) As Integer
        getIdxTrattoPadre = -1
        If trattoExt.Tratti.Count > 0 Then
            For i = 0 To (trattoExt.Tratti.Count - 1)
                If trattoExt.Tratti(i).Descrizione = descPadre Then
                    getIdxTrattoPadre = i
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Same first-match rule one level down, within one DistVTrattoEsterno's TrattiFigli; -1 when
    ''' nothing matches.
    ''' </summary>
    Private Function getIdxTrattoFiglio(trattoPadre As DistVTrattoEsterno, descFiglio As String) As Integer
        getIdxTrattoFiglio = -1
        If trattoPadre.TrattiFigli.Count > 0 Then
            For i = 0 To (trattoPadre.TrattiFigli.Count - 1)
                If trattoPadre.TrattiFigli(i).Descrizione = descFiglio Then
                    getIdxTrattoFiglio = i
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Creates one segment in two places: a Sottosistema appended to the Immissione container,
    ''' created if missing, and a matching node in listDistribuzioniVI. lvl is the parent's level,
    ''' from 0 for the root to 4 for a DistVTratto2; descPadre and guidP identify that parent and
    ''' are stored as Riferimento and Riferimento_Guid. Nothing happens when the shared node is
    ''' Nothing.
    ''' </summary>
    Private Sub aggiungiImmissione(descPadre As String, lvl As Integer, guidP As String)
        Dim xTxv, xSottosistema As Chilkat.Xml
        ' The guid is generated once and used for both the XML attribute and the node, which is
        ' how later lookups tie them together.
        Dim nuovoGuid As String = getGUID()
        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            If mFunctionXml.xmlCanaliVentilazione.HasChildWithTag("Immissione") Then
                xTxv = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Immissione")
            Else
                xTxv = mFunctionXml.xmlCanaliVentilazione.NewChild("Immissione", "")
            End If
            ' NewChild appends at the end, so the new element follows its parent in document
            ' order, the ordering CaricaImmissione needs to reattach it.
            xSottosistema = xTxv.NewChild("Sottosistema", "")
            xSottosistema.AddAttribute("guid", nuovoGuid)
            Select Case lvl
                Case 0
                    'Nuovo padre
                    Dim distVTratto0 = New DistVTrattoEsterno
                    distVTratto0.Guid = nuovoGuid
                    distVTratto0.Descrizione = "Nuovo tratto"
                    distVTratto0.Padre = "(Aria esterna)"
                    distVTratto0.GuidPadre = guidP
                    distVTratto0.ImageV = "LooksOne"
                    distVTratto0.ColoreV = "Blue"
                    distVTratto0.IsSelected = True
                    distVTratto0.IsExpanded = True
                    ' Descrizione, Riferimento and Riferimento_Guid are exactly what
                    ' CaricaImmissione reads back; a top-level segment is recognised there by the
                    ' Riferimento text alone.
                    xSottosistema.NewChild("Descrizione", distVTratto0.Descrizione)
                    xSottosistema.NewChild("Riferimento", distVTratto0.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", distVTratto0.GuidPadre)
                    listDistribuzioniVI(0).Tratti.Add(distVTratto0)

                Case 1
                    'Nuovo figlio
                    Dim nuovoTratto1 = New DistVTratto
                    ' Level 1 finds the parent by description only, so with duplicate top-level
                    ' descriptions the new child goes under the first of them.
                    Dim idxP As Integer = getIdxTrattoPadre(listDistribuzioniVI(0), descPadre)
                    nuovoTratto1.Guid = nuovoGuid
                    nuovoTratto1.Descrizione = "Nuovo tratto"
                    nuovoTratto1.Padre = descPadre
                    nuovoTratto1.GuidPadre = guidP
                    nuovoTratto1.ImageV = "LooksTwo"
                    nuovoTratto1.ColoreV = "Orange"
                    nuovoTratto1.IsSelected = True
                    nuovoTratto1.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto1.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto1.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto1.GuidPadre)
                    listDistribuzioniVI(0).Tratti(idxP).TrattiFigli.Add(nuovoTratto1)
                Case 2

                    ' Every new node starts as "Nuovo tratto", so siblings share a description
                    ' until renamed; deeper levels therefore also match the parent by guid.
                    Dim nuovoTratto2 = New DistVTratto1
                    nuovoTratto2.Guid = nuovoGuid
                    nuovoTratto2.Descrizione = "Nuovo tratto"
                    nuovoTratto2.Padre = descPadre
                    nuovoTratto2.GuidPadre = guidP
                    nuovoTratto2.ImageV = "Looks3"
                    nuovoTratto2.ColoreV = "Red"
                    nuovoTratto2.IsSelected = True
                    nuovoTratto2.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto2.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto2.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto2.GuidPadre)
                    ' The whole tree is searched for a node matching both description and guid.
                    ' Exit For leaves only the innermost loop, so with unique guids exactly one
                    ' node receives the child; if none matches, the XML element exists but no node
                    ' appears until the next reload.
                    If listDistribuzioniVI(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).Descrizione = descPadre And
                            listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).Guid = guidP Then
                                    'Aggiungo il tratto
                                    listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Add(nuovoTratto2)
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                Case 3
                    Dim nuovoTratto3 = New DistVTratto2
                    nuovoTratto3.Guid = nuovoGuid
                    nuovoTratto3.Descrizione = "Nuovo tratto"
                    nuovoTratto3.Padre = descPadre
                    nuovoTratto3.GuidPadre = guidP
                    nuovoTratto3.ImageV = "Looks4"
                    nuovoTratto3.ColoreV = "Green"
                    nuovoTratto3.IsSelected = True
                    nuovoTratto3.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto3.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto3.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto3.GuidPadre)
                    If listDistribuzioniVI(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                    If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Descrizione = descPadre And
                                listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = guidP Then
                                        'Aggiungo il tratto
                                        listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Add(nuovoTratto3)
                                        Exit For
                                    End If
                                Next
                            Next
                        Next
                    End If
                Case 4
                    Dim nuovoTratto4 = New DistVTratto3
                    nuovoTratto4.Guid = nuovoGuid
                    nuovoTratto4.Descrizione = "Nuovo tratto"
                    nuovoTratto4.Padre = descPadre
                    nuovoTratto4.GuidPadre = guidP
                    nuovoTratto4.ImageV = "Looks5"
                    nuovoTratto4.ColoreV = "Pink"
                    nuovoTratto4.IsSelected = True
                    nuovoTratto4.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto4.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto4.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto4.GuidPadre)
                    If listDistribuzioniVI(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                                For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                    For h = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                        If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Descrizione = descPadre And
                                listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = guidP Then
                                            'Aggiungo il tratto
                                            listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Add(nuovoTratto4)
                                            Exit For
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    End If
            End Select
        End If
        xSottosistema = Nothing
        xTxv = Nothing
    End Sub

    ''' <summary>
    ''' Estrazione counterpart of aggiungiImmissione, with the same level numbering, icons and XML
    ''' children, working on listDistribuzioniVE and the Estrazione container.
    ''' </summary>
    Private Sub aggiungiEstrazione(descPadre As String, lvl As Integer, guidP As String)
        Dim xTxv, xSottosistema As Chilkat.Xml
        Dim nuovoGuid As String = getGUID()
        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            If mFunctionXml.xmlCanaliVentilazione.HasChildWithTag("Estrazione") Then
                xTxv = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag("Estrazione")
            Else
                xTxv = mFunctionXml.xmlCanaliVentilazione.NewChild("Estrazione", "")
            End If
            ' Appended at the end of the Estrazione container, after its parent, with the shared
            ' new guid.
            xSottosistema = xTxv.NewChild("Sottosistema", "")
            xSottosistema.AddAttribute("guid", nuovoGuid)
            Select Case lvl
                Case 0
                    'Nuovo padre
                    Dim distVTratto0 = New DistVTrattoEsterno
                    distVTratto0.Guid = nuovoGuid
                    distVTratto0.Descrizione = "Nuovo tratto"
                    distVTratto0.Padre = "(Aria esterna)"
                    distVTratto0.GuidPadre = guidP
                    distVTratto0.ImageV = "LooksOne"
                    distVTratto0.ColoreV = "Blue"
                    distVTratto0.IsSelected = True
                    distVTratto0.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", distVTratto0.Descrizione)
                    xSottosistema.NewChild("Riferimento", distVTratto0.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", distVTratto0.GuidPadre)
                    listDistribuzioniVE(0).Tratti.Add(distVTratto0)

                Case 1
                    'Nuovo figlio
                    Dim nuovoTratto1 = New DistVTratto
                    ' Parent looked up by description only, as in the Immissione version.
                    Dim idxP As Integer = getIdxTrattoPadre(listDistribuzioniVE(0), descPadre)
                    nuovoTratto1.Guid = nuovoGuid
                    nuovoTratto1.Descrizione = "Nuovo tratto"
                    nuovoTratto1.Padre = descPadre
                    nuovoTratto1.GuidPadre = guidP
                    nuovoTratto1.ImageV = "LooksTwo"
                    nuovoTratto1.ColoreV = "Orange"
                    nuovoTratto1.IsSelected = True
                    nuovoTratto1.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto1.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto1.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto1.GuidPadre)
                    listDistribuzioniVE(0).Tratti(idxP).TrattiFigli.Add(nuovoTratto1)
                Case 2

                    Dim nuovoTratto2 = New DistVTratto1
                    nuovoTratto2.Guid = nuovoGuid
                    nuovoTratto2.Descrizione = "Nuovo tratto"
                    nuovoTratto2.Padre = descPadre
                    nuovoTratto2.GuidPadre = guidP
                    nuovoTratto2.ImageV = "Looks3"
                    nuovoTratto2.ColoreV = "Red"
                    nuovoTratto2.IsSelected = True
                    nuovoTratto2.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto2.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto2.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto2.GuidPadre)
                    ' Deeper levels require the parent's description and guid to match, as in the
                    ' Immissione version.
                    If listDistribuzioniVE(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).Descrizione = descPadre And
                            listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).Guid = guidP Then
                                    'Aggiungo il tratto
                                    listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Add(nuovoTratto2)
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                Case 3
                    Dim nuovoTratto3 = New DistVTratto2
                    nuovoTratto3.Guid = nuovoGuid
                    nuovoTratto3.Descrizione = "Nuovo tratto"
                    nuovoTratto3.Padre = descPadre
                    nuovoTratto3.GuidPadre = guidP
                    nuovoTratto3.ImageV = "Looks4"
                    nuovoTratto3.ColoreV = "Green"
                    nuovoTratto3.IsSelected = True
                    nuovoTratto3.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto3.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto3.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto3.GuidPadre)
                    If listDistribuzioniVE(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                    If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Descrizione = descPadre And
                                listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = guidP Then
                                        'Aggiungo il tratto
                                        listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Add(nuovoTratto3)
                                        Exit For
                                    End If
                                Next
                            Next
                        Next
                    End If
                Case 4
                    Dim nuovoTratto4 = New DistVTratto3
                    nuovoTratto4.Guid = nuovoGuid
                    nuovoTratto4.Descrizione = "Nuovo tratto"
                    nuovoTratto4.Padre = descPadre
                    nuovoTratto4.GuidPadre = guidP
                    nuovoTratto4.ImageV = "Looks5"
                    nuovoTratto4.ColoreV = "Pink"
                    nuovoTratto4.IsSelected = True
                    nuovoTratto4.IsExpanded = True
                    xSottosistema.NewChild("Descrizione", nuovoTratto4.Descrizione)
                    xSottosistema.NewChild("Riferimento", nuovoTratto4.Padre)
                    xSottosistema.NewChild("Riferimento_Guid", nuovoTratto4.GuidPadre)
                    If listDistribuzioniVE(0).Tratti.Count > 0 Then
                        For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                            For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                                For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                                    For h = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                        If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Descrizione = descPadre And
                                listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = guidP Then
                                            'Aggiungo il tratto
                                            listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Add(nuovoTratto4)
                                            Exit For
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    End If
            End Select
        End If
        xSottosistema = Nothing
        xTxv = Nothing
    End Sub

    ''' <summary>
    ''' Returns the Sottosistema directly under the sTag container whose guid attribute equals
    ''' sGuid, or Nothing when the shared node or the container is missing, the container is empty,
    ''' or nothing matches. Searching only direct children works for every level because all
    ''' segments are stored flat in the container and linked by Riferimento_Guid.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String, sTag As String) As Chilkat.Xml
        Dim nTmp As Chilkat.Xml
        Dim n1 As Chilkat.Xml
        getElementoSelezionato = Nothing

        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            If mFunctionXml.xmlCanaliVentilazione.NumChildren > 0 Then
                nTmp = mFunctionXml.xmlCanaliVentilazione.GetChildWithTag(sTag)
                If Not nTmp Is Nothing Then
                    If nTmp.NumChildren > 0 Then
                        n1 = nTmp.GetChildWithAttr("Sottosistema", "guid", sGuid)
                        getElementoSelezionato = n1
                    End If
                End If
            End If
        End If
        nTmp = Nothing
    End Function

    ''' <summary>
    ''' Sets the three Immissione buttons from tipoSelImmiss while tvwImmissione has a selected
    ''' item; with none selected only adding is enabled.
    ''' </summary>
    Private Sub pulsantiImmissione()
        If Not tvwImmissione.SelectedItem Is Nothing Then
            Select Case tipoSelImmiss
                ' A selected item at nullo level leaves the buttons as they were.
                Case tipoSelDistV.nullo
                Case tipoSelDistV.esterno
                    ' On the root, adding is allowed only while there is no top-level segment, so
                    ' this path creates at most one; the root can be neither duplicated nor
                    ' deleted.
                    If listDistribuzioniVI(0).Tratti.Count > 0 Then
                        btnAggImmiss.IsEnabled = False
                    Else
                        btnAggImmiss.IsEnabled = True
                    End If
                    btnDuplImmiss.IsEnabled = False
                    btnElimImmiss.IsEnabled = False
                ' The padre to figlio2 levels enable every action.
                Case tipoSelDistV.padre
                    btnAggImmiss.IsEnabled = True
                    btnDuplImmiss.IsEnabled = True
                    btnElimImmiss.IsEnabled = True
                Case tipoSelDistV.figlio
                    btnAggImmiss.IsEnabled = True
                    btnDuplImmiss.IsEnabled = True
                    btnElimImmiss.IsEnabled = True
                Case tipoSelDistV.figlio1
                    btnAggImmiss.IsEnabled = True
                    btnDuplImmiss.IsEnabled = True
                    btnElimImmiss.IsEnabled = True
                Case tipoSelDistV.figlio2
                    btnAggImmiss.IsEnabled = True
                    btnDuplImmiss.IsEnabled = True
                    btnElimImmiss.IsEnabled = True
                ' DistVTratto3 is the deepest level, so adding below it is disabled.
                Case tipoSelDistV.figlio3
                    btnAggImmiss.IsEnabled = False
                    btnDuplImmiss.IsEnabled = True
                    btnElimImmiss.IsEnabled = True
            End Select
        Else
            btnAggImmiss.IsEnabled = True
            btnDuplImmiss.IsEnabled = False
            btnElimImmiss.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Same enabling rules for the Estrazione buttons, driven by tipoSelEstraz.
    ''' </summary>
    Private Sub pulsantiEstrazione()
        If Not tvwEstrazione.SelectedItem Is Nothing Then
            Select Case tipoSelEstraz
                Case tipoSelDistV.nullo
                Case tipoSelDistV.esterno
                    ' At most one top-level segment through the root path, as in the other tree.
                    If listDistribuzioniVE(0).Tratti.Count > 0 Then
                        btnAggEstraz.IsEnabled = False
                    Else
                        btnAggEstraz.IsEnabled = True
                    End If
                    btnDuplEstraz.IsEnabled = False
                    btnElimEstraz.IsEnabled = False
                Case tipoSelDistV.padre
                    btnAggEstraz.IsEnabled = True
                    btnDuplEstraz.IsEnabled = True
                    btnElimEstraz.IsEnabled = True
                Case tipoSelDistV.figlio
                    btnAggEstraz.IsEnabled = True
                    btnDuplEstraz.IsEnabled = True
                    btnElimEstraz.IsEnabled = True
                Case tipoSelDistV.figlio1
                    btnAggEstraz.IsEnabled = True
                    btnDuplEstraz.IsEnabled = True
                    btnElimEstraz.IsEnabled = True
                Case tipoSelDistV.figlio2
                    btnAggEstraz.IsEnabled = True
                    btnDuplEstraz.IsEnabled = True
                    btnElimEstraz.IsEnabled = True
                ' No adding below the deepest level.
                Case tipoSelDistV.figlio3
                    btnAggEstraz.IsEnabled = False
                    btnDuplEstraz.IsEnabled = True
                    btnElimEstraz.IsEnabled = True
            End Select
        Else
            btnAggEstraz.IsEnabled = True
            btnDuplEstraz.IsEnabled = False
            btnElimEstraz.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Loads both trees only when the shared node exists; otherwise the lists stay as they were.
    ''' </summary>
    Private Sub leggiDistribuzioni()
        If Not mFunctionXml.xmlCanaliVentilazione Is Nothing Then
            CaricaImmissione()

            CaricaEstrazione()

        End If
    End Sub

    ''' <summary>
    ''' After a save, copies Descrizione, Portata_Effettiva and Fabbisogni_Elettrici|Potenza from
    ''' the selected XML element into its tree node, then gives the node's children the new Padre
    ''' and rewrites their XML Riferimento. Caricatxv attaches a child only when its Riferimento
    ''' equals the parent's description, so without this a renamed parent would lose its children on
    ''' the next reload. The Estrazione branch runs only when tipoSelImmiss is nullo.
    ''' </summary>
    Private Sub aggiornaTvw()
        If tipoSelImmiss = tipoSelDistV.padre Then
            Dim xChild As Chilkat.Xml
            Dim idxP As Integer = -1
            ' The XML element and the node are both found through selectedGuid; the refresh below
            ' runs only when both exist.
            xChild = getElementoSelezionato(selectedGuid, "Immissione")
            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                If listDistribuzioniVI(0).Tratti(i).Guid = selectedGuid Then
                    idxP = i
                    Exit For
                End If
            Next
            ' And evaluates both sides, but neither can throw, so this acts as a plain both-found
            ' test.
            If Not xChild Is Nothing And idxP <> -1 Then
                listDistribuzioniVI(0).Tratti(idxP).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                listDistribuzioniVI(0).Tratti(idxP).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                listDistribuzioniVI(0).Tratti(idxP).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
            End If
            If listDistribuzioniVI(0).Tratti.Count > 0 Then
                For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                    For j = 0 To (listDistribuzioniVI(0).Tratti(idxP).TrattiFigli.Count - 1)
                        ' Only children whose GuidPadre equals this node's guid are renamed; each
                        ' one's XML element is found by guid with SearchForAttribute, and its
                        ' Riferimento is rewritten only when found.
                        If listDistribuzioniVI(0).Tratti(idxP).TrattiFigli(j).GuidPadre = listDistribuzioniVI(0).Tratti(idxP).Guid Then
                            listDistribuzioniVI(0).Tratti(idxP).TrattiFigli(j).Padre = listDistribuzioniVI(0).Tratti(idxP).Descrizione
                            Dim xSottosistema As Chilkat.Xml
                            Dim xCanale As Chilkat.Xml
                            xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione")
                            xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVI(0).Tratti(idxP).TrattiFigli(j).Guid)
                            If Not xSottosistema Is Nothing Then
                                xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVI(0).Tratti(idxP).Descrizione)
                            End If
                        End If
                    Next
                Next
            End If
            xChild = Nothing
        ElseIf tipoSelImmiss = tipoSelDistV.figlio Then
            ' Same steps one level down: locate the DistVTratto by guid, refresh it, then rename
            ' its DistVTratto1 children.
            Dim xChild As Chilkat.Xml
            Dim idxF As Integer = -1
            Dim idxF1 As Integer = -1
            xChild = getElementoSelezionato(selectedGuid, "Immissione")
            ' Exit For stops only the inner loop; with unique guids the indices still end up
            ' pointing at the single match.
            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                    If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).Guid = selectedGuid Then
                        idxF = j
                        idxF1 = i
                        Exit For
                    End If
                Next
            Next
            ' Values are reformatted with N02 and N00 as at load time, so the tree shows them the
            ' same way.
            If Not xChild Is Nothing And idxF <> -1 Then
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
            End If
            If listDistribuzioniVI(0).Tratti.Count > 0 Then
                For j = 0 To (listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1.Count - 1)
                    If listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).GuidPadre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Guid Then
                        listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).Padre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione
                        Dim xSottosistema As Chilkat.Xml
                        Dim xCanale As Chilkat.Xml
                        xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione")
                        xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).Guid)
                        If Not xSottosistema Is Nothing Then
                            xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione)
                        End If
                    End If
                Next
            End If
            xChild = Nothing
        ElseIf tipoSelImmiss = tipoSelDistV.figlio1 Then
            ' DistVTratto1 level: refresh the node, then rename its DistVTratto2 children in the
            ' list and their Riferimento in the XML.
            Dim xChild As Chilkat.Xml
            Dim idxF As Integer = -1
            Dim idxF1 As Integer = -1
            Dim idxF2 As Integer = -1
            xChild = getElementoSelezionato(selectedGuid, "Immissione")
            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                        If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = selectedGuid Then
                            idxF = k
                            idxF1 = i
                            idxF2 = j
                            Exit For
                        End If
                    Next
                Next
            Next
            If Not xChild Is Nothing And idxF <> -1 Then
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
            End If
            If listDistribuzioniVI(0).Tratti.Count > 0 Then
                For j = 0 To (listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2.Count - 1)
                    If listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).GuidPadre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Guid Then
                        listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).Padre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione
                        Dim xSottosistema As Chilkat.Xml
                        Dim xCanale As Chilkat.Xml
                        xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione")
                        xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).Guid)
                        If Not xSottosistema Is Nothing Then
                            xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione)
                        End If
                    End If
                Next
            End If
        ElseIf tipoSelImmiss = tipoSelDistV.figlio2 Then
            ' DistVTratto2 level: its DistVTratto3 children get the new description as Padre and
            ' Riferimento.
            Dim xChild As Chilkat.Xml
            Dim idxF As Integer = -1
            Dim idxF1 As Integer = -1
            Dim idxF2 As Integer = -1
            Dim idxF3 As Integer = -1
            xChild = getElementoSelezionato(selectedGuid, "Immissione")
            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                        For h = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                            If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = selectedGuid Then
                                idxF = h
                                idxF2 = k
                                idxF1 = i
                                idxF3 = j
                                Exit For
                            End If
                        Next
                    Next
                Next
            Next
            If Not xChild Is Nothing And idxF <> -1 Then
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
            End If
            If listDistribuzioniVI(0).Tratti.Count > 0 Then
                For j = 0 To (listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3.Count - 1)
                    If listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).GuidPadre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Guid Then
                        listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).Padre = listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione
                        Dim xSottosistema As Chilkat.Xml
                        Dim xCanale As Chilkat.Xml
                        xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Immissione")
                        xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).Guid)
                        If Not xSottosistema Is Nothing Then
                            xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione)
                        End If
                    End If
                Next
            End If
        ElseIf tipoSelImmiss = tipoSelDistV.figlio3 Then
            ' DistVTratto3 nodes have no children, so only the node's own fields are refreshed.
            Dim xChild As Chilkat.Xml
            Dim idxF As Integer = -1
            Dim idxF1 As Integer = -1
            Dim idxF2 As Integer = -1
            Dim idxF3 As Integer = -1
            Dim idxF4 As Integer = -1
            xChild = getElementoSelezionato(selectedGuid, "Immissione")
            For i = 0 To (listDistribuzioniVI(0).Tratti.Count - 1)
                For j = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli.Count - 1)
                    For k = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                        For h = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                            For z = 0 To (listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Count - 1)
                                If listDistribuzioniVI(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Guid = selectedGuid Then
                                    idxF = z
                                    idxF4 = h
                                    idxF2 = k
                                    idxF1 = i
                                    idxF3 = j
                                    Exit For
                                End If
                            Next
                        Next
                    Next
                Next
            Next
            If Not xChild Is Nothing And idxF <> -1 Then
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                listDistribuzioniVI(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
            End If

            xChild = Nothing
        ElseIf tipoSelEstraz <> tipoSelDistV.nullo And tipoSelImmiss = tipoSelDistV.nullo Then
            'Caso Estrazione
            If tipoSelEstraz = tipoSelDistV.padre Then
                ' Estrazione branch: the same refresh and renaming steps against
                ' listDistribuzioniVE and the Estrazione container, level by level.
                Dim xChild As Chilkat.Xml
                Dim idxP As Integer = -1
                xChild = getElementoSelezionato(selectedGuid, "Estrazione")
                For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                    If listDistribuzioniVE(0).Tratti(i).Guid = selectedGuid Then
                        idxP = i
                        Exit For
                    End If
                Next
                If Not xChild Is Nothing And idxP <> -1 Then
                    listDistribuzioniVE(0).Tratti(idxP).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                    listDistribuzioniVE(0).Tratti(idxP).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                    listDistribuzioniVE(0).Tratti(idxP).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                End If
                ' Children's Padre and XML Riferimento follow the renamed top-level segment, as in
                ' the Immissione branch.
                If listDistribuzioniVE(0).Tratti.Count > 0 Then
                    For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                        For j = 0 To (listDistribuzioniVE(0).Tratti(idxP).TrattiFigli.Count - 1)
                            If listDistribuzioniVE(0).Tratti(idxP).TrattiFigli(j).GuidPadre = listDistribuzioniVE(0).Tratti(idxP).Guid Then
                                listDistribuzioniVE(0).Tratti(idxP).TrattiFigli(j).Padre = listDistribuzioniVE(0).Tratti(idxP).Descrizione
                                Dim xSottosistema As Chilkat.Xml
                                Dim xCanale As Chilkat.Xml
                                xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione")
                                xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVE(0).Tratti(idxP).TrattiFigli(j).Guid)
                                If Not xSottosistema Is Nothing Then
                                    xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVE(0).Tratti(idxP).Descrizione)
                                End If
                            End If
                        Next
                    Next
                End If
                xChild = Nothing
            ElseIf tipoSelEstraz = tipoSelDistV.figlio Then
                ' DistVTratto level in the Estrazione tree, followed by renaming its DistVTratto1
                ' children.
                Dim xChild As Chilkat.Xml
                Dim idxF As Integer = -1
                Dim idxF1 As Integer = -1
                xChild = getElementoSelezionato(selectedGuid, "Estrazione")
                For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                    For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                        If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).Guid = selectedGuid Then
                            idxF = j
                            idxF1 = i
                            Exit For
                        End If
                    Next
                Next
                If Not xChild Is Nothing And idxF <> -1 Then
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                End If
                If listDistribuzioniVE(0).Tratti.Count > 0 Then
                    ' Child elements are looked up inside the Estrazione container only.
                    For j = 0 To (listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1.Count - 1)
                        If listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).GuidPadre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Guid Then
                            listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).Padre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione
                            Dim xSottosistema As Chilkat.Xml
                            Dim xCanale As Chilkat.Xml
                            xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione")
                            xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).TrattiFigli1(j).Guid)
                            If Not xSottosistema Is Nothing Then
                                xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF).Descrizione)
                            End If
                        End If
                    Next
                End If
                xChild = Nothing
            ElseIf tipoSelEstraz = tipoSelDistV.figlio1 Then
                ' DistVTratto1 level: refresh, then rename DistVTratto2 children.
                Dim xChild As Chilkat.Xml
                Dim idxF As Integer = -1
                Dim idxF1 As Integer = -1
                Dim idxF2 As Integer = -1
                xChild = getElementoSelezionato(selectedGuid, "Estrazione")
                For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                    For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                        For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                            If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).Guid = selectedGuid Then
                                idxF = k
                                idxF1 = i
                                idxF2 = j
                                Exit For
                            End If
                        Next
                    Next
                Next
                If Not xChild Is Nothing And idxF <> -1 Then
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                End If
                If listDistribuzioniVE(0).Tratti.Count > 0 Then
                    For j = 0 To (listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2.Count - 1)
                        If listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).GuidPadre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Guid Then
                            listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).Padre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione
                            Dim xSottosistema As Chilkat.Xml
                            Dim xCanale As Chilkat.Xml
                            xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione")
                            xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).TrattiFigli2(j).Guid)
                            If Not xSottosistema Is Nothing Then
                                xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF2).TrattiFigli1(idxF).Descrizione)
                            End If
                        End If
                    Next
                End If
            ElseIf tipoSelEstraz = tipoSelDistV.figlio2 Then
                ' DistVTratto2 level: refresh, then rename DistVTratto3 children.
                Dim xChild As Chilkat.Xml
                Dim idxF As Integer = -1
                Dim idxF1 As Integer = -1
                Dim idxF2 As Integer = -1
                Dim idxF3 As Integer = -1
                xChild = getElementoSelezionato(selectedGuid, "Estrazione")
                For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                    For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                        For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                            For h = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).Guid = selectedGuid Then
                                    idxF = h
                                    idxF2 = k
                                    idxF1 = i
                                    idxF3 = j
                                    Exit For
                                End If
                            Next
                        Next
                    Next
                Next
                If Not xChild Is Nothing And idxF <> -1 Then
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                End If
                If listDistribuzioniVE(0).Tratti.Count > 0 Then
                    For j = 0 To (listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3.Count - 1)
                        If listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).GuidPadre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Guid Then
                            listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).Padre = listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione
                            Dim xSottosistema As Chilkat.Xml
                            Dim xCanale As Chilkat.Xml
                            xCanale = mFunctionXml.XMLPointerToPath(mFunctionXml.xmlCanaliVentilazione, "Estrazione")
                            xSottosistema = xCanale.SearchForAttribute(xCanale, "Sottosistema", "guid", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).TrattiFigli3(j).Guid)
                            If Not xSottosistema Is Nothing Then
                                xSottosistema.UpdateChildContent("Riferimento", listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF).Descrizione)
                            End If
                        End If
                    Next
                End If
            ElseIf tipoSelEstraz = tipoSelDistV.figlio3 Then
                ' Deepest level: only the node's own fields change.
                Dim xChild As Chilkat.Xml
                Dim idxF, idxF1, idxF2, idxF3, idxF4 As Integer
                idxF = -1
                idxF1 = -1
                idxF2 = -1
                idxF3 = -1
                idxF4 = -1
                xChild = getElementoSelezionato(selectedGuid, "Estrazione")
                For i = 0 To (listDistribuzioniVE(0).Tratti.Count - 1)
                    For j = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli.Count - 1)
                        For k = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1.Count - 1)
                            For h = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2.Count - 1)
                                For z = 0 To (listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3.Count - 1)
                                    If listDistribuzioniVE(0).Tratti(i).TrattiFigli(j).TrattiFigli1(k).TrattiFigli2(h).TrattiFigli3(z).Guid = selectedGuid Then
                                        idxF = z
                                        idxF4 = h
                                        idxF2 = k
                                        idxF1 = i
                                        idxF3 = j
                                        Exit For
                                    End If
                                Next
                            Next
                        Next
                    Next
                Next
                If Not xChild Is Nothing And idxF <> -1 Then
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Descrizione = mFunctionXml.XMLValueFromPath(xChild, "Descrizione")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Portata = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Portata_Effettiva")).ToString("N02")
                    listDistribuzioniVE(0).Tratti(idxF1).TrattiFigli(idxF3).TrattiFigli1(idxF2).TrattiFigli2(idxF4).TrattiFigli3(idxF).Wve = LoadNum(mFunctionXml.XMLValueFromPath(xChild, "Fabbisogni_Elettrici|Potenza")).ToString("N00")
                End If
                xChild = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the editor's data and refreshes the tree, but only when datiTratto.Applica is True.
    ''' When the shared node has not been set yet it is resolved first: from an Impianto element the
    ''' Ventilazione child is reused or created, then the Distribuzione_Aria node is taken from or
    ''' added to it depending on whether a Circuito_Primario child exists.
    ''' </summary>
    Public Sub Salva()
        If datiTratto.Applica Then
            If mFunctionXml.xmlCanaliVentilazione Is Nothing Then
                If Not xmlElemento Is Nothing Then
                    If xmlElemento.Tag = "Impianto" Then
                        If Not xmlElemento.HasChildWithTag("Ventilazione") Then
                            xmlElemento = xmlElemento.NewChild("Ventilazione", "")
                        Else
                            xmlElemento = xmlElemento.GetChildWithTag("Ventilazione")
                        End If
                    End If
                    If xmlElemento.HasChildWithTag("Circuito_Primario") Then
                        mFunctionXml.xmlCanaliVentilazione = xmlElemento.GetChildWithTag("Distribuzione_Aria")
                    Else
                        mFunctionXml.xmlCanaliVentilazione = xmlElemento.NewChild("Distribuzione_Aria", "")
                    End If
                End If
            End If
            ' aggiornaTvw reads the selected element's values back from the XML, so it runs after
            ' the editor's save.
            datiTratto.Salva()
            aggiornaTvw()
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the editor without touching the trees.
    ''' </summary>
    Public Sub Applica()
        datiTratto.Applica()
    End Sub

    ''' <summary>
    ''' Clears only the editor; the trees and the XML stay as they are.
    ''' </summary>
    Public Sub Azzera()
        datiTratto.Azzera()
    End Sub

End Class
