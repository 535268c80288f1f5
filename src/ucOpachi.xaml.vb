' Edits one opaque building component: its layers (lstStrati, shown in grdStratigrafia and
' grdLayers), a fixed 14-row result list (lstResult, shown in grdResult), surface resistances, and
' the check panels ucVerificheOpachi and vIgroOpachi. Loaded sets the Italian culture, wires the
' check panel's callbacks, runs Inizializza, and then fills the form from xNodoOpaco through
' LeggiOpaco when a node was supplied. Applica validates through ControlloVideata and, for a
' composition, runs CalcoloDaComposizione, CreaImgRetino and the hygrometric check. Salva runs
' Applica and then SalvaOpaco, which writes everything through Salvaxml and raises
' AggiornaElementoOpaco. The positions in lstResult are a contract shared by initResult,
' CalcoloDaComposizione, LeggiOpaco, Salvaxml, controllarisultati and the Leggi*Opachi callbacks.
' Option Compare Text makes every "=" and "<>" string comparison in the file case-insensitive,
' including the checks on "Positiva", "True" and the giacitura labels.
Option Compare Text
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Collections.ObjectModel
Imports C1.WPF.FlexGrid
Imports System.ComponentModel
Imports System.IO


''' <summary>
''' The control has one layer list and one result list per instance, and the grid edit handlers
''' share the focusChanged/textValue pair, so edits are handled one cell at a time.
''' </summary>
Public Class ucOpachi

    ''' <summary>
    ''' Set by the host before the control loads; if it is still Nothing at Loaded, the form stays
    ''' in the empty state that ResetForm leaves.
    ''' </summary>
    Public xNodoOpaco As Chilkat.Xml

    ''' <summary>
    ''' Raised by SalvaOpaco after Salvaxml has filled the Struttura node, and passes that same node
    ''' so the host can refresh its own view of the component.
    ''' </summary>
    Public Event AggiornaElementoOpaco(xn As Chilkat.Xml)


    ''' <summary>
    ''' Assigned in this class only by LeggiOpaco, from the node's guid attribute; SalvaOpaco uses
    ''' it to find the Struttura node to overwrite, and Salvaxml writes it back unchanged.
    ''' </summary>
    Private GuidOpaco As String
    Private indexCorrent As Integer

    Private bPrimoEdit As Boolean = True
    ''' <summary>
    ''' Ordered layer list bound to both grids at once; whenever the field is given a new instance
    ''' (btnAzzera, ResetForm) the grids must be rebound, or they keep showing the old list;
    ''' LeggiOpaco appends to whatever instance is current.
    ''' </summary>
    Dim lstStrati As New ObservableCollection(Of CMat)
    ''' <summary>
    ''' Built by initResult with 14 entries, index 0 total thickness through 13 time shift; every
    ''' Valore access elsewhere uses fixed indexes, so the entries must exist before any read or
    ''' write.
    ''' </summary>
    Dim lstResult As New ObservableCollection(Of RisultatoComponente)

    Dim alreadyFocused As Boolean

    ''' <summary>
    ''' Set by KeyboardLostFocus or CheckLostFocus when a grid editor loses keyboard focus; each
    ''' CellEditEnding branch reads it once and clears it, and PrepareCellForEdit clears it when a
    ''' new edit starts.
    ''' </summary>
    Private focusChanged As Boolean
    ''' <summary>
    ''' Upper-cased text of the editor that last lost focus; CellEditEnding commits this instead of
    ''' the editor's current text when focusChanged is set.
    ''' </summary>
    Private textValue As String

    ''' <summary>
    ''' Runs the setup in the order the rest depends on: culture first, then event wiring, then
    ''' Inizializza (which creates lstResult and a fresh lstStrati), and only then LeggiOpaco, which
    ''' writes into both.
    ''' </summary>
    Private Sub ucOpachi_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' With it-IT the decimal separator is a comma, which is why the grid handlers turn "."
        ' into "," before validating, and why numbers assigned to Text properties show commas.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("it-IT")
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture
        ' Gives WPF bindings in this control the same culture, so bound numbers format like the
        ' values set from code.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        ' Outside the regular PRO version the whole checks panel is hidden; its toggles are still
        ' read by Salvaxml and Applica.
        If regularPROVersion = False Then
            ucVerificheOpachi.Visibility = Windows.Visibility.Collapsed
        End If
        ' Clears any pending drag payload so DragDrop cannot insert a material picked before this
        ' control was shown.
        matCopiato = Nothing
        ' Starts hidden; cboOrigineDati_SelectionChanged and LeggiOpaco show it again only when
        ' gCalcoloDinamico is set and the origin is a composition.
        TabRDinamico.Visibility = Windows.Visibility.Collapsed

        ' The checks panel pulls values from this control through these callbacks; the three Leggi
        ' handlers return entries 1, 8 and 11 of lstResult through a ByRef argument.
        AddHandler ucVerificheOpachi.LeggiMassa, AddressOf LeggiMassaOpachi
        AddHandler ucVerificheOpachi.LeggiTrasmittanza, AddressOf LeggiTrasmittanzaOpachi
        AddHandler ucVerificheOpachi.LeggiTPeriodica, AddressOf LeggiTPeriodicaOpachi
        AddHandler ucVerificheOpachi.LeggiVerificheIgro, AddressOf LeggiVIgroOpachi
        AddHandler ucVerificheOpachi.MostraNascondiTAB, AddressOf MostraNascondiTab
        AddHandler ucVerificheOpachi.InizializzaVIgro, AddressOf InizializzaVIgro
        AddHandler vIgroOpachi.salvaGraficiAnno, AddressOf creaGraficiAnno
        vIgroOpachi.tipoComponente = TIpoVerificaDinamica.CAVITA
        ' Fills the giacitura and absorption combos and resets the form; LeggiOpaco below depends
        ' on that reset state.
        Inizializza()
        If Not xNodoOpaco Is Nothing Then
            LeggiOpaco(xNodoOpaco)

        End If
    End Sub

    ''' <summary>
    ''' Drop targets are registered only while tab index 1 (the layer grid) is selected; leaving it
    ''' unregisters both sources, removes the handlers and clears the base source's targets, so each
    ''' AddHandler here is paired with a RemoveHandler on exit.
    ''' </summary>
    Private Sub tabOpachi_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabOpachi.SelectionChanged
        If tabOpachi.SelectedIndex = 1 Then 'copio nella griglia la stratigrafia
            ddMatBase.RegisterDropTarget(grdStratigrafia, True)
            AddHandler ddMatBase.DragDrop, AddressOf DragDrop
            ddMatUtente.RegisterDropTarget(grdStratigrafia, True)
            AddHandler ddMatUtente.DragDrop, AddressOf DragDrop
        Else

            ddMatBase.RegisterDropTarget(grdStratigrafia, False)
            RemoveHandler ddMatBase.DragDrop, AddressOf DragDrop
            ddMatUtente.RegisterDropTarget(grdStratigrafia, False)
            RemoveHandler ddMatUtente.DragDrop, AddressOf DragDrop
            ddMatBase.ClearTargets()
        End If

    End Sub


#Region "Metodi del form"

    ''' <summary>
    ''' Appends an empty material row at the end; CompattaComposizione later drops it if no code is
    ''' entered, so blank rows never reach the calculation.
    ''' </summary>
    Private Sub btnAggiungi_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAggiungi.Click
        Dim matTmp = New CMat With {.Codice = "",
                                           .Categoria = "",
                                           .Descrizione = "",
                                           .Intonaco = False,
                                           .Conduttivita = 0,
                                           .Spessore = 0,
                                           .Enabled = True,
                                           .Conduttanza = 0,
                                           .MassaVolumica = 0,
                                           .CapacitaTS = 0,
                                           .ResistenzaVapore = 0,
                                           .PermeabilitaVapore = 0,
                                           .Retino = ""}

        ' Remembers the selected row; the new row is still appended at the end because -1 is
        ' passed to AggiungiRiga.
        indexCorrent = grdStratigrafia.SelectedIndex
        AggiungiRiga(matTmp, -1)

    End Sub

    ''' <summary>
    ''' Empties only the layer list; results, surface resistances and check states are left as they
    ''' are until the next Applica.
    ''' </summary>
    Private Sub btnAzzera_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAzzera.Click
        ' The layer picture no longer matches the emptied list, so it is hidden rather than
        ' redrawn.
        stk.Visibility = Windows.Visibility.Hidden
        grdStratigrafia.ItemsSource = Nothing
        ' Creates a new list instead of clearing the old one, then rebinds both grids to it.
        lstStrati = New ObservableCollection(Of CMat)
        ' Both grids must be given the new instance explicitly, otherwise they would keep
        ' displaying the discarded collection.
        grdStratigrafia.ItemsSource = lstStrati
        grdLayers.ItemsSource = lstStrati
    End Sub

    ''' <summary>
    ''' Opens the thickness-sizing dialog for a target transmittance, then writes the chosen
    ''' thickness into one layer and recalculates.
    ''' </summary>
    Private Sub btnLimitaT_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLimitaT.Click
        ' Created before Applica runs; if validation fails the dialog is simply never shown.
        Dim wnd As New wndLimitaTrasmittanza
        ' Applica compacts, validates and recalculates first, so the dialog gets a list without
        ' blank rows and up-to-date surface resistances.
        If Applica() = False Then Exit Sub
        Dim arr = lstStrati.Count
        If arr <> 0 Then
            ' A new List holding the same CMat objects, so the dialog sees the current layer
            ' values in grid order.
            wnd.ArrMateriali = (From c In lstStrati).ToList
            wnd.numMateriali = arr
            ' Rse goes into Ae and Rsi into AI; both are read from the text boxes through LoadNum.
            wnd.Ae = CType(LoadNum(txtRse.Text), Single)
            wnd.AI = CType(LoadNum(txtRsi.Text), Single)
            ' The legal limit is passed only when the transmittance check is on and the limit
            ' label holds a positive number; otherwise the dialog keeps its own default.
            If ucVerificheOpachi.tglTrasmittanza.IsChecked AndAlso LoadNum(ucVerificheOpachi.lblTLim.Text) > 0 Then
                wnd.limite = CType(LoadNum(ucVerificheOpachi.lblTLim.Text), Single)
            End If
            If wnd.ShowDialog() Then
                If wnd.Ok Then
                    ' A layer given by conductance has no thickness to adjust, so the change is
                    ' refused with a message; otherwise the new thickness SpS is stored and
                    ' Applica recomputes the results.
                    If lstStrati(wnd.riga).Conduttanza > 0 Then
                        ucMsg.NuovoMessaggio(0, "Impossibile modificare lo spessore dello strato prescelto perchè definito con la conduttanza!")

                    Else
                        lstStrati(wnd.riga).Spessore = wnd.SpS
                        Applica()
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decides per column whether the current row may be edited; column numbers 5 to 14 map to
    ''' code, hatch, description, conductivity, thickness, enabled, conductance, density, heat
    ''' capacity and vapour resistance.
    ''' </summary>
    Private Sub grdStratigrafia_BeginningEdit(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdStratigrafia.BeginningEdit
        Dim r As Integer = grdStratigrafia.SelectedIndex
        ' Stays True unless the code starts with "#"; so a row with code "MUR01" or no code
        ' cancels edits of columns 6 and 8–14, while a row with code "#1" may edit them.
        Dim bIsRetino = True
        If lstStrati(r).Codice <> "" Then
            If lstStrati(r).Codice.StartsWith("#") Then
                bIsRetino = False
            End If
        End If
        ' Editors arrive as a Border wrapping the real TextBox, which is why each branch unwraps
        ' Border.Child before touching the text.
        Select Case e.Column
            ' The code column is never cancelled; its text is upper-cased on entry to match the
            ' upper-case codes stored by CellEditEnding.
            Case 5 'codice
                If TypeOf e.Editor Is System.Windows.Controls.Border Then
                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    b.Text = b.Text.ToUpper
                End If
            Case 6 'ret
                If bIsRetino Then
                    e.Cancel = True
                End If

            ' Row Tag 1 is set when the chosen library material carries its own thickness, or by
            ' btnCerca for a "#" code; such rows keep their description read-only.
            Case 7 'descrizione
                If grdStratigrafia.Rows(e.Row).Tag = 1 Then
                    e.Cancel = True
                Else
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If

                End If
            ' For the numeric columns the editor text is shown with "," so it matches the it-IT
            ' format that checkValoreStrati reads.
            Case 8 'conduttività
                If bIsRetino = False Then
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If
                Else
                    e.Cancel = True
                End If
            Case 9 'spessore
                If bIsRetino = False Then
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If
                Else
                    e.Cancel = True
                End If
            Case 10 'enabled
                If bIsRetino Then
                    e.Cancel = True
                End If
            Case 11 'conduttanza
                If bIsRetino Then
                    e.Cancel = True
                End If
            Case 12 'massa volumica
                If bIsRetino = False Then
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If
                Else
                    e.Cancel = True
                End If
            Case 13 'capacita TS
                If bIsRetino = False Then
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If
                Else
                    e.Cancel = True
                End If

            Case 14 'resistenza al vapore
                If bIsRetino = False Then
                    If TypeOf e.Editor Is System.Windows.Controls.Border Then
                        Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                        b.Text = b.Text.Replace(".", ",")
                    End If
                Else
                    e.Cancel = True
                End If
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Commits a cell: column 5 resolves a material code into a full row, the numeric columns are
    ''' normalized and range-checked, and the other columns only clear the focus flag.
    ''' </summary>
    Private Sub grdStratigrafia_CellEditEnding(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdStratigrafia.CellEditEnding

        Dim column As Integer = e.Column
        Select Case column
            Case 5 'codice
                ' Stays Nothing unless the code starts with "#" or is found in an archive; Nothing
                ' leads to e.Cancel, which keeps the row's previous code.
                Dim matTmp As CMat = Nothing
                stk.Visibility = Windows.Visibility.Hidden
                If TypeOf e.Editor Is Border Then
                    Dim editorText = TryCast(TryCast(e.Editor, Border).Child, TextBox).Text.ToUpper
                    Dim trovato As Boolean = False
                    ' A "#" code creates a user-defined layer: a new CMat with only Codice set, so
                    ' its other fields keep CMat's own defaults and are typed in afterwards.
                    If editorText.StartsWith("#") Then
                        matTmp = New CMat
                        matTmp.Codice = editorText
                    Else
                        'cerco nel file xml
                        '<base>
                        For i = 0 To mat2.Count - 1
                            ' The base archive mat2 is searched first and the user archive matUte
                            ' only if nothing matched, so a code present in both resolves to the
                            ' base entry; the first match wins.
                            If UCase(mat2(i).Codice) = UCase(editorText) Then
                                matTmp = New CMat
                                matTmp = mat2(i)
                                trovato = True
                                Exit For
                            End If
                        Next
                        If trovato = False Then
                            '<utente>
                            For i = 0 To matUte.Count - 1
                                If UCase(matUte(i).Codice) = UCase(editorText) Then
                                    matTmp = New CMat
                                    matTmp = matUte(i)
                                    trovato = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If


                ' Values are copied field by field into the existing row object, so the row keeps
                ' its identity in lstStrati and the archive entry itself is never changed by later
                ' edits.
                If matTmp IsNot Nothing Then
                    lstStrati(e.Row).Codice = matTmp.Codice.ToUpper
                    lstStrati(e.Row).Categoria = matTmp.Categoria
                    lstStrati(e.Row).Descrizione = matTmp.Descrizione
                    lstStrati(e.Row).Intonaco = matTmp.Intonaco
                    lstStrati(e.Row).Conduttivita = matTmp.Conduttivita
                    lstStrati(e.Row).Spessore = matTmp.Spessore
                    ' Tag 1 locks the description column in BeginningEdit; a library material
                    ' without a stored thickness leaves it editable.
                    If matTmp.Spessore > 0 Then
                        grdStratigrafia.Rows(e.Row).Tag = 1
                    Else
                        grdStratigrafia.Rows(e.Row).Tag = 0
                    End If
                    lstStrati(e.Row).Enabled = matTmp.Enabled
                    lstStrati(e.Row).Conduttanza = matTmp.Conduttanza
                    lstStrati(e.Row).MassaVolumica = matTmp.MassaVolumica
                    lstStrati(e.Row).CapacitaTS = matTmp.CapacitaTS
                    lstStrati(e.Row).PermeabilitaVapore = matTmp.PermeabilitaVapore
                    lstStrati(e.Row).ResistenzaVapore = matTmp.ResistenzaVapore
                    ' A stored vapour resistance of 0 is replaced by CalcoloResVapDry of the
                    ' vapour permeability, so every row resolved from an archive has a value for
                    ' Salvaxml's Sd calculation.
                    If matTmp.ResistenzaVapore = 0 Then
                        lstStrati(e.Row).ResistenzaVapore = mAllineamentoStrutture.CalcoloResVapDry(matTmp.PermeabilitaVapore)
                    End If

                    lstStrati(e.Row).Retino = matTmp.Retino
                Else
                    ' Unknown codes cancel the edit rather than leaving a half-filled row.
                    e.Cancel = True
                End If
            ' Non-text columns only consume the focus flag, so it cannot be misread by the next
            ' committed cell.
            Case 6
                If TypeOf e.Editor Is Border Then
                    If focusChanged = True Then
                        focusChanged = False
                    End If
                End If
            ' Description text goes through the same "." to "," swap as numbers; when focus left
            ' the editor, the committed text is the upper-cased textValue.
            Case 7 'descrizione
                If TypeOf e.Editor Is Border Then
                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    stk.Visibility = Windows.Visibility.Hidden
                    If focusChanged = True Then
                        b.Text = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        b.Text = b.Text.Replace(".", ",")
                    End If
                End If
            ' Conductivity must lie between 0 and 10 inclusive; "0.25" becomes "0,25" and is kept,
            ' while "12" shows the limit message and the cell is set to "0".
            Case 8 'conduttività
                If TypeOf e.Editor Is Border Then
                    Dim b As TextBox = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                    Dim sLeggi As String
                    ' When focus moved away before the commit, the text captured by
                    ' KeyboardLostFocus is used in place of the editor's current text.
                    If focusChanged = True Then
                        sLeggi = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        sLeggi = b.Text.Replace(".", ",")
                    End If

                    If checkValoreStrati(sLeggi, 0, 10) Then
                        b.Text = sLeggi
                    Else
                        ' Out-of-range input is not rejected; it is replaced with "0" after
                        ' checkValoreStrati has shown the message.
                        b.Text = "0"
                    End If
                End If

            Case 9 'spessore
                If TypeOf e.Editor Is Border Then
                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    Dim sLeggi As String
                    If focusChanged = True Then
                        sLeggi = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        sLeggi = b.Text.Replace(".", ",")
                    End If

                    ' Thickness uses the same 0 to 10 range, checked against the value read by
                    ' LoadNum.
                    If checkValoreStrati(sLeggi, 0, 10) Then
                        b.Text = sLeggi
                    Else
                        b.Text = "0"
                    End If

                End If
            Case 10 'enabled
                If TypeOf e.Editor Is Border Then
                    If focusChanged = True Then
                        focusChanged = False
                    End If
                End If
            Case 11 'conduttanza
                If TypeOf e.Editor Is Border Then
                    If focusChanged = True Then
                        focusChanged = False
                    End If
                End If
            Case 12 'massa volumica
                If TypeOf e.Editor Is Border Then
                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    Dim sLeggi As String
                    If focusChanged = True Then
                        sLeggi = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        sLeggi = b.Text.Replace(".", ",")
                    End If

                    ' Density must be between 1 and 99999999; a failing value is still written as
                    ' "0".
                    If checkValoreStrati(sLeggi, 1, 99999999) Then
                        b.Text = sLeggi
                    Else
                        b.Text = "0"
                    End If

                End If
            Case 13 'capacita TS
                If TypeOf e.Editor Is Border Then
                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    Dim sLeggi As String
                    If focusChanged = True Then
                        sLeggi = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        sLeggi = b.Text.Replace(".", ",")
                    End If

                    ' Specific heat capacity uses the same 1 to 99999999 range as density.
                    If checkValoreStrati(sLeggi, 1, 99999999) Then
                        b.Text = sLeggi
                    Else
                        b.Text = "0"
                    End If

                End If
            Case 14 'resistenza al vapore
                If TypeOf e.Editor Is Border Then

                    Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                    Dim sLeggi As String
                    If focusChanged = True Then
                        sLeggi = textValue.Replace(".", ",")
                        focusChanged = False
                    Else
                        sLeggi = b.Text.Replace(".", ",")
                    End If

                    ' Vapour resistance accepts 0, unlike density and heat capacity; 0 is also the
                    ' value that CellEditEnding and btnDuplica replace with CalcoloResVapDry for
                    ' archive materials.
                    If checkValoreStrati(sLeggi, 0, 99999999) Then
                        b.Text = sLeggi
                    Else
                        b.Text = "0"
                    End If

                End If
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Hooks a lost-focus handler on each editor so that a commit caused by clicking elsewhere
    ''' still sees the text that was typed.
    ''' </summary>
    Private Sub grdStratigrafia_PrepareCellForEdit(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdStratigrafia.PrepareCellForEdit
        If TypeOf e.Editor Is Border Then
            focusChanged = False
            ' Columns 10 and 11 use CheckBox editors and are given CheckLostFocus; every other
            ' column's editor is treated as a TextBox.
            If e.Column <> 10 And e.Column <> 11 Then
                Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
                AddHandler b.LostKeyboardFocus, AddressOf KeyboardLostFocus


            Else
                Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.CheckBox)
                AddHandler b.LostKeyboardFocus, AddressOf CheckLostFocus

            End If
        End If
    End Sub

    Private Sub grdStratigrafia_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdStratigrafia.Loaded
        ' Hides the row-header column and makes the header row tall enough for the long column
        ' titles.
        grdStratigrafia.RowHeaders.Columns(0).Visible = False
        grdStratigrafia.ColumnHeaders.Rows(0).Height = 65
    End Sub

    Private Sub grdLayers_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdLayers.Loaded
        grdLayers.ColumnHeaders.Rows(0).Height = 65
    End Sub

    Private Sub grdResult_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdResult.Loaded
        grdResult.ColumnHeaders.Rows(0).Height = 30

    End Sub
    ''' <summary>
    ''' Result cells can only be edited when grdResult is enabled, which
    ''' cboOrigineDati_SelectionChanged allows just for non-composition origins; there is no range
    ''' check here, because controllarisultati does it at validation.
    ''' </summary>
    Private Sub grdResult_CellEditEnding(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdResult.CellEditEnding
        If TypeOf e.Editor Is Border Then

            Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
            stk.Visibility = Windows.Visibility.Hidden

            ' Uses the text captured on focus loss when there is one, with "." turned into "," as
            ' in the layer grid.
            If focusChanged = True Then
                b.Text = textValue.Replace(".", ",")
                focusChanged = False
            Else
                b.Text = b.Text.Replace(".", ",")
            End If


        End If
    End Sub

    ''' <summary>
    ''' Same focus tracking as the layer grid; result cells have only TextBox editors.
    ''' </summary>
    Private Sub grdResult_PrepareCellForEdit(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdResult.PrepareCellForEdit
        If TypeOf e.Editor Is Border Then
            Dim b = TryCast(TryCast(e.Editor, System.Windows.Controls.Border).Child, System.Windows.Controls.TextBox)
            focusChanged = False
            AddHandler b.LostKeyboardFocus, AddressOf KeyboardLostFocus

        End If
    End Sub

    ''' <summary>
    ''' Removes the selected layer and then clears the selection, so the grid does not keep pointing
    ''' at the row that moved into the deleted row's place.
    ''' </summary>
    Private Sub btnElimina_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim idx = grdStratigrafia.SelectedIndex
        If idx <> -1 Then
            lstStrati.RemoveAt(idx)
            ' Selection is cleared through SelectedItem, Selection and SelectedIndex together, so
            ' no stale selection is left in the grid.
            grdStratigrafia.SelectedItem = Nothing
            grdStratigrafia.Selection = Nothing
            grdStratigrafia.SelectedIndex = -1
            stk.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected layer one place up by removing and reinserting it; the top row (index 0)
    ''' and no selection (-1) are ignored.
    ''' </summary>
    Private Sub btnSu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim idx = grdStratigrafia.SelectedIndex
        ' For idx 2 the layer is removed and inserted at 1, and the previous layer 1 shifts to 2.
        If idx > 0 Then
            Dim mat As CMat = lstStrati(idx)
            lstStrati.RemoveAt(idx)
            lstStrati.Insert(idx - 1, mat)
            stk.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected layer one place down; the last row fails idx + 1 &lt; Count and is left
    ''' in place.
    ''' </summary>
    Private Sub btnGiu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim idx = grdStratigrafia.SelectedIndex
        If idx <> -1 AndAlso idx + 1 < lstStrati.Count Then
            Dim mat As CMat = lstStrati(idx)
            lstStrati.RemoveAt(idx)
            lstStrati.Insert(idx + 1, mat)
            stk.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected layer into a new CMat and appends it to the end of the list, not right
    ''' after the source row.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs)
        Dim matOrig As CMat = CType(grdStratigrafia.SelectedItem, CMat)
        Dim idx = grdStratigrafia.SelectedIndex
        Dim newMat = New CMat
        ' Each field is read into a local and then assigned; NFourier, NNodi, Dx and
        ' CapacitaSpecifica are not copied, because CalcoloDaComposizione computes them again.
        Dim varCodice As String = matOrig.Codice
        Dim varCategoria As String = matOrig.Categoria
        Dim varDescrizione As String = matOrig.Descrizione
        Dim varCapacitaTS As Double = matOrig.CapacitaTS
        Dim varConduttanza As Double = matOrig.Conduttanza
        Dim varConduttivita As Double = matOrig.Conduttivita
        Dim varIntonaco As Boolean = matOrig.Intonaco
        Dim varIsolante As Boolean = matOrig.Isolante
        Dim varMassaVolumica As Double = matOrig.MassaVolumica
        Dim varPermeabilitaVapore As Double = matOrig.PermeabilitaVapore
        Dim varResistenzaVapore As Double = matOrig.ResistenzaVapore
        ' As when resolving a code, a vapour resistance of 0 is replaced by the value
        ' CalcoloResVapDry gives for the permeability.
        If matOrig.ResistenzaVapore = 0 Then
            varResistenzaVapore = mAllineamentoStrutture.CalcoloResVapDry(matOrig.PermeabilitaVapore)
        End If

        Dim varRetino As String = matOrig.Retino
        Dim varSpessore As Double = matOrig.Spessore
        newMat.Codice = varCodice
        newMat.Categoria = varCategoria
        newMat.CapacitaTS = varCapacitaTS
        newMat.Conduttanza = varConduttanza
        newMat.Conduttivita = varConduttivita
        newMat.Descrizione = varDescrizione
        newMat.Intonaco = varIntonaco
        newMat.Isolante = varIsolante
        newMat.MassaVolumica = varMassaVolumica
        newMat.PermeabilitaVapore = varPermeabilitaVapore
        newMat.ResistenzaVapore = varResistenzaVapore
        newMat.Retino = varRetino
        newMat.Spessore = varSpessore
        ' Enabled is not copied but derived: a layer defined by conductance gets False and any
        ' other layer gets True, the same rule LeggiOpaco uses.
        If newMat.Conduttanza > 0 Then
            newMat.Enabled = False
        Else
            newMat.Enabled = True
        End If

        ' Writes the source row's own thickness back to it; AggiungiRiga then does the same
        ' through selIdx.
        lstStrati(idx).Spessore = varSpessore

        AggiungiRiga(newMat, idx)

    End Sub

    ''' <summary>
    ''' Opens the material browser for the selected row; for a "#" row the dialog is pre-filled with
    ''' the row's values so they can be edited.
    ''' </summary>
    Private Sub btnCerca_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim idx = grdStratigrafia.SelectedIndex
        Dim wnd As New wndMateriali
        ' Only user-defined "#" rows pre-fill the dialog; archive rows open it empty.
        If lstStrati(idx).Codice.StartsWith("#") Then
            wnd.lblCodice.Text = lstStrati(idx).Codice
            wnd.txtDescrizione.Text = lstStrati(idx).Descrizione
            wnd.chkInt.IsChecked = lstStrati(idx).Intonaco
            wnd.chkIso.IsChecked = lstStrati(idx).Isolante
            wnd.txtCondta.Text = lstStrati(idx).Conduttivita
            ' A positive conductivity selects the conductivity option; otherwise the row is
            ' treated as defined by conductance.
            If lstStrati(idx).Conduttivita > 0 Then
                wnd.chkCta.IsChecked = True
                wnd.chkCza.IsChecked = False
            Else
                wnd.chkCta.IsChecked = False
                wnd.chkCza.IsChecked = True
            End If
            wnd.txtSpessore.Text = lstStrati(idx).Spessore
            wnd.txtCondza.Text = lstStrati(idx).Conduttanza
            wnd.txtMassa.Text = lstStrati(idx).MassaVolumica
            wnd.txtcts.Text = lstStrati(idx).CapacitaTS
            wnd.txtmu.Text = lstStrati(idx).ResistenzaVapore
        End If

        wnd.strEnabled = True
        wnd.CercaCosa = ""

        ' Only a dialog that returns True changes the row.
        If wnd.ShowDialog = True Then
            If wnd.xmat IsNot Nothing Then ' copia il materiale
                Dim xstr As CMat = wnd.xmat
                ' The chosen material is copied field by field into the existing row object, as in
                ' CellEditEnding.
                lstStrati(idx).Codice = xstr.Codice
                lstStrati(idx).Categoria = xstr.Categoria
                lstStrati(idx).Descrizione = xstr.Descrizione
                lstStrati(idx).Intonaco = xstr.Intonaco
                lstStrati(idx).Conduttivita = xstr.Conduttivita
                lstStrati(idx).Spessore = xstr.Spessore
                lstStrati(idx).Enabled = xstr.Enabled
                lstStrati(idx).Conduttanza = xstr.Conduttanza
                lstStrati(idx).MassaVolumica = xstr.MassaVolumica
                lstStrati(idx).CapacitaTS = xstr.CapacitaTS
                lstStrati(idx).PermeabilitaVapore = xstr.PermeabilitaVapore
                lstStrati(idx).ResistenzaVapore = xstr.ResistenzaVapore
                lstStrati(idx).Retino = xstr.Retino
                wnd.Close()
            End If
            ' The "#" comparison is case-insensitive under Option Compare Text; a "#" code or a
            ' material with a stored thickness gets Tag 1, which locks the description column.
            If wnd.xmat.Codice = "#" Then
                grdStratigrafia.Rows(idx).Tag = 1
            Else
                If wnd.xmat.Spessore > 0 Then
                    grdStratigrafia.Rows(idx).Tag = 1
                Else
                    grdStratigrafia.Rows(idx).Tag = 0
                End If
            End If
        End If
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' Only the first character of the typed text is tested. Digits pass. "." or "," is entered
        ' as common.separatoreDecimale at the caret. Every other character, minus included, is
        ' blocked.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
            '******************************gestione della virgola come separatore del decimale
        ElseIf e.Text = "." Or e.Text = "," Then
            ' The typed "." or "," is swallowed (Handled = True) and common.separatoreDecimale is
            ' put in its place at the selection, so either key gives the same separator.
            Dim txt As TextBox = CType(sender, TextBox)
            ' Assigning SelectedText replaces any selected characters, so typing a separator over
            ' a selection overwrites it.
            txt.SelectedText = common.separatoreDecimale
            ' Moves the caret past the inserted separator, since setting SelectedText alone leaves
            ' the caret before it.
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True

        Else
            ' Any other character, letters and signs included, is blocked; text pasted in does not
            ' pass through this handler.
            e.Handled = True
        End If
        '*******************************
    End Sub

#End Region

#Region "Metodi legati agli oggetti UI"

    Private Sub TextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Switches between a layered composition (index 0) and results typed in by hand (any other
    ''' index), showing only the editors that apply.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged

        ' In composition mode the result grid is read-only, because CalcoloDaComposizione fills
        ' it.
        If Me.cboOrigineDati.SelectedIndex = 0 Then ' composizione

            grdResult.IsEnabled = False
            gboxStrati.Visibility = Windows.Visibility.Visible
            tabStratigrafia.Visibility = Windows.Visibility.Visible

            ucVerificheOpachi.VisualizzaVerificaIgrometrica(True)
            ' The hygrometric tab follows its toggle only in composition mode; in the other mode
            ' it is collapsed regardless of the toggle.
            If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
                TabVIgro.Visibility = Windows.Visibility.Visible
            Else
                TabVIgro.Visibility = Windows.Visibility.Collapsed
            End If
            ' The dynamic tab is shown only when gCalcoloDinamico is on; in composition mode it is
            ' otherwise left as it was.
            If gCalcoloDinamico = True Then
                TabRDinamico.Visibility = Windows.Visibility.Visible
            End If

        Else

            ' With external results the grid becomes editable and the values are checked later by
            ' controllarisultati.
            grdResult.IsEnabled = True

            gboxStrati.Visibility = Windows.Visibility.Collapsed
            tabStratigrafia.Visibility = Windows.Visibility.Collapsed
            ucVerificheOpachi.VisualizzaVerificaIgrometrica(False)
            TabVIgro.Visibility = Windows.Visibility.Collapsed

            TabRDinamico.Visibility = Windows.Visibility.Collapsed

        End If
        ' The picture is hidden in both modes; CreaImgRetino shows it again after the next
        ' calculation or giacitura change.
        stk.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Opens the absorption-factor table and copies the picked value into txtFattoreAss.
    ''' </summary>
    Private Sub btnProspFattoreAssorbimento_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspFattoreAssorbimento.Click

        Dim wndProspetto = New frmProspettoNew

        wndProspetto.NomeFile = "PAss.htm"
        wndProspetto.dimensionaFrm()
        ' NomeFile is read again after dimensionaFrm; the modal path, the only one that copies a
        ' value back, is used when it still ends in "htm".
        If wndProspetto.NomeFile.EndsWith("htm") Then
            Dim ris = wndProspetto.ShowDialog
            If ris.HasValue Then
                If ris.Value Then
                    Me.txtFattoreAss.Text = wndProspetto.ValoreP.ToString
                End If
            End If
        Else
            wndProspetto.Show()
        End If
    End Sub

    ''' <summary>
    ''' Tells the checks panel the new giacitura and presets Rsi and Rse for it; combo indexes
    ''' follow garrayGiacitura as filled in Inizializza.
    ''' </summary>
    Private Sub cbogiacitura_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cbogiacitura.SelectionChanged

        ' The checks panel is told before Rsi and Rse change, so it sees the new giacitura even
        ' for the cases that only clear the text boxes.
        ucVerificheOpachi.AssegnaGiacituraXVerifica(Me.cbogiacitura.SelectedIndex)
        ' Presets by index: 0 gives 0.13/0.04, 1 gives 0.1/0.04, 2 gives 0.17/0.04, 3 gives
        ' 0.13/0.13, 6 gives 0.13/0, 7 gives 0.17/0; 4 and 5 clear both boxes for manual entry,
        ' and -1 changes nothing.
        Select Case Me.cbogiacitura.SelectedIndex
            Case 0
                ' A Double assigned to Text is converted with the current it-IT culture, so the
                ' box shows "0,13".
                txtRsi.Text = 0.13
                txtRse.Text = 0.04
            Case 3
                txtRsi.Text = 0.13
                txtRse.Text = 0.13
            Case 2
                txtRsi.Text = 0.17
                txtRse.Text = 0.04
            Case 1
                txtRsi.Text = 0.1
                txtRse.Text = 0.04
            Case 4
                txtRsi.Text = ""
                txtRse.Text = ""
            Case 5
                txtRsi.Text = ""
                txtRse.Text = ""
            Case 7
                txtRsi.Text = 0.17
                txtRse.Text = 0
            Case 6
                txtRsi.Text = 0.13
                txtRse.Text = 0
        End Select

        ' The picture layout depends on the giacitura, so it is rebuilt here in composition mode.
        If Me.cboOrigineDati.SelectedIndex = 0 Then
            '*********** disegna retino
            CreaImgRetino()
        End If

    End Sub

    ''' <summary>
    ''' Quick calculation: it checks only the fast Rsi/Rse boxes, not id, description or absorption
    ''' factor as Applica does, and then computes from the layers.
    ''' </summary>
    Private Sub btnCalcTrasmittanza_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalcTrasmittanza.Click

        'controllo dei dati in input
        If ValidateFieldFast() = True Then
            Exit Sub
        End If

        ' Rows without a code are removed first, so the grid check and the calculation see the
        ' same compacted list.
        CompattaComposizione()
        ' Controllo grglia composizione
        If ControlloGrigliaComposizione = True Then Exit Sub

        ' CalcoloDaComposizione reads Rsi/Rse from txtRsi and txtRse, which the fast boxes mirror
        ' through the LostFocus handlers below.
        CalcoloDaComposizione()
    End Sub

    ''' <summary>
    ''' Mirrors the value into the fast box that ValidateFieldFast checks; the copy happens only on
    ''' focus loss, not while typing.
    ''' </summary>
    Private Sub txtRsi_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtRsi.LostFocus
        txtRsiFast.Text = txtRsi.Text
    End Sub

    Private Sub txtRse_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtRse.LostFocus
        txtRseFast.Text = txtRse.Text
    End Sub

    ''' <summary>
    ''' Opens the giacitura table and takes Rsi and Rse from the picked row.
    ''' </summary>
    Private Sub btnProspGiacitura_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspGiacitura.Click

        Dim wndProspetto = New frmProspettoNew
        wndProspetto.NomeFile = "6946_Tabella_1.htm"
        wndProspetto.dimensionaFrm()
        Dim ris = wndProspetto.ShowDialog
        If ris.HasValue Then
            If ris.Value Then

                Dim ArrVal As String = wndProspetto.ValoreP
                If ArrVal <> "" Then 'se visualizza e torna un array
                    ' The returned value is split on "?mci?" with empty parts dropped; parts 1 and
                    ' 2 become Rsi and Rse, so "x?mci?0,13?mci?0,04" gives 0,13 and 0,04, and an
                    ' empty field would shift the later parts forward.
                    Dim aRet As String() = ArrVal.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)

                    ' Part 0 of the split is not used.
                    Me.txtRsi.Text = LoadNum(aRet(1))
                    Me.txtRse.Text = LoadNum(aRet(2))
                End If

            End If
        End If


    End Sub

#Region "FocusCheck"
    ''' <summary>
    ''' Focus handlers for the id and description boxes select all text on entry; on leaving, the id
    ''' is upper-cased.
    ''' </summary>
    Private Sub txtdescr_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtdescr.LostFocus
        alreadyFocused = False
    End Sub

    ''' <summary>
    ''' SelectAll on focus lets a new value replace the old one with a single keystroke.
    ''' </summary>
    Private Sub txtdescr_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtdescr.GotFocus
        txtdescr.SelectAll()
        alreadyFocused = True
    End Sub

    Private Sub txtid_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtid.GotFocus
        txtid.SelectAll()
        alreadyFocused = True
    End Sub

    Private Sub txtid_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtid.LostFocus
        ' Ids are stored upper-case, so Salvaxml writes the id attribute in upper case after focus
        ' has left the box.
        txtid.Text = UCase(txtid.Text)
        alreadyFocused = False
    End Sub

    ''' <summary>
    ''' Attached by PrepareCellForEdit to both grids' TextBox editors; it saves the text before the
    ''' grid commits, so CellEditEnding can use it.
    ''' </summary>
    Private Sub KeyboardLostFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)

        If TypeOf e.OldFocus Is TextBox Then
            Dim txtbox As TextBox = TryCast(e.OldFocus, TextBox)
            ' The text is upper-cased here, so a description committed after focus loss is stored
            ' in capitals.
            textValue = txtbox.Text.ToUpper
            focusChanged = True
        End If

    End Sub
    ''' <summary>
    ''' Callback for ucVerificheOpachi.LeggiMassa; returns entry 1 of lstResult, the surface mass.
    ''' </summary>
    Public Sub LeggiMassaOpachi(ByRef T As Double)

        T = lstResult(1).Valore


    End Sub

    ''' <summary>
    ''' Callback for LeggiTrasmittanza; returns entry 8, the thermal transmittance.
    ''' </summary>
    Public Sub LeggiTrasmittanzaOpachi(ByRef T As Double)

        T = lstResult(8).Valore


    End Sub
    ''' <summary>
    ''' Callback for LeggiTPeriodica; returns entry 11, the periodic thermal transmittance.
    ''' </summary>
    Public Sub LeggiTPeriodicaOpachi(ByRef T As Double)

        T = lstResult(11).Valore

    End Sub

    ''' <summary>
    ''' Returns the two hygrometric outcomes held by vIgroOpachi: surface condensation and
    ''' interstitial condensation.
    ''' </summary>
    Public Sub LeggiVIgroOpachi(ByRef Vcs As Boolean, ByRef Vcint As Boolean)
        Vcs = vIgroOpachi.VerificaCondSup
        Vcint = vIgroOpachi.VerificaCondInt
    End Sub

    ''' <summary>
    ''' Called by the checks panel when the hygrometric toggle changes; LeggiOpaco also calls it
    ''' while loading.
    ''' </summary>
    Public Sub MostraNascondiTab(mostra As Boolean)
        If mostra Then
            TabVIgro.Visibility = Windows.Visibility.Visible
        Else
            TabVIgro.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The hygrometric panel is initialized only when it is about to be shown; hiding it keeps its
    ''' data.
    ''' </summary>
    Public Sub InizializzaVIgro(mostra As Boolean)
        If mostra Then
            vIgroOpachi.inizializza()
        End If
    End Sub
    ''' <summary>
    ''' Checkbox editors have no text to save, so only the flag is set; the column 10 and 11
    ''' branches of CellEditEnding just clear it.
    ''' </summary>
    Private Sub CheckLostFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If TypeOf e.OldFocus Is CheckBox Then
            focusChanged = True
        End If
    End Sub

#End Region

#End Region

#Region "Metodi private per lavorare con questo form"

#Region "Trascinamento"
    ''' <summary>
    ''' Drop handler for the layer grid; the material comes from matCopiato, filled by the drag
    ''' source, not from the event arguments.
    ''' </summary>
    Private Sub DragDrop(ByVal s As Object, ByVal e As C1.WPF.DragDropEventArgs)
        Try


            ' No pending material means nothing to insert, for example after a drop was already
            ' handled.
            If matCopiato Is Nothing Then
                Exit Sub
            End If
            ' Any exception in the body, including a drop target that is not a C1FlexGrid, shows
            ' the message instead of propagating.
            Dim g As C1FlexGrid = TryCast(e.DropTarget, C1FlexGrid)
            ' The hit-tested row is not used to place the material; AggiungiRiga with -1 appends
            ' it at the end.
            Dim varint = g.HitTest(e.GetPosition(g)).Row

            ' Only the layer grid with a bound list accepts the material; matCopiato is cleared
            ' afterwards either way, so one drag inserts at most once.
            If g.Name = "grdStratigrafia" AndAlso g.ItemsSource IsNot Nothing Then
                AggiungiRiga(matCopiato, -1)

            End If
            '****
            matCopiato = Nothing
            '****


        Catch ex As Exception
            MessageBox.Show("Elemento non trascinabile.")
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Returns True when the value read by LoadNum lies within valMin..valMax inclusive; otherwise
    ''' it shows a message with both limits and returns False.
    ''' </summary>
    Private Function checkValoreStrati(val As String, valMin As Single, valMax As Double) As Boolean
        checkValoreStrati = True
        Dim x = LoadNum(val)
        ' Bounds are inclusive: with 0 and 10, "10" passes and "10,01" fails.
        If x < valMin Or x > valMax Then
            checkValoreStrati = False
            Dim _strMsg As String = "Il valore inserito eccede i limiti consentiti." + vbCrLf + "Il valore de'essere compreso tra " + valMin.ToString + " e " + valMax.ToString
            MessageBox.Show(_strMsg, "IXDEZAnet", MessageBoxButton.OK, MessageBoxImage.Error)

            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Gives a layer's share of the available pixels in proportion to its thickness: thickness ×
    ''' spaceTot / total thickness.
    ''' </summary>
    Private Function CalcolaDimensioneStratoRetino(strato As Integer, sp As Double, spaceTot As Double) As Double
        Dim ris As Double = 0
        ' -1 exits before any assignment, so the function returns the Double default 0.
        If strato = -1 Then
            Exit Function
        End If

        Dim x = lstStrati(strato).Spessore
        ' For a 0,30 layer in a 0,40 total over 400 px: 0,30 × 400 / 0,40 = 300 px; a total of 0
        ' gives 0, avoiding a division by zero.
        If sp > 0 Then
            ris = x * spaceTot / sp
        Else
            ris = 0
        End If

        Return ris
    End Function
    ''' <summary>
    ''' Rebuilds the layer picture in stk: one ucRetino tile per layer whose hatch code is found in
    ''' xmlRetino, each sized by its share of the total thickness.
    ''' </summary>
    Private Sub CreaImgRetino()
        'il controllo potrebbe essere fatto prima del click del calcolo
        Dim sp As Double
        Dim spaceTot As Double
        ' True lays the tiles out horizontally across the width; False stacks them vertically down
        ' the height.
        Dim bOrientamento = True
        ' With no giacitura selected nothing is rebuilt, and the old tiles stay in stk.
        If cbogiacitura.SelectedIndex <> -1 Then
            ' Giacitura entries 2, 4, 5 and 7 of garrayGiacitura are drawn vertically; the
            ' comparison with SelectedValue is case-insensitive under Option Compare Text.
            If cbogiacitura.SelectedValue = garrayGiacitura(2) _
            Or
                cbogiacitura.SelectedValue = garrayGiacitura(4) _
            Or
               cbogiacitura.SelectedValue = garrayGiacitura(5) _
            Or
                cbogiacitura.SelectedValue = garrayGiacitura(7) _
            Then
                bOrientamento = False
            End If

            ' Hidden while being rebuilt and shown again at the end only when there are layers.
            stk.Visibility = Windows.Visibility.Hidden
            stk.Children.Clear()
            ' The total covers every layer, so a layer without a matching hatch still takes its
            ' share, leaving an unfilled gap.
            For i = 0 To lstStrati.Count - 1
                sp += lstStrati(i).Spessore
            Next

            ' Sizes come from ActualWidth or ActualHeight, which are 0 until stk has been laid
            ' out, so a picture built before layout has zero-size tiles.
            If bOrientamento = True Then
                spaceTot = stk.ActualWidth
                stk.Orientation = Orientation.Horizontal
            Else
                spaceTot = stk.ActualHeight
                stk.Orientation = Orientation.Vertical
            End If

            For i = 0 To lstStrati.Count - 1
                Dim cod = lstStrati(i).Retino

                ' Looks up the node whose content is the upper-cased hatch code; its parent holds
                ' the image path in Percorso_Immagine.
                Dim xRetino As Chilkat.Xml = xmlRetino.SearchAllForContent(xmlRetino, UCase(cod))


                If xRetino IsNot Nothing Then
                    Dim xRet As Chilkat.Xml = xRetino.GetParent
                    If xRet IsNot Nothing Then
                        Dim p As String = xRet.GetChildContent("Percorso_Immagine")

                        'carica lo strato i-esimo con il suo sfondo

                        Dim rett As New ucRetino

                        ' The wmf extension is swapped for jpg, so the jpg file must exist under
                        ' PercorsoImmagini.
                        p = p.Replace("wmf", "jpg")

                        ' Files are loaded from PercorsoImmagini, with the orientation passed on
                        ' so the tile can turn its image to match.
                        rett.CaricaImmagine(PercorsoImmagini & "\" & p, bOrientamento)
                        'fa il ridimensionamento in rapporto si spessore i-esimo con spessore dell'intero componente 
                        If bOrientamento = True Then
                            ' Horizontal layouts set only the width and vertical layouts only the
                            ' height; the other dimension is left to the StackPanel.
                            rett.Width = CalcolaDimensioneStratoRetino(i, sp, spaceTot)
                        Else
                            rett.Height = CalcolaDimensioneStratoRetino(i, sp, spaceTot)
                        End If
                        'aggiunge lo strato allo stackpanel
                        stk.Children.Add(rett)

                    End If
                End If
            Next

        End If

        ' An empty list leaves the panel hidden even when a giacitura is selected.
        If lstStrati.Count > 0 Then
            stk.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Handler for vIgroOpachi.salvaGraficiAnno: fills the interstitial-condensation chart with
    ''' fixed series and saves every chart to pathSave.
    ''' </summary>
    Private Sub creaGraficiAnno(pathSave As String)

        Dim arrTempM1 = New List(Of String)
        Dim arrPvM1 = New List(Of String)
        Dim arrPsM1 = New List(Of String)
        ' These D, Dt, Sd and Sdt values are fixed strings and numbers, not derived from lstStrati
        ' or from the hygrometric calculation.
        vIgroOpachi.grafInterst.D = "0.02000|0.25000|0.03000|0.06000|0.01200|0.01200"
        vIgroOpachi.grafInterst.Dt = 0.384
        vIgroOpachi.grafInterst.Sd = "0.76000|2.00000|4.20000|0.06000|0.09600|0.09600"
        vIgroOpachi.grafInterst.Sdt = 7.212
        ' The same temperature, vapour-pressure and saturation-pressure series is added for each
        ' of the 12 months.
        For i = 1 To 12
            arrTempM1.Add("-1.93|-1.53|3.41|8.48|17.66|18.03|20.00")
            arrPvM1.Add("454|538|780|1108|1605|1620|1636")
            arrPsM1.Add("531|538|780|1108|2019|2066|2337")

        Next
        vIgroOpachi.grafInterst.arrTemp = arrTempM1.ToArray
        vIgroOpachi.grafInterst.arrPv = arrPvM1.ToArray
        vIgroOpachi.grafInterst.arrPs = arrPsM1.ToArray
        ' The series must be assigned before salvaGraficiAll, since it draws from the arrays set
        ' just above.
        vIgroOpachi.grafInterst.salvaGraficiAll(pathSave)
    End Sub

    ''' <summary>
    ''' Writes the component into the project XML under Opachi, in place of an existing Struttura
    ''' node with the same guid when one is found.
    ''' </summary>
    Private Sub SalvaOpaco()

        ' Saving happens only while the current code type is "Opaco"; the comparison is
        ' case-insensitive.
        If TipoCodiceCorrente = "Opaco" Then

            ' Creates the Opachi container when the project has none, so the path lookup on the
            ' next line has a node to find.
            Dim x As Chilkat.Xml = mFunctionXml.xmlStrutturePRJ.SearchForTag(Nothing, "Opachi")
            If x Is Nothing Then x = mFunctionXml.xmlStrutturePRJ.NewChild("Opachi", "")
            Dim Pointer As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Opachi")
            ' Matches the Struttura child by its guid attribute against GuidOpaco.
            x = Pointer.SearchForAttribute(Pointer, "Struttura", "guid", GuidOpaco)

            ' An existing node is emptied of children and refilled in place, so it keeps its
            ' position among the other structures; otherwise a new Struttura is appended.
            If x IsNot Nothing Then
                x.RemoveAllChildren()
            Else
                x = Pointer.NewChild("Struttura", "")
            End If

            ' Salvaxml removes the old attributes itself, so clearing the children is enough to
            ' rewrite the node.
            Salvaxml(x)
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
            ' Raised after the success message, with the filled node.
            RaiseEvent AggiornaElementoOpaco(x)

        End If
    End Sub


    ''' <summary>
    ''' Serializes the whole form into xn: attributes, descriptions, giacitura and origin codes,
    ''' Rsi/Rse, check toggles, the layers (composition only), the outputs and the check results;
    ''' LeggiOpaco reads the same paths back.
    ''' </summary>
    Public Sub Salvaxml(xn As Chilkat.Xml)

        ' Old attributes are removed first so that the three attributes written next are the only
        ' ones on the node.
        xn.RemoveAllAttributes()
        xn.AddAttribute("id", Trim(txtid.Text))
        xn.AddAttribute("guid", GuidOpaco)
        xn.AddAttribute("Tipo_Di_Componente", "Opaco")

        ' Appends children without removing existing ones; callers pass a node with no children,
        ' as SalvaOpaco does.
        xn.NewChild("Descrizione", txtdescr.Text)
        xn.NewChild("Descrizione1", txtprovenienza.Text)

        Dim xn2 As Chilkat.Xml
        xn2 = xn.NewChild("Tipo_Di_Componente", "")
        ' The component type is fixed: code 1, description "Opaco".
        xn2.NewChild("Codice", 1)
        xn2.NewChild("Descrizione", "Opaco")
        xn2 = xn.NewChild("Dati_Componente", "")
        Dim xn3 = xn2.NewChild("Origine_Dei_Dati", "")
        ' Combo indexes are stored one-based; LeggiOpaco subtracts 1 when reading Origine_Dei_Dati
        ' back.
        xn3.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
        xn3.NewChild("Descrizione", cboOrigineDati.Text)
        xn3 = xn2.NewChild("Giacitura", "")
        xn3.NewChild("Codice", Me.cbogiacitura.SelectedIndex + 1)

        ' The label text is saved as the description, and LeggiOpaco selects the giacitura by
        ' matching it against the combo values.
        xn3.NewChild("Descrizione", cbogiacitura.SelectedValue)

        ' Numeric text goes through ReplaceComma before being written, as every numeric value
        ' below does.
        xn2.NewChild("Rsi", ReplaceComma(txtRsi.Text))
        xn2.NewChild("Rse", ReplaceComma(txtRse.Text))
        Dim xn4 As Chilkat.Xml
        xn4 = xn2.NewChild("Verifiche", "")
        ' The check giacitura is written only when at least one of the three energy checks is on.
        If ucVerificheOpachi.tglTrasmittanza.IsChecked OrElse ucVerificheOpachi.tglMassa.IsChecked OrElse ucVerificheOpachi.tglTPeriodica.IsChecked Then
            xn4.NewChild("Giacitura", ucVerificheOpachi.cboVerificaCome.SelectedItem)
        End If
        ' Toggle states are written as the literal strings "True" and "False", which LeggiOpaco
        ' compares against "True".
        xn4.NewChild("Trasmittanza_Termica", CType(IIf(ucVerificheOpachi.tglTrasmittanza.IsChecked, "True", "False"), String))
        xn4.NewChild("Massa", CType(IIf(ucVerificheOpachi.tglMassa.IsChecked, "True", "False"), String))
        xn4.NewChild("Sfasamento", CType(IIf(ucVerificheOpachi.tglTPeriodica.IsChecked, "True", "False"), String))
        xn4.NewChild("Verifica_Igrometrica", CType(IIf(ucVerificheOpachi.tglVIgrometrica.IsChecked, "True", "False"), String))

        ' Layers are written only for a composition; origin index 1 writes no Layers node.
        Select Case cboOrigineDati.SelectedIndex
            Case 0 'composizione
                xn4 = xn2.NewChild("Layers", "")
                ' One Layer per row in list order, with id running from 1.
                For i = 0 To lstStrati.Count - 1
                    xn3 = xn4.NewChild("Layer", "")
                    ' Besides the input data each layer stores derived values: Sd from thickness
                    ' and vapour resistance, thermal resistance, and the discretization values
                    ' left by CalcoloDaComposizione.
                    xn3.NewChild("id", i + 1)
                    xn3.NewChild("Categoria", lstStrati(i).Categoria)
                    xn3.NewChild("Codice", lstStrati(i).Codice)
                    xn3.NewChild("Descrizione", lstStrati(i).Descrizione)
                    xn3.NewChild("Intonaco", CType(IIf(lstStrati(i).Intonaco = True, "True", "False"), String))
                    xn3.NewChild("ConduttivitaCalcolo", ReplaceComma(CStr(lstStrati(i).Conduttivita)))
                    xn3.NewChild("Spessore", ReplaceComma(CStr(lstStrati(i).Spessore)))
                    xn3.NewChild("Enabled", ReplaceComma(CStr(lstStrati(i).Enabled)))
                    xn3.NewChild("Conduttanza", ReplaceComma(CStr(lstStrati(i).Conduttanza)))
                    xn3.NewChild("Massa_Volumica", ReplaceComma(CStr(lstStrati(i).MassaVolumica)))
                    xn3.NewChild("Capacita_Termica", ReplaceComma(CStr(lstStrati(i).CapacitaTS)))
                    xn3.NewChild("ResVapDry", ReplaceComma(CStr(lstStrati(i).ResistenzaVapore)))
                    xn3.NewChild("PvaDry", ReplaceComma(CStr(lstStrati(i).PermeabilitaVapore)))
                    Dim rvd As Double = lstStrati(i).ResistenzaVapore
                    ' Sd comes from CalcoloSD of thickness and vapour resistance and is written
                    ' with five decimals.
                    Dim sD As Double = CalcoloSD(lstStrati(i).Spessore, rvd)
                    xn3.NewChild("Sd", ReplaceComma(Format(sD, "0.00000")))
                    ' CalcoloResistenza receives both conductivity and conductance together with
                    ' the thickness; the result is rounded to 7 decimals.
                    Dim ris = CalcoloResistenza(lstStrati(i).Conduttivita, lstStrati(i).Conduttanza, lstStrati(i).Spessore)
                    xn3.NewChild("Resistenza", ReplaceComma(CStr(Math.Round(ris, 7))))
                    xn3.NewChild("Numero_Fourier", ReplaceComma(CStr(lstStrati(i).NFourier)))
                    xn3.NewChild("NNodi", ReplaceComma(CStr(lstStrati(i).NNodi)))
                    xn3.NewChild("Dx", ReplaceComma(CStr(lstStrati(i).Dx)))
                    xn3.NewChild("Capacita_Termica_Specifica", ReplaceComma(CStr(lstStrati(i).CapacitaSpecifica)))
                    xn3.NewChild("Retino", UCase(lstStrati(i).Retino))
                Next
            Case 1
        End Select
        ' The absorption factor and the door and box flags are written for both origins.
        xn2.NewChild("Fattore_assorbimento_solare", ReplaceComma(txtFattoreAss.Text))
        xn2.NewChild("Porta", CType(IIf(chkPortaOpaca.IsChecked, "True", "False"), String))
        xn2.NewChild("Cassonetto", CType(IIf(chkCassonetto.IsChecked, "True", "False"), String))

        ' Output follows lstResult index order 0 to 13; renumbering the result list would change
        ' what is saved under each tag.
        xn3 = xn2.NewChild("Output", "")

        ' Entries 9 and 10 go under Capacita_Termica_Specifica, and entries 11 to 13 under
        ' Periodic_Thermal_Transmittance.
        xn3.NewChild("Spessore", ReplaceComma(lstResult(0).Valore.ToString))
        xn3.NewChild("Massa_Superficiale", ReplaceComma(lstResult(1).Valore.ToString))
        xn3.NewChild("Massa_Frontale", ReplaceComma(lstResult(2).Valore.ToString))
        xn3.NewChild("Massa_Totale", ReplaceComma(lstResult(3).Valore.ToString))
        xn3.NewChild("Rsi", ReplaceComma(lstResult(4).Valore.ToString))
        xn3.NewChild("Resistenza_Materiali", ReplaceComma(lstResult(5).Valore.ToString))
        xn3.NewChild("Rse", ReplaceComma(lstResult(6).Valore.ToString))
        xn3.NewChild("Resistenza", ReplaceComma(lstResult(7).Valore.ToString))
        xn3.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(8).Valore.ToString))
        ' xn is reused for each sub-node from here on; the node passed in is no longer referenced.
        xn = xn3.NewChild("Capacita_Termica_Specifica", "")
        xn.NewChild("Internal", ReplaceComma(lstResult(9).Valore.ToString))
        xn.NewChild("External", ReplaceComma(lstResult(10).Valore.ToString))
        xn = xn3.NewChild("Periodic_Thermal_Transmittance", "")
        xn.NewChild("Value", ReplaceComma(lstResult(11).Valore.ToString))
        xn.NewChild("DecrementFactor", ReplaceComma(lstResult(12).Valore.ToString))
        xn.NewChild("TimeShift", ReplaceComma(lstResult(13).Valore.ToString))
        ' For a composition the Output subtree of xml13786 is attached under this Output with the
        ' tag Risultati_13786.
        If cboOrigineDati.SelectedIndex = 0 Then
            'si tratta di una composizione
            xn = XMLPointerToPath(xml13786, "Output")
            ' When xml13786 has no Output node, nothing is attached.
            If xn IsNot Nothing Then
                xn.Tag = "Risultati_13786"
                xn3.AddChildTree(xn)
            End If

        End If

        ' Each check block is written only when its toggle is on, copying the value, the limit and
        ' the outcome text from the panel's labels.
        If ucVerificheOpachi.tglTrasmittanza.IsChecked = True Then

            xn = xn3.NewChild("Verifica_Trasmittanza", "")
            xn.NewChild("Valore", ReplaceComma(ucVerificheOpachi.lblT.Text))
            xn.NewChild("Limite_Di_Legge", ReplaceComma(ucVerificheOpachi.lblTLim.Text))
            xn.NewChild("Verifica", ucVerificheOpachi.lblVTrasm.Text)
        End If
        ' The Irradianza block is written when the mass or the periodic transmittance check is on,
        ' with the limit written as the fixed value 290.
        If ucVerificheOpachi.tglMassa.IsChecked OrElse ucVerificheOpachi.tglTPeriodica.IsChecked Then
            xn = xn3.NewChild("Verifica_Irradianza", "")
            xn.NewChild("Irradianza", ReplaceComma(CStr(Irradianza)))
            ' The mass and periodic transmittance blocks follow, each only when its own toggle is
            ' on.
            xn.NewChild("Limite_Di_Legge", ReplaceComma(CStr(290)))
            xn.NewChild("Verifica_Richiesta", ucVerificheOpachi.lblIrradianza.Text)
            If ucVerificheOpachi.tglMassa.IsChecked = True Then
                xn = xn3.NewChild("Verifica_Massa", "")
                xn.NewChild("Valore", ReplaceComma(ucVerificheOpachi.lblMassa.Text))
                xn.NewChild("Limite_Di_Legge", ReplaceComma(ucVerificheOpachi.lblMassaLim.Text))
                xn.NewChild("Verifica", ucVerificheOpachi.lblVMassa.Text)
            End If

            If ucVerificheOpachi.tglTPeriodica.IsChecked = True Then
                xn = xn3.NewChild("Verifica_Trasmittanza_Periodica", "")
                xn.NewChild("Valore", ReplaceComma(ucVerificheOpachi.lblTP.Text))
                xn.NewChild("Limite_Di_Legge", ReplaceComma(ucVerificheOpachi.lblTPLim.Text))

                xn.NewChild("Verifica", ucVerificheOpachi.lblVTperiodica.Text)
            End If
        End If

        ' The hygrometric check writes its own section under Dati_Componente.
        If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
            vIgroOpachi.SalvaXmlVerificaIgrometrica(xn2)
        End If

    End Sub

    ''' <summary>
    ''' Fills the form from a saved Struttura node, reversing Salvaxml, and restores the check
    ''' panel's indicators from the saved outcome strings.
    ''' </summary>
    Private Sub LeggiOpaco(xno As Chilkat.Xml)

        ' GuidOpaco must be set here so that a later SalvaOpaco overwrites this same node.
        GuidOpaco = xno.GetAttrValue("guid")
        txtid.Text = xno.GetAttrValue("id")

        txtdescr.Text = XMLValueFromPath(xno, "Descrizione")
        txtprovenienza.Text = XMLValueFromPath(xno, "Descrizione1")
        ' A node without Dati_Componente loads only its id and descriptions; the rest of the form
        ' keeps its reset state.
        If xno.FindChild("Dati_Componente") Is Nothing Then Exit Sub
        ' Setting the giacitura fires cbogiacitura_SelectionChanged, which overwrites Rsi and Rse
        ' with the presets; the saved values are therefore assigned right after it.
        cbogiacitura.SelectedValue = XMLValueFromPath(xno, "Dati_Componente|Giacitura|Descrizione")
        ' Saved values replace the presets just applied, so a user-edited Rsi or Rse comes back as
        ' saved.
        txtRsi.Text = CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Rsi")), String)
        txtRse.Text = CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Rse")), String)
        ' Only the exact text "True" (in any case) checks the door box.
        chkPortaOpaca.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Porta") = "True", True, False)
        ' A missing Cassonetto node means unchecked; any saved value other than "False" checks it.
        If XMLPointerToPath(xno, "Dati_Componente|Cassonetto") Is Nothing Then
            chkCassonetto.IsChecked = False
        Else
            chkCassonetto.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Cassonetto") = "False", False, True)
        End If
        ' Read through LoadNum and turned back into text, so the value shows in the current
        ' culture's format.
        txtFattoreAss.Text = CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Fattore_assorbimento_solare")), String)
        ' Codice is stored one-based; assigning the index fires cboOrigineDati_SelectionChanged,
        ' which switches the visible editors.
        cboOrigineDati.SelectedIndex = CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Origine_Dei_Dati|Codice")) - 1, Integer)
        ' Index 1 (external results) hides the dynamic tab and the hygrometric check; a
        ' composition shows them, the dynamic tab only with gCalcoloDinamico.
        If cboOrigineDati.SelectedIndex = 1 Then
            TabRDinamico.Visibility = Windows.Visibility.Collapsed
            ucVerificheOpachi.VisualizzaVerificaIgrometrica(False)
        Else
            If gCalcoloDinamico = True Then
                TabRDinamico.Visibility = Windows.Visibility.Visible
            End If
            ucVerificheOpachi.VisualizzaVerificaIgrometrica(True)
        End If

        ' The grids are unbound while layers are appended, so they are not refreshed on every Add,
        ' and are bound again after the loop.
        grdStratigrafia.ItemsSource = Nothing
        grdLayers.ItemsSource = Nothing
        ' The first Layer is found by path and the rest are visited with NextSibling, so every
        ' sibling after it is read as a layer.
        Dim nodoFiglio As Chilkat.Xml = XMLPointerToPath(xno, "Dati_Componente|Layers|Layer")
        Dim unStrato As CMat
        ' Layers are appended to the current lstStrati, which is the empty list ResetForm created
        ' when loading follows Loaded.
        Do While nodoFiglio IsNot Nothing
            unStrato = New CMat
            unStrato.Codice = XMLValueFromPath(nodoFiglio, "Codice")
            unStrato.Categoria = XMLValueFromPath(nodoFiglio, "Categoria")
            unStrato.Descrizione = XMLValueFromPath(nodoFiglio, "Descrizione")
            ' IIf gives 1 or 0, which ends up as True or False in the Boolean property.
            unStrato.Intonaco = IIf(XMLValueFromPath(nodoFiglio, "Intonaco") = "True",
                                    1, 0)
            unStrato.Conduttivita = LoadNum(XMLValueFromPath(nodoFiglio, "ConduttivitaCalcolo"))
            unStrato.Spessore = LoadNum(XMLValueFromPath(nodoFiglio, "Spessore"))
            unStrato.Conduttanza = LoadNum(XMLValueFromPath(nodoFiglio, "Conduttanza"))
            ' Enabled is derived from the saved conductance, not read from the saved Enabled
            ' value: conductance 0 gives True.
            unStrato.Enabled = IIf(LoadNum(XMLValueFromPath(nodoFiglio, "Conduttanza")) = 0, True, False)
            unStrato.MassaVolumica = LoadNum(XMLValueFromPath(nodoFiglio, "Massa_Volumica"))
            unStrato.CapacitaTS = LoadNum(XMLValueFromPath(nodoFiglio, "Capacita_Termica"))
            unStrato.ResistenzaVapore = LoadNum(XMLValueFromPath(nodoFiglio, "ResVapDry"))
            unStrato.PermeabilitaVapore = LoadNum(XMLValueFromPath(nodoFiglio, "PvaDry"))
            unStrato.CapacitaSpecifica = LoadNum(XMLValueFromPath(nodoFiglio, "Capacita_Termica_Specifica"))
            unStrato.NFourier = LoadNum(XMLValueFromPath(nodoFiglio, "Numero_Fourier"))
            ' The discretization values are restored, so grdLayers shows them before any
            ' recalculation.
            unStrato.NNodi = CInt(LoadNum(XMLValueFromPath(nodoFiglio, "NNodi")))
            unStrato.Dx = LoadNum(XMLValueFromPath(nodoFiglio, "Dx"))
            unStrato.Retino = XMLValueFromPath(nodoFiglio, "Retino")
            lstStrati.Add(unStrato)
            nodoFiglio = nodoFiglio.NextSibling()
        Loop
        ' Both grids are bound to the same filled list.
        grdStratigrafia.ItemsSource = lstStrati
        grdLayers.ItemsSource = lstStrati


        '*************** overlay della composizione
        CreaImgRetino()
        '***************

        ucVerificheOpachi.cboVerificaCome.SelectedValue = XMLValueFromPath(xno, "Dati_Componente|Verifiche|Giacitura")
        ' Each check's toggle is restored first; the values, limits and icons are then set from
        ' the saved Output block, and the matching tgl*Click method is called afterwards so the
        ' panel's own state follows.
        ucVerificheOpachi.tglTrasmittanza.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Verifiche|Trasmittanza_Termica") = "True",
                                                 True, False)
        ' "Positiva" shows the green icon and "Negativa" the red one; any other text leaves both
        ' hidden.
        If ucVerificheOpachi.tglTrasmittanza.IsChecked = True Then
            Dim verifica As String
            verifica = XMLValueFromPath(xno, "Dati_Componente|Output|Verifica_Trasmittanza|Verifica")

            ucVerificheOpachi.EllTrasm.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.icoTrasmGreen.Visibility = IIf(verifica = "Positiva",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoTrasmRed.Visibility = IIf(verifica = "Negativa",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.lblT.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.lblTMin.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.lblTLim.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.lblT.Text = CType(System.Math.Round(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Trasmittanza_Termica")), 3), String)
            ucVerificheOpachi.lblTLim.Text = CType(System.Math.Round(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Verifica_Trasmittanza|Limite_Di_Legge")), 3), String)
        Else

            ucVerificheOpachi.EllTrasm.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblT.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblTMin.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblTLim.Visibility = Windows.Visibility.Hidden
        End If
        ' Runs the panel's own toggle logic on the restored state, which may update what was set
        ' above.
        ucVerificheOpachi.tglTrasmittanzaClick()

        ' The mass check adds a yellow icon for "Non richiesta" and puts that text in the
        ' irradiance label; any other outcome hides the label.
        ucVerificheOpachi.tglMassa.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Verifiche|Massa") = "True",
                                                 True, False)
        If ucVerificheOpachi.tglMassa.IsChecked = True Then
            Dim verifica As String
            verifica = XMLValueFromPath(xno, "Dati_Componente|Output|Verifica_Massa|Verifica")

            ucVerificheOpachi.EllMassa.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.icoMassaGreen.Visibility = IIf(verifica = "Positiva",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoMassaYellow.Visibility = IIf(verifica = "Non richiesta",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ' Only the "Non richiesta" outcome writes the irradiance label text.
            If verifica = "Non richiesta" Then
                ucVerificheOpachi.lblIrradianza.Text = "Non richiesta"
            Else
                ucVerificheOpachi.lblIrradianza.Visibility = Windows.Visibility.Hidden
            End If
            ucVerificheOpachi.icoMassaRed.Visibility = IIf(verifica = "Negativa",
             Windows.Visibility.Visible, Windows.Visibility.Hidden)

            ucVerificheOpachi.lblMassa.Text = CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Massa_Superficiale")), String)
            ucVerificheOpachi.lblMassa.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.lblMassaLim.Visibility = Windows.Visibility.Visible

            ' The mass limit is not saved with the component; it is read again from the
            ' minimum-requirements tables for the current procedure.
            Dim xty As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Limiti|Raffrescamento")
            ' A procedure without a Raffrescamento entry shows "-" as the limit.
            Dim xtrasm As Chilkat.Xml = xty.SearchForAttribute(xty, "Procedura", "id_proc", CStr(id_Procedura))
            ' The limit is the Componente whose Giacitura attribute equals the check giacitura
            ' currently selected; with no match the label keeps its previous text.
            If xtrasm Is Nothing Then
                ucVerificheOpachi.lblMassaLim.Text = "-"
            Else
                Dim xMax As Chilkat.Xml = XMLPointerToPath(xtrasm, "Massa_Superficiale")
                If xMax IsNot Nothing Then
                    xMax = xMax.SearchForAttribute(xMax, "Componente", "Giacitura", CStr(ucVerificheOpachi.cboVerificaCome.SelectedItem))
                    If xMax IsNot Nothing Then
                        ucVerificheOpachi.lblMassaLim.Text = CStr(mGlobalFunctions.LoadNum(xMax.Content))
                    End If
                End If

            End If

        Else

            ucVerificheOpachi.EllMassa.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblMassa.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblMassaMax.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblMassaLim.Visibility = Windows.Visibility.Hidden
        End If
        ucVerificheOpachi.TglMassaClick()


        ' The periodic transmittance check follows the same pattern, with the value rounded to
        ' three decimals.
        ucVerificheOpachi.tglTPeriodica.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Verifiche|Sfasamento") = "True",
                                                 True, False)
        If ucVerificheOpachi.tglTPeriodica.IsChecked = True Then
            Dim verifica As String
            verifica = XMLValueFromPath(xno, "Dati_Componente|Output|Verifica_Trasmittanza_Periodica|Verifica")

            ucVerificheOpachi.EllTP.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.icoTPeriodicaGreen.Visibility = IIf(verifica = "Positiva",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoTPeriodicaYellow.Visibility = IIf(verifica = "Non richiesta",
                         Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoTPeriodicared.Visibility = IIf(verifica = "Negativa",
             Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ' The saved value goes through LoadNum twice before rounding to three decimals.
            ucVerificheOpachi.lblTP.Text = CType(System.Math.Round(LoadNum(CType(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Periodic_Thermal_Transmittance|Value")), String)), 3), String)
            ucVerificheOpachi.lblTP.Visibility = Windows.Visibility.Visible
            ucVerificheOpachi.lblTPLim.Visibility = Windows.Visibility.Visible
        Else

            ucVerificheOpachi.EllTP.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblTP.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblTPMin.Visibility = Windows.Visibility.Hidden
            ucVerificheOpachi.lblTPLim.Visibility = Windows.Visibility.Hidden
        End If
        ucVerificheOpachi.tglTPeriodicaClick()

        '****verifiche igrometriche 
        TabVIgro.Visibility = Windows.Visibility.Collapsed
        ' The hygrometric tab starts collapsed and is shown again, with its panel initialized,
        ' only when the saved toggle is "True".
        ucVerificheOpachi.tglVIgrometrica.IsChecked = IIf(XMLValueFromPath(xno, "Dati_Componente|Verifiche|Verifica_Igrometrica") = "True",
                                                 True, False)
        ' vIgroOpachi's two Verifica flags are set from the saved outcomes, so LeggiVIgroOpachi
        ' reports them without a new calculation.
        If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
            MostraNascondiTab(True)
            vIgroOpachi.inizializza()
            TabVIgro.Visibility = Windows.Visibility.Visible

            ucVerificheOpachi.EllIgroS.Visibility = Windows.Visibility.Visible
            Dim verifica As String 'S - superficiale
            verifica = XMLValueFromPath(xno, "Dati_Componente|Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica")
            ' Only "Positiva" counts as passed; "Negativa", an empty value or any other text gives
            ' False.
            vIgroOpachi.VerificaCondSup = IIf(verifica = "Positiva", True, False)
            ucVerificheOpachi.icoIgroSGreen.Visibility = IIf(verifica = "Positiva",
                        Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoIgroSred.Visibility = IIf(verifica = "Negativa",
             Windows.Visibility.Visible, Windows.Visibility.Hidden)

            ucVerificheOpachi.EllIgroI.Visibility = Windows.Visibility.Visible
            verifica = XMLValueFromPath(xno, "Dati_Componente|Verifica_Igrometrica|Condensa_Interstiziale|Esito|Verifica")
            vIgroOpachi.VerificaCondInt = IIf(verifica = "Positiva", True, False)
            ucVerificheOpachi.icoIgroIGreen.Visibility = IIf(verifica = "Positiva",
                       Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerificheOpachi.icoIgroIRed.Visibility = IIf(verifica = "Negativa",
             Windows.Visibility.Visible, Windows.Visibility.Hidden)
        Else
            ' With the check off only the tab and the surface indicator are hidden.
            MostraNascondiTab(False)
            ucVerificheOpachi.EllIgroS.Visibility = Windows.Visibility.Hidden
        End If

        '***********
        'carica gli elementi della risposta
        lstResult(0).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Spessore"))
        ' Results go back into the same lstResult entries by index, so the grid shows the saved
        ' values without a recalculation.
        lstResult(1).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Massa_Superficiale"))
        lstResult(2).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Massa_Frontale"))
        lstResult(3).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Massa_Totale"))
        lstResult(4).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Rsi"))
        lstResult(5).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Resistenza_Materiali"))
        lstResult(6).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Rse"))
        lstResult(7).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Resistenza"))
        lstResult(8).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Trasmittanza_Termica"))
        lstResult(9).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal"))
        lstResult(10).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Capacita_Termica_Specifica|External"))
        lstResult(11).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Periodic_Thermal_Transmittance|Value"))
        lstResult(12).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Periodic_Thermal_Transmittance|DecrementFactor"))
        lstResult(13).Valore = LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Periodic_Thermal_Transmittance|TimeShift"))

        '***aggiunta
        txtRsiFast.Text = CStr(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Rsi")))
        ' The fast boxes are filled from the saved Output as well, so they match the result grid.
        txtRMatFast.Text = CStr(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Resistenza_Materiali")))
        txtRseFast.Text = CStr(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Rse")))
        txtRFast.Text = CStr(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Resistenza")))
        txtTrasmFast.Text = CStr(LoadNum(XMLValueFromPath(xno, "Dati_Componente|Output|Trasmittanza_Termica")))

        ' Detailed hygrometric data is read last, after vIgroOpachi.inizializza has run above.
        If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
            vIgroOpachi.LeggiVerificaIgrometrica(XMLPointerToPath(xno, "Dati_Componente"))
        End If
        '***fine aggiunta

    End Sub


#Region "Gestione Griglia Stratigrafia e Composizione"
    ''' <summary>
    ''' Appends matTmp to the end of the list; when selIdx is a row index, that row's thickness is
    ''' then set to matTmp's.
    ''' </summary>
    Private Sub AggiungiRiga(matTmp As CMat, selIdx As Integer)
        stk.Visibility = Windows.Visibility.Hidden
        ' The picture is hidden before appending because it no longer matches the list until
        ' CreaImgRetino runs again.
        lstStrati.Add(matTmp)
        ' -1 means "append only"; btnDuplica passes the source row, whose thickness equals the
        ' copy's.
        If selIdx <> -1 Then
            lstStrati(selIdx).Spessore = matTmp.Spessore
        End If
        ' Forces the grid to repaint so the new row shows at once.
        grdStratigrafia.Invalidate()
    End Sub

#End Region

    ''' <summary>
    ''' One-time setup: fills the giacitura labels and the absorption choices, builds the result
    ''' list and resets the form.
    ''' </summary>
    Private Sub Inizializza()

        ' Array positions are the combo indexes used by cbogiacitura_SelectionChanged and
        ' CreaImgRetino, so they must stay in this order.
        garrayGiacitura(0) = "VE=Verticale esterno"
        garrayGiacitura(1) = "SE=Solaio esterno(flusso ascendente)"
        garrayGiacitura(2) = "PE=Pavimento esterno(flusso discendente)"
        garrayGiacitura(3) = "VI=Verticale interno"
        garrayGiacitura(4) = "SI=Solaio interno(flusso ascendente)"
        garrayGiacitura(5) = "PI=Pavimento interno(flusso discendente)"
        garrayGiacitura(6) = "VT=Verticale terreno"
        garrayGiacitura(7) = "PT=Pavimento terreno"

        ' Items are added on each call, so the combo holds one entry per label only if the method
        ' runs once.
        For i = 0 To 7
            cbogiacitura.Items.Add(garrayGiacitura(i))
        Next
        ' Suggested absorption factors, entered as text with a comma to match the it-IT culture;
        ' no choice is preselected.
        Me.txtFattoreAss.Items.Add("0,3")
        Me.txtFattoreAss.Items.Add("0,6")
        Me.txtFattoreAss.Items.Add("0,9")
        Me.txtFattoreAss.SelectedIndex = -1

        ' initResult must come before ResetForm, which zeroes the lstResult entries by index.
        initResult()
        ResetForm()

    End Sub

    ''' <summary>
    ''' Builds the fixed 14-row result list; the order set here is the index contract used
    ''' throughout the control.
    ''' </summary>
    Private Sub initResult()
        ' A new collection replaces any previous one, so grdResult is rebound at the end.
        lstResult = New ObservableCollection(Of RisultatoComponente)

        Dim res = New RisultatoComponente
        res.Nome = "Spessore"
        res.Descrizione = "Spessore totale"
        res.Um = "[m]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResMassaSup"
        res.Descrizione = "Massa superficiale"
        res.Um = "[kg/m²]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "txtResMassafront"
        res.Descrizione = "Massa frontale"
        res.Um = "[kg/m²]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResMassaTot"
        res.Descrizione = "Massa totale"
        res.Um = "[kg/m²]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResRsi"
        res.Descrizione = "Resistenza superficiale interna, Rsi"
        res.Um = "[m²·K/W]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResR"
        res.Descrizione = "Resistenza termica dei materiali"
        res.Um = "[m²·K/W]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResRse"
        res.Descrizione = "Resistenza superficiale esterna, Rse"
        res.Um = "[m²·K/W]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResTot"
        res.Descrizione = "Resistenza termica totale"
        res.Um = "[m²·K/W]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResTrasm"
        res.Descrizione = "Trasmittanza termica totale"
        res.Um = "[W/(m²·K)]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResCtint"
        res.Descrizione = "Capacità termica areica (lato interno)"
        res.Um = "[KJ/(m²·K)]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResCtest"
        res.Descrizione = "Capacità termica areica (lato esterno)"
        res.Um = "[KJ/(m²·K)]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResTp"
        res.Descrizione = "Trasmittanza termica periodica"
        res.Um = "[W/(m²·K)]"
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResTpatt"
        res.Descrizione = "Trasmittanza termica periodica (attenuazione)"
        res.Um = ""
        res.Valore = 0
        lstResult.Add(res)
        res = New RisultatoComponente
        res.Nome = "ResTpsfa"
        res.Descrizione = "Trasmittanza termica periodica (sfasamento)"
        res.Um = "[h]"
        res.Valore = 0
        lstResult.Add(res)

        ' Unbinding first makes the grid pick up the new collection.
        grdResult.ItemsSource = Nothing
        grdResult.ItemsSource = lstResult

    End Sub

    ''' <summary>
    ''' Returns every input to its empty state, resets the check panel and zeroes the results in
    ''' place.
    ''' </summary>
    Private Sub ResetForm()
        ' A new layer list is created and the grids are rebound to it below; the collection that
        ' was bound before is left untouched.
        lstStrati = New ObservableCollection(Of CMat)
        txtid.Text = Nothing
        txtdescr.Text = Nothing
        txtprovenienza.Text = Nothing
        ' -1 fires cbogiacitura_SelectionChanged, where no case matches, so Rsi and Rse are
        ' cleared explicitly on the next lines.
        cbogiacitura.SelectedIndex = -1
        txtRsi.Text = Nothing
        txtRse.Text = Nothing
        chkPortaOpaca.IsChecked = False
        chkCassonetto.IsChecked = False
        txtFattoreAss.Text = Nothing
        ' Selecting composition fires cboOrigineDati_SelectionChanged, which shows the layer
        ' editors and hides the picture.
        cboOrigineDati.SelectedIndex = 0

        ' The checks panel is reset and told it now handles an opaque component.
        ucVerificheOpachi.Azzeradati()

        ucVerificheOpachi.tpComponente = "Opaco"

        ' Rebinding after the list is replaced keeps both grids on the current list.
        lstStrati.Clear()
        grdStratigrafia.ItemsSource = lstStrati
        grdStratigrafia.Invalidate()
        grdLayers.ItemsSource = lstStrati
        grdLayers.Invalidate()

        ' The entries are zeroed rather than rebuilt, so grdResult keeps its binding to the same
        ' collection.
        lstResult(0).Valore = 0
        lstResult(1).Valore = 0
        lstResult(2).Valore = 0
        lstResult(3).Valore = 0
        lstResult(4).Valore = 0
        lstResult(5).Valore = 0
        lstResult(6).Valore = 0
        lstResult(7).Valore = 0
        lstResult(8).Valore = 0
        lstResult(9).Valore = 0
        lstResult(10).Valore = 0
        lstResult(11).Valore = 0
        lstResult(12).Valore = 0
        lstResult(13).Valore = 0

        ' Reloads the check-giacitura combo with the entries for "Opaco".
        mVerificaLimiti.CaricaComboGiacituraVerifiche("Opaco", ucVerificheOpachi.cboVerificaCome)
        stk.Children.Clear()

    End Sub

    Private Sub OnTextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        '******************************gestione della virgola come separatore del decimale
        If e.ToString = "." Or e.ToString = "," Then
            sender.text = Replace(e.ToString, e.ToString, common.separatoreDecimale, 1, -1, CompareMethod.Text)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the form may be calculated and saved, the opposite of the validators it
    ''' calls, which return True on error.
    ''' </summary>
    Public Function ControlloVideata() As Boolean
        'controllo dei dati in input
        If ValidateField() = True Then
            ' Field errors stop here, before the layers or the results are looked at.
            Return False

        End If

        ' Alcuni controlli legati solo al valore della risposta
        If cboOrigineDati.SelectedIndex = 0 Then 'By Composizione 

            ' In composition mode the list is compacted before the grid check, as
            ' btnCalcTrasmittanza also does.
            CompattaComposizione()
            ' Controllo griglia composizione
            If ControlloGrigliaComposizione() = True Then Return False
        Else
            '************** gestione delle risposte provenienti
            '************* da calcoli esterni
            If controllarisultati() = True Then Return False
            '*****************
        End If

        ' Reached only when none of the checks above reported an error.
        Return True

    End Function

    ''' <summary>
    ''' Checks hand-entered results; returns True when any is out of range and shows one notice per
    ''' failing value.
    ''' </summary>
    Private Function controllarisultati() As Boolean
        Dim x As Single
        Dim bErrore As Boolean
        'codice che riguarda i dati del materiale
        If cboOrigineDati.SelectedIndex = 1 Then
            ' Ranges by index: 0 thickness must be non-zero, 4 Rsi 0–1, 5 material resistance
            ' 0–999, 6 Rse 0–1, 7 total resistance 0–999, 8 transmittance above 0 up to 7.
            x = CType(lstResult.Item(0).Valore, Single)
            If x = 0 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_OBBLIGATORIO)
            End If
            x = CType(lstResult.Item(4).Valore, Single)
            If x < 0 Or x > 1 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_NON_CORRETTO)
            End If
            x = CType(lstResult.Item(5).Valore, Single)
            If x < 0 Or x > 999 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_NON_CORRETTO)
            End If
            x = CType(lstResult.Item(6).Valore, Single)
            If x < 0 Or x > 1 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_NON_CORRETTO)
            End If
            x = CType(lstResult.Item(7).Valore, Single)
            If x < 0 Or x > 999 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_NON_CORRETTO)
            End If
            ' A transmittance of 0 fails here because the lower bound is exclusive, unlike the
            ' other checks.
            x = CType(lstResult.Item(8).Valore, Single)
            If x <= 0 Or x > 7 Then
                bErrore = True
                Avviso(MSG_TXT.MSG_DATO_NON_CORRETTO)
            End If
        End If
        ' All checks run before returning, so every out-of-range value gets its own notice.
        Return bErrore
    End Function

    ''' <summary>
    ''' Posts a message for each problem row; only a zero thickness makes it return True and so stop
    ''' the calculation.
    ''' </summary>
    Private Function ControlloGrigliaComposizione() As Boolean
        Dim bRet As Boolean = False
        'controllo sulla griglia
        ucMsg.CancellaMessaggi()
        ' An empty list posts an error message; CalcoloDaComposizione then has nothing to compute.
        If lstStrati.Count = 0 Then
            'errore non ci sono strati da valutare
            ucMsg.NuovoMessaggio(0, "Inserire almeno un materiale nella stratigrafia!")

        Else

            ' Each row is checked for a code, for its presence in an archive and for a thickness,
            ' and the thickness check runs even after a code message.
            For i As Long = 0 To lstStrati.Count - 1
                If lstStrati(i).Codice = "" Then
                    'errore codice non inserito
                    ucMsg.NuovoMessaggio(0, "Inserire un codice materiale valido nella riga" & i & "!")

                Else
                    ' Controllo esistenza del materiale
                    If Left(lstStrati(i).Codice, 1) <> "#" Then
                        ' A code absent from both the base and the user archive posts a level-1
                        ' notice, and the values in the grid are used; "#" codes are never looked
                        ' up.
                        If mFunctionXml.xmlMateriali.SearchForAttribute(mFunctionXml.xmlMateriali, "Materiali", "id", UCase(lstStrati(i).Codice)) Is Nothing AndAlso mFunctionXml.xmlMaterialiUtente.SearchForAttribute(mFunctionXml.xmlMaterialiUtente, "Materiali", "id", UCase(lstStrati(i).Codice)) Is Nothing Then
                            ucMsg.NuovoMessaggio(1, "Codice: " & lstStrati(i).Codice & " non presente in archivio! " & "Verranno usati i dati presenti nella griglia!")
                        End If
                    End If
                End If
                ' Controllo se lo spessore è maggiore di zero
                If lstStrati(i).Spessore = 0 Then
                    'errore spessore ad "0"
                    ucMsg.NuovoMessaggio(0, "Lo spessore del materiale " & lstStrati(i).Codice & " deve essere maggiore di zero!")
                    ' The loop goes on after an error, so every zero-thickness layer gets its own
                    ' message.
                    bRet = True
                End If
            Next
        End If
        ' False also when the list was empty.
        Return bRet
    End Function

    ''' <summary>
    ''' Removes every row with an empty code; after each removal it starts again from the top,
    ''' because removing shifts the later rows and the For bound was computed once.
    ''' </summary>
    Private Sub CompattaComposizione()
        Dim i As Integer

        ' With codes A, "", "", B: index 1 is removed, the scan restarts and removes the new index
        ' 1, then the last pass finds none, leaving A, B; recursion depth equals the number of
        ' blank rows.
        For i = 0 To lstStrati.Count - 1
            If lstStrati.Item(i).Codice = "" Then
                lstStrati.RemoveAt(i)
                CompattaComposizione()
                Exit Sub
            End If
        Next

        ' The repaint happens once, in the call that finds no blank row.
        grdStratigrafia.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns True when the requirements table for the current procedure and year lists a
    ''' transmittance limit for this component type and giacitura.
    ''' </summary>
    Public Function VerificaCongruenzaGiacituraXlimiti(ByVal tipocomponente As String, ByVal TipoStruttura As String) As Boolean
        Dim bRet As Boolean = False
        'cerca se il tipoStruttura è presente dei limiti
        '<Trasmittanza_Termica>
        '<Componente Tipo="Comp" Giacitura="XXX">100</Componente>

        Dim xTT As Chilkat.Xml = XMLPointerToPath(mFunctionXml.xmlTabelle_DM_RequisitiMinimi, mTag.TAG_ED)
        ' The table is reached through TAG_ED, then the Fabbricato with id_proc equal to
        ' id_Procedura, then the Anno with id Id_Procedura_Trasm.
        If xTT IsNot Nothing Then
            Dim xtrasm As Chilkat.Xml = xTT.SearchForAttribute(xTT, "Fabbricato", "id_proc", CStr(id_Procedura))
            If xtrasm IsNot Nothing Then
                ' cerco l'anno
                Dim xtrasm1 As Chilkat.Xml = xtrasm.SearchForAttribute(xtrasm, "Anno", "id",
                                                                       Id_Procedura_Trasm)
                ' The Componente siblings are scanned until one has both matching attributes; the
                ' comparisons are case-insensitive.
                Dim xTerm As Chilkat.Xml = XMLPointerToPath(xtrasm1, "Trasmittanza_Termica|Componente")

                Do While xTerm IsNot Nothing
                    If xTerm.GetAttrValue("Tipo") = tipocomponente AndAlso
                        xTerm.GetAttrValue("Giacitura") = TipoStruttura Then
                        bRet = True
                        Exit Do
                    End If
                    xTerm = xTerm.NextSibling
                Loop

            End If

        End If

        ' False whenever any level of the table has no match.
        Return bRet
    End Function

    ''' <summary>
    ''' Checks that the fast Rsi and Rse boxes are between 0 and 1 inclusive; returns True on error
    ''' and marks failing boxes in salmon.
    ''' </summary>
    Public Function ValidateFieldFast() As Boolean

        ' Messages and colours are reset first, so marks from an earlier run do not remain after
        ' the values are corrected.
        ucMsg.CancellaMessaggi()

        txtRsiFast.Background = Brushes.White
        txtRseFast.Background = Brushes.White
        ' Each bound is tested separately; a value cannot fail both, so each box gets at most one
        ' message.
        If LoadNum(txtRsiFast.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            txtRsiFast.Background = Brushes.Salmon
            ValidateFieldFast = True
        End If
        If LoadNum(txtRsiFast.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            txtRsiFast.Background = Brushes.Salmon
            ValidateFieldFast = True
        End If
        If LoadNum(txtRseFast.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            txtRseFast.Background = Brushes.Salmon
            ValidateFieldFast = True
        End If
        If LoadNum(txtRseFast.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            txtRseFast.Background = Brushes.Salmon
            ValidateFieldFast = True
        End If

    End Function

    ''' <summary>
    ''' Full input check used by ControlloVideata: id, description and giacitura required, Rsi and
    ''' Rse within 0–1, absorption factor non-zero and at most 1, plus the hygrometric panel's own
    ''' check when it is on.
    ''' </summary>
    Public Function ValidateField() As Boolean


        ucMsg.CancellaMessaggi()

        ' All highlighted fields are reset before the checks, so only the current errors stay
        ' marked.
        txtid.Background = Brushes.White
        txtdescr.Background = Brushes.White
        cbogiacitura.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cbogiacitura.BorderThickness = New Thickness(1)
        txtRsi.Background = Brushes.White
        txtRse.Background = Brushes.White
        txtFattoreAss.Background = Brushes.White


        ' Every failing check sets the return value and goes on, so all errors are listed at once.
        If txtid.Text = "" Then
            ValidateField = True
            ucMsg.NuovoMessaggio(0, "Inserire un codice per il componente!")
            txtid.Background = Brushes.Salmon
        End If
        If txtdescr.Text = "" Then
            ValidateField = True
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione per il componente!")
            txtdescr.Background = Brushes.Salmon
        End If
        If Me.cbogiacitura.SelectedIndex = -1 Then
            ValidateField = True
            ucMsg.NuovoMessaggio(0, "Inserire una giacitura per il componente!")
            cbogiacitura.BorderBrush = Brushes.Salmon
            cbogiacitura.BorderThickness = New Thickness(4)
        End If
        If LoadNum(txtRsi.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            ValidateField = True
            txtRsi.Background = Brushes.Salmon
        End If
        If LoadNum(txtRsi.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            ValidateField = True
            txtRsi.Background = Brushes.Salmon
        End If
        If LoadNum(txtRse.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            ValidateField = True
            txtRse.Background = Brushes.Salmon
        End If
        If LoadNum(txtRse.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            ValidateField = True
            txtRse.Background = Brushes.Salmon
        End If
        ' 0 counts as missing and gets a "required" message; only non-zero values go on to the
        ' upper-bound test.
        If LoadNum(txtFattoreAss.Text) = 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il fattore di assorbimento solare!")
            ValidateField = True
            txtFattoreAss.Background = Brushes.Salmon
        Else
            If LoadNum(txtFattoreAss.Text) > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore di assorbimento solare!")
                ValidateField = True
                txtFattoreAss.Background = Brushes.Salmon
            End If
        End If

        ' The hygrometric panel's errors count as errors of this form.
        If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
            If vIgroOpachi.ValidateField = True Then ValidateField = True
        End If

    End Function


    ''' <summary>
    ''' Chooses a solar absorption factor from the colour stored for the last layer's archive
    ''' material: dark 0,9, medium 0,6, light 0,3, and 0 otherwise.
    ''' </summary>
    Private Function CaricaFattoreAssorbimentoSolare() As Single

        ' la funzione cerca il colore dell'ultimo materiale e pone il valore 
        'del coefficiente convettivo coerentemente

        Dim xNodo As Chilkat.Xml
        Dim Colore As String
        ' The last row of lstStrati is the layer whose colour is used.
        Dim CodMat = lstStrati(lstStrati.Count - 1).Codice

        ' User-defined "#" layers have no archive colour and return 0.
        If Left(CodMat, 1) = "#" Then
            Return 0.0!
        End If
        ' The base archive is searched first and the user archive only when the base has no such
        ' code.
        xNodo = mFunctionXml.xmlMateriali.SearchForAttribute(mFunctionXml.xmlMateriali, "Materiali", "id", CodMat)
        If xNodo IsNot Nothing Then
            Colore = XMLValueFromPath(xNodo, "Colore")
        Else
            xNodo = mFunctionXml.xmlMaterialiUtente.SearchForAttribute(mFunctionXml.xmlMaterialiUtente, "Materiali", "id", CodMat)
            If xNodo IsNot Nothing Then

                Colore = XMLValueFromPath(xNodo, "Colore")

            End If

        End If

        ' The colour codes compare case-insensitively under Option Compare Text.
        Select Case Colore
            Case "S" 'Scura
                Return 0.9!

            Case "M" 'Media
                Return 0.6!

            Case "C" 'Chiara
                Return 0.3!
            Case Else
                Return 0.0!
        End Select


    End Function

#Region "calcolo"
    ''' <summary>
    ''' Fills the calculator's input arrays from the layers, derives each layer's discretization,
    ''' runs CalcoloOpachi, and copies the results into lstResult, the fast boxes and the checks
    ''' panel.
    ''' </summary>
    Private Sub CalcoloDaComposizione()
        Dim i As Integer
        'fase 1 creare il vettore dei dati
        'per passarlo al calcolatore.
        'controllo se l'archivio dei materiali (vuoto o no)
        If lstStrati.Count = 0 Then
            'non devo fare nulla
            Exit Sub

        End If

        ' sp is the last index; VB array bounds are inclusive, so New Double(sp) {} holds exactly
        ' Count elements.
        Dim sp As Integer
        sp = lstStrati.Count - 1

        ' Arrays hold one element per layer, in grid order.
        Dim StrutturaOpaco = New mAllineamentoStrutture.StrutturaOpacoInput With {
        .spess = New Double(sp) {},
        .massa = New Single(sp) {},  'massa volumica
        .condutti = New Single(sp) {},  'conduttivita
        .condutza = New Single(sp) {},
        .capter = New Single(sp) {},
        .Categ = New String(sp) {},
        .codice = New String(sp) {},
        .Intonaco = New Boolean(sp) {},
        .resistenza = New Single(sp) {},
        .NFourier = New Double(sp) {},
        .NNodi = New Integer(sp) {},
        .Dx = New Double(sp) {},
        .CapacitaSpecifica = New Double(sp) {}
        }

        Dim r_vett As Single() = New Single(sp) {}

        Dim r_Comp = New mAllineamentoStrutture.RisultatiOpaco

        ' The Categ array is filled from the upper-cased Retino code, not from Categoria.
        For i = 0 To sp
            'flag intonaco solo per lo strato 1
            StrutturaOpaco.codice(i) = lstStrati(i).Codice
            StrutturaOpaco.Categ(i) = UCase(lstStrati(i).Retino)
            StrutturaOpaco.spess(i) = lstStrati(i).Spessore
            StrutturaOpaco.massa(i) = CType(lstStrati(i).MassaVolumica, Single)

            ' Narrowed to Single for the calculator's arrays.
            StrutturaOpaco.condutti(i) = CType(lstStrati(i).Conduttivita, Single)
            StrutturaOpaco.condutza(i) = CType(lstStrati(i).Conduttanza, Single)
            ' A layer given only by conductance gets an equivalent conductivity of conductance ×
            ' thickness, for example 5 × 0,04 = 0,2.
            If StrutturaOpaco.condutti(i) = 0 Then
                StrutturaOpaco.condutti(i) = CType(StrutturaOpaco.condutza(i) * StrutturaOpaco.spess(i), Single)
            End If
            ' Specific heat comes from CapacitaTS.
            StrutturaOpaco.capter(i) = CType(lstStrati(i).CapacitaTS, Single)
            StrutturaOpaco.Intonaco(i) = lstStrati(i).Intonaco
            ' Fourier number for a one-hour step: 3600 × conductivity / (density × heat capacity)
            ' / thickness²; with 0,5, 1000, 1000 and 0,2 m this is 3600 × 5E-7 / 0,04 = 0,045.
            StrutturaOpaco.NFourier(i) = Math.Round(3600 * (StrutturaOpaco.condutti(i) / (StrutturaOpaco.massa(i) *
                StrutturaOpaco.capter(i)) / StrutturaOpaco.spess(i) ^ 2), 10)
            ' Node count is the rounded value of sqrt(0,5 / Fo + 0,999999), at least 1; for Fo
            ' 0,045 that is sqrt(12,11) ≈ 3,48, so 3 nodes.
            StrutturaOpaco.NNodi(i) = CType(Math.Round(Math.Max(1, Math.Sqrt(0.5 / StrutturaOpaco.NFourier(i) + 0.999999))), Integer)
            ' Node spacing is thickness / nodes, 0,2 / 3 ≈ 0,0667 m in the example.
            StrutturaOpaco.Dx(i) = StrutturaOpaco.spess(i) / StrutturaOpaco.NNodi(i)
            ' Heat capacity per node is density × heat capacity × spacing, rounded to 4 decimals:
            ' about 66666,6667 in the example.
            StrutturaOpaco.CapacitaSpecifica(i) = Math.Round(StrutturaOpaco.massa(i) * StrutturaOpaco.capter(i) * StrutturaOpaco.Dx(i), 4)
            '*****************aggiorna lo stratigrafico 
            lstStrati(i).NFourier = StrutturaOpaco.NFourier(i)
            ' The derived values are written back to the layer so Salvaxml saves them and
            ' grdLayers shows them.
            lstStrati(i).NNodi = StrutturaOpaco.NNodi(i)
            lstStrati(i).Dx = StrutturaOpaco.Dx(i)
            lstStrati(i).CapacitaSpecifica = StrutturaOpaco.CapacitaSpecifica(i)

        Next
        ' Surface resistances are read from txtRsi and txtRse, not from the fast boxes.
        StrutturaOpaco.rsi = CType(LoadNum(txtRsi.Text), Single)
        StrutturaOpaco.rse = CType(LoadNum(txtRse.Text), Single)
        '*********** qui viene caltp (TrasmittanzaPeriodica)

        mAllineamentoStrutture.CalcoloOpachi(StrutturaOpaco, r_Comp)

        For i = 0 To sp
            r_vett(i) = CType(CalcoloResistenza(StrutturaOpaco.condutti(i), StrutturaOpaco.condutza(i), StrutturaOpaco.spess(i)), Single)
        Next

        ' Results are stored by the fixed index contract; entries 4 and 6 take the Rsi and Rse
        ' used as inputs.
        lstResult.Item(0).Valore = r_Comp.SpessoreTot
        lstResult.Item(1).Valore = r_Comp.MassaSup
        lstResult.Item(2).Valore = r_Comp.MassaFront
        lstResult.Item(3).Valore = r_Comp.MassaTOT
        lstResult.Item(4).Valore = CType(StrutturaOpaco.rsi, Double)
        lstResult.Item(5).Valore = r_Comp.ResistenzaMat
        lstResult.Item(6).Valore = CType(StrutturaOpaco.rse, Double)
        lstResult.Item(7).Valore = r_Comp.ResistenzaTot
        lstResult.Item(8).Valore = r_Comp.trasmittanza
        lstResult.Item(9).Valore = r_Comp.CtaINT
        lstResult.Item(10).Valore = r_Comp.CtaEst
        lstResult.Item(11).Valore = r_Comp.Y12Value
        lstResult.Item(12).Valore = r_Comp.Y12FA
        lstResult.Item(13).Valore = r_Comp.Y12TS
        ' Rebinding makes the grid show the updated values.
        grdResult.ItemsSource = Nothing
        grdResult.ItemsSource = lstResult

        '***aggiunta

        txtRsiFast.Text = Format(StrutturaOpaco.rsi, "0.000")
        ' Fast boxes show three decimals, with a comma under it-IT.
        txtRMatFast.Text = Format(r_Comp.ResistenzaMat, "0.000")
        txtRseFast.Text = Format(StrutturaOpaco.rse, "0.000")
        txtRFast.Text = Format(r_Comp.ResistenzaTot, "0.000")
        txtTrasmFast.Text = Format(r_Comp.trasmittanza, "0.000")
        ' The checks panel gets the same formatted transmittance, then mass and periodic
        ' transmittance with three decimals.
        ucVerificheOpachi.lblT.Text = txtTrasmFast.Text

        'aggiorna per il calcolo delle verifiche
        ucVerificheOpachi.lblMassa.Text = lstResult.Item(1).Valore.ToString("N03")
        ucVerificheOpachi.lblTP.Text = lstResult.Item(11).Valore.ToString("N03")
        ' The toggle handlers re-run each check against the values just set.
        ucVerificheOpachi.tglTrasmittanzaClick()
        ucVerificheOpachi.TglMassaClick()
        ucVerificheOpachi.tglTPeriodicaClick()

        '***fine aggiunta

        ucVerificheOpachi.AggiornaverificaIgrometrica()

        ' With the dynamic calculation on, grdLayers is bound to the list StratigrafiaDinamico
        ' returns instead of lstStrati until a reset or load rebinds it.
        If gCalcoloDinamico = True Then
            Dim numNodiInterni As Integer
            ' numNodiInterni is filled by StratigrafiaDinamico through its ByRef parameter.
            grdLayers.ItemsSource = StratigrafiaDinamico(lstStrati, numNodiInterni)
            grdLayers.Invalidate()
            ' The total node count adds 2 to the internal nodes, for the two surfaces.
            tboxtotnodi.Text = CStr(numNodiInterni + 2)
            tboxtotnodiint.Text = CStr(numNodiInterni)
        End If


    End Sub

    ''' <summary>
    ''' Public entry point for the host to clear the form.
    ''' </summary>
    Public Sub Azzera()
        ResetForm()
    End Sub

    ''' <summary>
    ''' Validates and, for a composition, recalculates, redraws and runs the hygrometric check;
    ''' returns True whenever validation passes, including in external-results mode, where nothing
    ''' is computed.
    ''' </summary>
    Public Function Applica() As Boolean

        'controllo dei dati in input
        If ControlloVideata() = True Then
            ' External results are used as typed, so only the picture is hidden.
            If cboOrigineDati.SelectedIndex = 0 Then

                ' The calculation runs before the picture is redrawn and before the hygrometric
                ' check, which reads lstResult(5).
                CalcoloDaComposizione()
                CreaImgRetino()

                ' The hygrometric calculation runs only when its toggle is on.
                If ucVerificheOpachi.tglVIgrometrica.IsChecked = True Then
                    Dim matRevisionata As New Collection
                    ' Layers are passed from the last row to the first, each as one
                    ' newline-separated string of code, description, thickness, vapour resistance,
                    ' conductance and conductivity.
                    If lstStrati.Count > 0 Then
                        Dim npassi As Integer = lstStrati.Count - 1
                        Dim i As Integer
                        ' Collection is the one-based VB collection, so the last layer is item 1.
                        For i = npassi To 0 Step -1
                            matRevisionata.Add(lstStrati(i).Codice & vbNewLine & lstStrati(i).Descrizione &
                                               vbNewLine & lstStrati(i).Spessore & vbNewLine & lstStrati(i).ResistenzaVapore & vbNewLine & lstStrati(i).Conduttanza & vbNewLine & lstStrati(i).Conduttivita)
                        Next
                    End If
                    ' Entry 5, the material resistance, is passed along with the layer strings.
                    vIgroOpachi.CalcolaVerificaTermoigrometrica(0, CType(lstResult(5).Valore, Single), matRevisionata)
                    '********************
                End If

            Else
                stk.Visibility = Windows.Visibility.Hidden
            End If

            ' Salva uses this value to decide whether to write the component.
            Return True
        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Public save entry point: nothing is written unless Applica validated the form and refreshed
    ''' the results, so saved outputs match the saved inputs.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            SalvaOpaco()
        End If
    End Sub

#End Region

#End Region

End Class
