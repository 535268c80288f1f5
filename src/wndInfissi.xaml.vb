' Edits the layout of a rectangular opening and computes its areas. The opening is a grid of
' ucAnta cells, arranged as columns of up to five stacked rows, with an optional strip above
' (Sopraluce) and below (Sottoluce). Each cell and each strip has four frame sides, a lock flag
' and a panel flag. On load, inizializza and leggiDati rebuild the grid from the shared
' PassaggioInfissi record, and the handlers then route edits into the cell picked by
' colCorrente/rowCorrente. calcola turns the sizes into totals, and OK writes the layout back
' through salvaDati. leggiXML and salvaXml move that same record to and from a Chilkat XML node,
' and Option Compare Text makes every string equality test here case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MaterialDesignThemes.Wpf
Imports Xceed.Wpf.Toolkit
Partial Public Class wndInfissi
    Inherits Window
#Region "Costanti"
    ''' <summary>
    ''' Prefix of groupAnta's header; selezionaAnta appends the 1-based column number of the
    ''' selected cell.
    ''' </summary>
    Const txtAnta As String = "Caratteristiche anta n°"
    Const txtDefTelaio As String = "5"
#End Region

#Region "Variabili"
    ''' <summary>
    ''' Every ucAnta cell of the main grid, tagged with idxColonna/idxRiga; cells are found by
    ''' scanning for those tags, because adding rows to an earlier column appends to the end of this
    ''' list.
    ''' </summary>
    Private ante As List(Of ucAnta)
    ''' <summary>
    ''' One nested Grid per column of cellaForo, indexed by column number; its RowDefinitions.Count
    ''' is that column's row count.
    ''' </summary>
    Private colonneForo As List(Of Grid)
    ''' <summary>
    ''' Column and row of the selected cell; recuperaIdxAnta resolves the pair to an index into
    ''' ante.
    ''' </summary>
    Private colCorrente As Integer
    Private rowCorrente As Integer
    ''' <summary>
    ''' Lock flags for the upper strip, the main grid and the lower strip; while one is set, editing
    ''' any frame side copies the value to all four. blkForo is the default for new cells and
    ''' follows the last lock toggle.
    ''' </summary>
    Private blkSopra As Boolean
    Private blkForo As Boolean
    Private blkSotto As Boolean
    ''' <summary>
    ''' Read by the caller after the dialog closes: codice and posizione round-trip through
    ''' PassaggioInfissi, and Ag, Ap, Af and Lg receive the computed totals on OK.
    ''' </summary>
    Public codice As String
    Public posizione As Integer
    Public Ag As Single
    Public Ap As Single
    Public Af As Single
    Public Lg As Single
    ''' <summary>
    ''' True only while Loaded runs inizializza, so the handlers that rebuild the grid or rewrite
    ''' text stay inactive while leggiDati sets values.
    ''' </summary>
    Private bPrimoGiro As Boolean

#End Region

#Region "Eventi Window"

    ''' <summary>
    ''' Escape closes the dialog with a False result, like btnClose.
    ''' </summary>
    Private Sub wndInfissi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            Me.DialogResult = False
        End If
    End Sub

    ''' <summary>
    ''' Both strip cells start hidden; setting chkSopraluce/chkSottoluce in leggiDati fires their
    ''' Checked handlers, which show them again when the record has those strips.
    ''' </summary>
    Private Sub wndInfissi_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        bPrimoGiro = True
        antaSopra.Visibility = Windows.Visibility.Hidden
        antaSotto.Visibility = Windows.Visibility.Hidden
        Call inizializza()
        bPrimoGiro = False
    End Sub

#End Region

#Region "Eventi Form"

    ''' <summary>
    ''' Rewrites dots in the typed text as commas, only while the upper strip is shown.
    ''' </summary>
    Private Sub boxSopraAlt_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSopraAlt.ValueChanged
        If gridSopraluce.Visibility = Windows.Visibility.Visible Then
            boxSopraAlt.Text = boxSopraAlt.Text.Replace(".", ",")
        End If
    End Sub

    ''' <summary>
    ''' Skipped during load, so the values leggiDati sets are not rewritten.
    ''' </summary>
    Private Sub boxForoLarg_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoLarg.ValueChanged
        If Not bPrimoGiro Then
            boxForoLarg.Text = boxForoLarg.Text.Replace(".", ",")
        End If
    End Sub

    Private Sub boxForoAlt_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoAlt.ValueChanged
        If Not bPrimoGiro Then
            boxForoAlt.Text = boxForoAlt.Text.Replace(".", ",")
        End If
    End Sub

    Private Sub boxSottoAlt_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSottoAlt.ValueChanged
        If gridSottoluce.Visibility = Windows.Visibility.Visible Then
            boxSottoAlt.Text = boxSottoAlt.Text.Replace(".", ",")
        End If
    End Sub


    ''' <summary>
    ''' Recomputes and shows the totals without closing; invalid data brings up calcola's message
    ''' box.
    ''' </summary>
    Private Sub btnCalcola_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalcola.Click
        Call calcola()
    End Sub

    ''' <summary>
    ''' OK proceeds only if calcola reports no error; salvaDati then stores the layout, and the four
    ''' totals are parsed back from the result boxes calcola just filled before DialogResult closes
    ''' the dialog.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        If calcola() Then
            Call salvaDati()
            Ag = LoadNum(boxVetroArea.Text)
            Af = LoadNum(boxTelaArea.Text)
            Ap = LoadNum(boxPanelArea.Text)
            Lg = LoadNum(boxVetroLung.Text)
            Me.DialogResult = True
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.DialogResult = False
    End Sub

#End Region

#Region "Eventi Checkbox"
    ''' <summary>
    ''' Checked shows the upper strip's inputs, group and preview cell; Unchecked hides them again.
    ''' </summary>
    Private Sub chkSopraluce_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSopraluce.Checked
        If chkSopraluce.IsChecked Then
            gridSopraluce.Visibility = Windows.Visibility.Visible
            groupSopraluce.Visibility = Windows.Visibility.Visible
            antaSopra.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub chkSopraluce_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSopraluce.Unchecked
        If Not chkSopraluce.IsChecked Then
            gridSopraluce.Visibility = Windows.Visibility.Hidden
            groupSopraluce.Visibility = Windows.Visibility.Hidden
            antaSopra.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the checkbox onto the preview cell only; calcola reads chkSopraPannello itself.
    ''' </summary>
    Private Sub chkSopraPannello_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSopraPannello.Checked
        antaSopra.TipoVetro = 1
    End Sub

    Private Sub chkSopraPannello_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSopraPannello.Unchecked
        antaSopra.TipoVetro = 0
    End Sub

    ''' <summary>
    ''' Flips the upper strip lock and its icon; the lock takes effect in the boxSopra* handlers.
    ''' </summary>
    Private Sub btnLockSopra_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLockSopra.Click
        If blkSopra = True Then
            blkSopra = False
        Else
            blkSopra = True
        End If
        imgLockSopra.Kind = setButtonLock(blkSopra)
    End Sub

    ''' <summary>
    ''' Lower-strip counterpart of the chkSopraluce handlers.
    ''' </summary>
    Private Sub chkSottoluce_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSottoluce.Checked
        If chkSottoluce.IsChecked Then
            gridSottoluce.Visibility = Windows.Visibility.Visible
            groupSottoluce.Visibility = Windows.Visibility.Visible
            antaSotto.Visibility = Windows.Visibility.Visible
        End If
    End Sub


    Private Sub chkSottoluce_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSottoluce.Unchecked
        If Not chkSottoluce.IsChecked Then
            gridSottoluce.Visibility = Windows.Visibility.Hidden
            groupSottoluce.Visibility = Windows.Visibility.Hidden
            antaSotto.Visibility = Windows.Visibility.Hidden
        End If
    End Sub


    Private Sub chkSottoPannello_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSottoPannello.Checked
        antaSotto.TipoVetro = 1
    End Sub

    Private Sub chkSottoPannello_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkSottoPannello.Unchecked
        antaSotto.TipoVetro = 0
    End Sub

    Private Sub btnSottoLock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSottoLock.Click
        If blkSotto = True Then
            blkSotto = False
        Else
            blkSotto = True
        End If
        imgLockSotto.Kind = setButtonLock(blkSotto)
    End Sub


#End Region

#Region "Eventi Updown"

    ''' <summary>
    ''' Grows or shrinks the column count to match the box; skipped during load, where leggiDati
    ''' builds the columns itself.
    ''' </summary>
    Private Sub boxNumAnte_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxNumAnte.ValueChanged
        Dim Chk As Integer
        Dim newAnta As ucAnta

        Chk = CInt(boxNumAnte.Value)
        If Not bPrimoGiro Then
            If cellaForo.ColumnDefinitions.Count < Chk Then

                For f = cellaForo.ColumnDefinitions.Count To Chk - 1
                    newAnta = New ucAnta
                    AddHandler newAnta.Click, AddressOf anta_cliccata
                    newAnta.Enabled = True
                    newAnta.Visibility = Windows.Visibility.Visible

                    newAnta.idxColonna = cellaForo.ColumnDefinitions.Count
                    newAnta.idxRiga = 0

                    ' New cells inherit the main-grid lock and the side values currently in the
                    ' editors.
                    newAnta.Vincola = blkForo
                    newAnta.DimensioneTelaioSx = CInt(boxForoSx.Value)
                    newAnta.DimensioneTelaioDx = CInt(boxForoDx.Value)
                    newAnta.DimensioneTelaioDw = CInt(boxForoDown.Value)
                    newAnta.DimensioneTelaioUp = CInt(boxForoUp.Value)

                    newAnta.SetValue(Grid.RowProperty, 0)

                    ' aggiungiColonna ignores the cell once ten columns exist.
                    Call aggiungiColonna(newAnta)
                Next
            Else
                ' Shrinking calls eliminaColonna once per excess column, and each call drops the
                ' last column; e.g. going from 3 to 1 runs i = 2 then 1, so two calls.
                For i = cellaForo.ColumnDefinitions.Count - 1 To Chk Step -1

                    Call eliminaColonna()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as boxNumAnte_ValueChanged, but for the rows of the selected column (colCorrente);
    ''' aggiungiSezione caps a column at five rows, and shrinking drops the bottom row on each call.
    ''' </summary>
    Private Sub boxNumSezioni_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxNumSezioni.ValueChanged
        Dim Chk As Integer
        Dim newAnta As ucAnta

        Chk = CInt(boxNumSezioni.Value)
        If Not bPrimoGiro Then

            If colonneForo(colCorrente).RowDefinitions.Count < Chk Then
                For f = colonneForo(colCorrente).RowDefinitions.Count To Chk - 1
                    newAnta = New ucAnta
                    AddHandler newAnta.Click, AddressOf anta_cliccata
                    newAnta.Enabled = True
                    newAnta.Visibility = Windows.Visibility.Visible
                    newAnta.idxColonna = colCorrente

                    newAnta.idxRiga = colonneForo(colCorrente).RowDefinitions.Count
                    newAnta.Vincola = blkForo
                    newAnta.DimensioneTelaioSx = CInt(boxForoSx.Value)
                    newAnta.DimensioneTelaioDx = CInt(boxForoDx.Value)
                    newAnta.DimensioneTelaioDw = CInt(boxForoDown.Value)
                    newAnta.DimensioneTelaioUp = CInt(boxForoUp.Value)

                    newAnta.SetValue(Grid.RowProperty, newAnta.idxRiga)

                    Call aggiungiSezione(newAnta)
                Next
            Else
                For i = colonneForo(colCorrente).RowDefinitions.Count - 1 To Chk Step -1
                    Call eliminaSezione()
                Next
            End If
        End If
    End Sub
#End Region

#Region "Eventi Updown Sopra"
    ''' <summary>
    ''' With the lock on, any side change spreads to all four sides through vincolaProporzioniSopra;
    ''' otherwise only the matching side of antaSopra changes.
    ''' </summary>
    Private Sub boxSopraSx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSopraSx.ValueChanged
        If blkSopra Then
            Call vincolaProporzioniSopra(CInt(boxSopraSx.Value))
        Else
            antaSopra.DimensioneTelaioSx = CInt(boxSopraSx.Value)
        End If
    End Sub
    Private Sub boxSopraUp_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSopraUp.ValueChanged
        If blkSopra Then
            Call vincolaProporzioniSopra(CInt(boxSopraUp.Value))
        Else
            antaSopra.DimensioneTelaioUp = CInt(boxSopraUp.Value)
        End If
    End Sub
    Private Sub boxSopraDx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSopraDx.ValueChanged
        If blkSopra Then
            vincolaProporzioniSopra(boxSopraDx.Value)
        Else
            antaSopra.DimensioneTelaioDx = boxSopraDx.Value
        End If
    End Sub
    Private Sub boxSopraDown_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSopraDown.ValueChanged
        If blkSopra Then
            Call vincolaProporzioniSopra(CInt(boxSopraDown.Value))
        Else
            antaSopra.DimensioneTelaioDw = CInt(boxSopraDown.Value)
        End If
    End Sub
#End Region

#Region "Eventi Updown Foro"
    ''' <summary>
    ''' Toggles the lock of the selected cell only, then copies it into blkForo so that cells
    ''' created afterwards inherit it.
    ''' </summary>
    Private Sub btnLockForo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLockForo.Click
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        If ante(idxAnta).Vincola Then
            ante(idxAnta).Vincola = False
        Else
            ante(idxAnta).Vincola = True
        End If
        blkForo = ante(idxAnta).Vincola
        imgLockForo.Kind = setButtonLock(blkForo)
    End Sub

    ''' <summary>
    ''' Edits one frame side of the selected cell; a locked cell gets the value on all four sides
    ''' through vincolaProporzioni.
    ''' </summary>
    Private Sub boxForoSx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoSx.ValueChanged
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        If ante(idxAnta).Vincola Then
            Call vincolaProporzioni(idxAnta, CInt(boxForoSx.Value))
        Else
            ante(idxAnta).DimensioneTelaioSx = CInt(boxForoSx.Value)
        End If
    End Sub

    Private Sub boxForoDx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoDx.ValueChanged
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        If ante(idxAnta).Vincola Then
            Call vincolaProporzioni(idxAnta, CInt(boxForoDx.Value))
        Else

            ante(idxAnta).DimensioneTelaioDx = CInt(boxForoDx.Value)
        End If
    End Sub

    Private Sub boxForoUp_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoUp.ValueChanged
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        If ante(idxAnta).Vincola Then
            Call vincolaProporzioni(idxAnta, CInt(boxForoUp.Value))
        Else

            ante(idxAnta).DimensioneTelaioUp = CInt(boxForoUp.Value)
        End If

    End Sub

    Private Sub boxForoDown_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxForoDown.ValueChanged
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        If ante(idxAnta).Vincola Then
            Call vincolaProporzioni(idxAnta, CInt(boxForoDown.Value))
        Else
            ante(idxAnta).DimensioneTelaioDw = CInt(boxForoDown.Value)
        End If
    End Sub

    ''' <summary>
    ''' TipoVetro 1 makes calcola count the selected cell's inner area as panel; 0 puts it in the
    ''' non-panel area and perimeter.
    ''' </summary>
    Private Sub chkForoPannello_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkForoPannello.Checked
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        ante(idxAnta).TipoVetro = 1
    End Sub

    Private Sub chkForoPannello_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkForoPannello.Unchecked
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        ante(idxAnta).TipoVetro = 0
    End Sub

#End Region

#Region "Eventi Updown Pannello Sotto"
    ''' <summary>
    ''' Lower-strip counterpart of the boxSopra* handlers, routed through blkSotto and
    ''' vincolaProporzioniSotto.
    ''' </summary>
    Private Sub boxSottoSx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSottoSx.ValueChanged
        If blkSotto Then
            Call vincolaProporzioniSotto(CInt(boxSottoSx.Value))
        Else
            antaSotto.DimensioneTelaioSx = CInt(boxSottoSx.Value)
        End If
    End Sub

    Private Sub boxSottoUp_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSottoUp.ValueChanged
        If blkSotto Then
            Call vincolaProporzioniSotto(CInt(boxSottoUp.Value))
        Else
            antaSotto.DimensioneTelaioUp = CInt(boxSottoUp.Value)
        End If
    End Sub

    Private Sub boxSottoDx_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSottoDx.ValueChanged
        If blkSotto Then
            Call vincolaProporzioniSotto(CInt(boxSottoDx.Value))
        Else
            antaSotto.DimensioneTelaioDx = CInt(boxSottoDx.Value)
        End If

    End Sub

    Private Sub boxSottoDown_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles boxSottoDown.ValueChanged
        If blkSotto Then
            Call vincolaProporzioniSotto(CInt(boxSottoDown.Value))
        Else
            antaSotto.DimensioneTelaioDw = CInt(boxSottoDown.Value)
        End If
    End Sub
#End Region

#Region "Metodi"

    ''' <summary>
    ''' Starts with empty lists and all three locks on; leggiDati may then replace the strip locks
    ''' from the record, while blkForo stays on, so new cells default to locked.
    ''' </summary>
    Private Sub inizializza()

        ante = New List(Of ucAnta)
        colonneForo = New List(Of Grid)

        blkSopra = True
        blkSotto = True
        blkForo = True
        Call leggiDati()

    End Sub

#Region "Aggiungi/Elimina"
    ''' <summary>
    ''' Appends one star-width column to cellaForo. The column holds a new nested Grid whose single
    ''' star row contains newAnta; both are registered, then the new cell is selected. Callers must
    ''' set idxColonna to the old column count, so the tag matches the Grid.ColumnProperty given
    ''' here.
    ''' </summary>
    Private Sub aggiungiColonna(ByVal newAnta As ucAnta)
        Dim rCol As Grid
        Dim ColonnaForo As ColumnDefinition
        Dim RigaForo As RowDefinition

        If cellaForo.ColumnDefinitions.Count < 10 Then
            rCol = New Grid
            ColonnaForo = New ColumnDefinition
            RigaForo = New RowDefinition

            ColonnaForo.Width = New GridLength(1, GridUnitType.Star)
            cellaForo.ColumnDefinitions.Add(ColonnaForo)

            RigaForo.Height = New GridLength(1, GridUnitType.Star)
            rCol.RowDefinitions.Add(RigaForo)

            ante.Add(newAnta)
            rCol.Children.Add(newAnta)
            rCol.SetValue(Grid.ColumnProperty, cellaForo.ColumnDefinitions.Count - 1)

            colonneForo.Add(rCol)
            cellaForo.Children.Add(rCol)
            colCorrente = newAnta.idxColonna
            rowCorrente = newAnta.idxRiga

            ' With more than one column the drawing area drops the wide side margins that
            ' eliminaColonna restores for a single column.
            If cellaForo.ColumnDefinitions.Count > 1 Then
                gridDisegno.Margin = New Thickness(2, 2, 2, 2)
            End If
            Call selezionaAnta()
        End If
    End Sub

    ''' <summary>
    ''' Adds a star row to the selected column and places newAnta in it. Callers must set idxColonna
    ''' to colCorrente and idxRiga to the old row count, which also serves as its Grid row. Nothing
    ''' is added once the column has five rows.
    ''' </summary>
    Private Sub aggiungiSezione(ByVal newAnta As ucAnta)

        If colonneForo(colCorrente).RowDefinitions.Count < 5 Then
            Dim RigaForo As New RowDefinition
            RigaForo.Height = New GridLength(1, GridUnitType.Star)

            colonneForo(colCorrente).RowDefinitions.Add(RigaForo)

            ante.Add(newAnta)
            colonneForo(colCorrente).Children.Add(newAnta)
            colCorrente = newAnta.idxColonna
            rowCorrente = newAnta.idxRiga

            Call selezionaAnta()
        End If

    End Sub

    ''' <summary>
    ''' Removes the last column. Its cells leave ante by descending index so the earlier indices
    ''' stay valid; then its nested Grid and one column definition go, the remaining columns return
    ''' to equal widths, and the first column's top cell is selected.
    ''' </summary>
    Private Sub eliminaColonna()
        Dim idxCol As Integer
        Dim nAnte As Integer
        Dim listaOrd As List(Of Integer)

        idxCol = cellaForo.ColumnDefinitions.Count - 1
        listaOrd = New List(Of Integer)
        For k = 0 To ante.Count - 1
            If ante(k).idxColonna = idxCol Then

                listaOrd.Add(k)
            End If
        Next

        listaOrd.Sort()
        listaOrd.Reverse()

        For i = 0 To listaOrd.Count - 1
            ante.RemoveAt(listaOrd(i))
        Next

        cellaForo.Children.Remove(colonneForo(idxCol))
        colonneForo.RemoveAt(idxCol)
        nAnte = CInt(boxNumAnte.Value)
        ' Removes the definition at index boxNumAnte.Value, the target count; when shrinking by
        ' several, each call removes the one now at that index, so the count falls by one per
        ' call.
        cellaForo.ColumnDefinitions.RemoveRange(nAnte, 1)

        For i = 0 To cellaForo.ColumnDefinitions.Count - 1
            cellaForo.ColumnDefinitions(i).Width = New GridLength(1, GridUnitType.Star)
        Next

        colCorrente = 0
        rowCorrente = 0
        If cellaForo.ColumnDefinitions.Count < 2 Then
            gridDisegno.Margin = New Thickness(80, 2, 80, 2)
        End If
        Call selezionaAnta()

    End Sub

    ''' <summary>
    ''' Removes the bottom row of the selected column. Matching cells leave the nested Grid and
    ''' ante, the row definition goes, the remaining rows become equal stars, and the selection
    ''' moves to row 0 of that column.
    ''' </summary>
    Private Sub eliminaSezione()

        Dim idxRig As Integer

        Dim listaOrd As List(Of Integer)

        idxRig = colonneForo(colCorrente).RowDefinitions.Count - 1
        listaOrd = New List(Of Integer)
        For k = 0 To ante.Count - 1
            If ante(k).idxColonna = colCorrente AndAlso ante(k).idxRiga = idxRig Then
                listaOrd.Add(k)
            End If

        Next

        listaOrd.Sort()
        listaOrd.Reverse()

        For i = listaOrd.Count - 1 To 0 Step -1
            colonneForo(colCorrente).Children.Remove(ante(listaOrd(i)))
            ante.RemoveAt(listaOrd(i))
        Next
        colonneForo(colCorrente).RowDefinitions.RemoveAt(idxRig)
        For i = 0 To colonneForo(colCorrente).RowDefinitions.Count - 1
            colonneForo(colCorrente).RowDefinitions(i).Height = New GridLength(1, GridUnitType.Star)
        Next
        rowCorrente = 0
        Call selezionaAnta()
    End Sub

#End Region

    ''' <summary>
    ''' Highlights the cell at colCorrente/rowCorrente and loads its values into the main-grid
    ''' editors and the lock icon.
    ''' </summary>
    Private Sub selezionaAnta()
        Dim idxAnta As Integer
        idxAnta = recuperaIdxAnta()
        For i = 0 To ante.Count - 1
            If i = idxAnta Then
                ante(i).ColoreSelezione = 1
            Else
                ante(i).ColoreSelezione = 0
            End If
        Next

        groupAnta.Header = txtAnta & (ante(idxAnta).idxColonna + 1).ToString

        ' Writing the column's current row count leaves boxNumSezioni_ValueChanged nothing to add,
        ' and its removal loop runs zero times.
        boxNumSezioni.Value = colonneForo(ante(idxAnta).idxColonna).RowDefinitions.Count
        ' When the cell is locked, each of these writes passes through its ValueChanged handler
        ' and vincolaProporzioni.
        boxForoSx.Value = ante(idxAnta).DimensioneTelaioSx
        boxForoDx.Value = ante(idxAnta).DimensioneTelaioDx
        boxForoDown.Value = ante(idxAnta).DimensioneTelaioDw
        boxForoUp.Value = ante(idxAnta).DimensioneTelaioUp

        imgLockForo.Kind = setButtonLock(ante(idxAnta).Vincola)
        chkForoPannello.IsChecked = ante(idxAnta).TipoVetro <> 0


    End Sub

    ''' <summary>
    ''' Linear scan for the ante entry tagged with the selected column and row; returns the last
    ''' match, or -1 when none matches.
    ''' </summary>
    Private Function recuperaIdxAnta() As Integer
        Dim idx As Integer
        idx = -1
        For i = 0 To ante.Count - 1
            If ante(i).idxColonna = colCorrente AndAlso ante(i).idxRiga = rowCorrente Then
                idx = i
            End If
        Next
        Return idx
    End Function

    ''' <summary>
    ''' Handler for each cell's Click, which passes the cell's column and row; the selection moves
    ''' there and selezionaAnta refreshes the highlight and the editors.
    ''' </summary>
    Private Sub anta_cliccata(idxCol As Integer, idxRow As Integer)
        colCorrente = idxCol
        rowCorrente = idxRow
        Call recuperaIdxAnta()
        Call selezionaAnta()
    End Sub

    ''' <summary>
    ''' Splits the opening into the strips and an even grid. It totals the non-panel inner area
    ''' (boxVetroArea), its perimeter (boxVetroLung), the frame area (boxTelaArea) and the panel
    ''' area (boxPanelArea). Frame side values are divided by 100 before being taken off widths and
    ''' heights. Any negative height, area or total zeroes all four totals and shows a message, and
    ''' the function returns True only when there is no error.
    ''' </summary>
    Private Function calcola() As Boolean
        Dim hForo As Single
        Dim lForo As Single
        Dim aForo As Single
        Dim totAnte As Integer
        Dim lAnte As Single
        Dim lAnta As Single
        Dim hAnta As Single
        Dim aPrec As Single
        Dim hA As Single
        Dim lA As Single
        Dim arTelaio As Single
        Dim aV As Single
        Dim arRetinata As Single
        Dim lgRetinata As Single
        Dim lT As Single
        Dim nSezioni As Integer
        Dim arPannelli As Single
        Dim arPan As Single
        Dim hLuce As Single
        Dim arRetLuce As Single
        Dim arTelLuce As Single
        Dim aLuce As Single
        Dim lSx As Single
        Dim lDw As Single
        Dim lDx As Single
        Dim lUp As Single
        Dim lgRetLuce As Single
        Dim Errore As Boolean

        arTelaio = 0
        aV = 0
        lgRetinata = 0
        arPannelli = 0
        hForo = LoadNum(CStr(boxForoAlt.Value))
        lForo = LoadNum(CStr(boxForoLarg.Value))
        totAnte = CInt(LoadNum(CStr(boxNumAnte.Value)))

        ' With zero columns it returns False without touching any output box.
        If totAnte = 0 Then
            calcola = False
            Exit Function
        End If

        ' Gross opening area, shown before the strips are subtracted.
        aForo = hForo * lForo
        boxForoArea.Text = aForo.ToString("N02")
        ' The upper strip takes its height off the main grid and its area off aForo. Its inner
        ' area is width less left and right frames times height less top and bottom frames.
        ' Example: width 1.2, height 0.4, all sides 5 (0.05 each) give inner 1.1 × 0.3 = 0.33,
        ' strip 0.48, frame 0.15 and perimeter (1.1 + 0.3) × 2 = 2.8.
        If chkSopraluce.IsChecked Then
            hLuce = CSng(boxSopraAlt.Value)
            lSx = CSng(boxSopraSx.Value / 100)
            lDw = CSng(boxSopraDown.Value / 100)
            lDx = CSng(boxSopraDx.Value / 100)
            lUp = CSng(boxSopraUp.Value / 100)
            hForo -= hLuce
            If hForo < 0 Then
                Errore = True
            End If

            aLuce = hLuce * lForo
            aForo -= aLuce
            If aForo < 0 Then
                Errore = True
            End If
            If chkSopraPannello.IsChecked Then
                arPan = (lForo - (lSx + lDx)) * (hLuce - (lUp + lDw))
                arTelLuce = aLuce - arPan
            Else
                arRetLuce = (lForo - (lSx + lDx)) * (hLuce - (lUp + lDw))
                lgRetLuce = ((lForo - (lSx + lDx)) + (hLuce - (lUp + lDw))) * 2
                arTelLuce = aLuce - arRetLuce
            End If
        End If

        ' Same steps for the lower strip, but its height comes from the box text and its figures
        ' are added (+=) to the upper strip's.
        If chkSottoluce.IsChecked Then
            hLuce = LoadNum(boxSottoAlt.Text)
            lSx = CSng(boxSottoSx.Value / 100)
            lDw = CSng(boxSottoDown.Value / 100)
            lDx = CSng(boxSottoDx.Value / 100)
            lUp = CSng(boxSottoUp.Value / 100)
            hForo -= hLuce

            If hForo < 0 Then
                Errore = True
            End If

            aLuce = hLuce * lForo
            aForo -= aLuce
            If aForo < 0 Then
                Errore = True
            End If
            If chkSottoPannello.IsChecked Then
                arPan += (lForo - (lSx + lDx)) * (hLuce - (lUp + lDw))
            Else
                arRetLuce += (lForo - (lSx + lDx)) * (hLuce - (lUp + lDw))
                lgRetLuce += ((lForo - (lSx + lDx)) + (hLuce - (lUp + lDw))) * 2
            End If

            ' The lower strip's frame part is added whether or not the strip is a panel.
            arTelLuce += aLuce - (lForo - (lSx + lDx)) * (hLuce - (lUp + lDw))

        End If

        ' Strip panels seed the panel total; arPan is then reused per column.
        arPannelli = arPan
        If Not Errore Then
            ' Every column gets an equal width lForo / totAnte, and aForo becomes one column's
            ' gross area; each row of a column gets the height hForo / nSezioni.
            lAnte = lForo / totAnte
            aForo = hForo * lAnte

            For i = 0 To cellaForo.ColumnDefinitions.Count - 1
                lA = 0
                hA = 0
                aV = 0
                arPan = 0

                nSezioni = colonneForo(i).RowDefinitions.Count
                lAnta = lAnte - ((ante(i).DimensioneTelaioSx / 100) + (ante(i).DimensioneTelaioDx / 100))
                hAnta = (hForo / nSezioni) - ((ante(i).DimensioneTelaioUp / 100) + (ante(i).DimensioneTelaioDw / 100))

                ' Only cells tagged with column i count, and each uses its own frame sides.
                ' Example: remaining hole 1.5 × 1.2, two single-row columns, all sides 5: lAnte
                ' 0.6, aForo 0.9, inner 0.5 × 1.4 = 0.7, perimeter 3.8, frame 0.2. The two columns
                ' together give 1.4, 7.6 and 0.4.
                For k = 0 To ante.Count - 1

                    If ante(k).idxColonna = i Then

                        hAnta = (hForo / nSezioni) - ((ante(k).DimensioneTelaioUp / 100) + (ante(k).DimensioneTelaioDw / 100))
                        lAnta = lAnte - ((ante(k).DimensioneTelaioSx / 100) + (ante(k).DimensioneTelaioDx / 100))

                        If ante(k).TipoVetro = 1 Then
                            arPan += lAnta * hAnta
                        Else
                            aV += lAnta * hAnta
                            hA += hAnta
                            lA += lAnta
                        End If

                    End If
                Next
                ' (hA + lA) × 2 equals the sum of the perimeters of the column's non-panel cells;
                ' whatever part of the column area is neither inner area nor panel counts as
                ' frame.
                lT = (hA + lA) * 2
                aPrec = aForo - aV - arPan
                arTelaio += aPrec
                lgRetinata += lT
                arPannelli += arPan
                arRetinata += aV
            Next
            ' Strip area, perimeter and frame join the grid totals only when no earlier step
            ' failed.
            arRetinata += arRetLuce
            arTelaio += arTelLuce
            lgRetinata += lgRetLuce
        End If
        ' These checks also run when the grid step was skipped, so a strip error still reaches the
        ' message below.
        If arRetinata < 0 Then
            Errore = True
        End If

        If arTelaio < 0 Then
            Errore = True
        End If

        If lgRetinata < 0 Then
            Errore = True
        End If

        If arPannelli < 0 Then
            Errore = True
        End If

        If Errore Then
            arRetinata = 0
            arTelaio = 0
            lgRetinata = 0
            arPannelli = 0
            MsgBox("I dati inseriti non sono corretti!")
        End If
        ' After the error check the boxes are written with two decimals ("N02"), and btnOk parses
        ' them back.
        boxVetroArea.Text = arRetinata.ToString("N02")
        boxTelaArea.Text = arTelaio.ToString("N02")
        boxVetroLung.Text = lgRetinata.ToString("N02")
        boxPanelArea.Text = arPannelli.ToString("N02")
        calcola = Not Errore
    End Function

    ''' <summary>
    ''' Maps a lock flag to the icon shown on the three lock buttons.
    ''' </summary>
    Private Function setButtonLock(locked As Boolean) As PackIconKind
        If locked Then
            Return PackIconKind.Lock
        Else
            Return PackIconKind.LockOpen
        End If
    End Function

    ''' <summary>
    ''' Sets all four main-grid side boxes, and the cell's sides, to num. Each box write re-enters
    ''' its ValueChanged handler, which calls back here with the same num. The chain ends once every
    ''' box already holds num, since an unchanged value raises no change.
    ''' </summary>
    Private Sub vincolaProporzioni(idxAnta As Integer, num As Integer)

        boxForoSx.Value = num
        boxForoDx.Value = num
        boxForoUp.Value = num
        boxForoDown.Value = num
        ante(idxAnta).DimensioneTelaioSx = CInt(boxForoSx.Value)
        ante(idxAnta).DimensioneTelaioDx = CInt(boxForoDx.Value)
        ante(idxAnta).DimensioneTelaioUp = CInt(boxForoUp.Value)
        ante(idxAnta).DimensioneTelaioDw = CInt(boxForoDown.Value)

    End Sub
    ''' <summary>
    ''' Same as vincolaProporzioni, for the upper strip's boxes and antaSopra.
    ''' </summary>
    Private Sub vincolaProporzioniSopra(num As Integer)
        boxSopraSx.Value = num
        boxSopraDx.Value = num
        boxSopraUp.Value = num
        boxSopraDown.Value = num
        antaSopra.DimensioneTelaioSx = CInt(boxSopraSx.Value)
        antaSopra.DimensioneTelaioDx = CInt(boxSopraDx.Value)
        antaSopra.DimensioneTelaioUp = CInt(boxSopraUp.Value)
        antaSopra.DimensioneTelaioDw = CInt(boxSopraDown.Value)
    End Sub

    ''' <summary>
    ''' Same as vincolaProporzioni, for the lower strip's boxes and antaSotto.
    ''' </summary>
    Private Sub vincolaProporzioniSotto(num As Integer)
        boxSottoSx.Value = num
        boxSottoDx.Value = num
        boxSottoUp.Value = num
        boxSottoDown.Value = num
        antaSotto.DimensioneTelaioSx = CInt(boxSottoSx.Value)
        antaSotto.DimensioneTelaioDx = CInt(boxSottoDx.Value)
        antaSotto.DimensioneTelaioUp = CInt(boxSottoUp.Value)
        antaSotto.DimensioneTelaioDw = CInt(boxSottoDown.Value)
    End Sub

    ''' <summary>
    ''' Rebuilds the dialog from PassaggioInfissi. Frame sides are stored as "Sx-Up-Dx-Dw". sTelaio,
    ''' pannello and vincolaProporzioni hold one ';'-separated entry per cell in column-major order,
    ''' and numeroSezioni holds one row count per column, which is what salvaDati writes.
    ''' </summary>
    Private Sub leggiDati()
        Dim splitTlS() As String
        Dim splitVtS() As String
        Dim splitV() As String
        Dim splitP() As String
        Dim newAnta As ucAnta
        Dim splitT() As String

        With PassaggioInfissi
            codice = .mKey
            posizione = .posizione

            chkSopraluce.IsChecked = .sopraluce

            If chkSopraluce.IsChecked Then
                blkSopra = .telaioBloccatoSopra
                imgLockSopra.Kind = setButtonLock(blkSopra)
                splitTlS = Split(.telaioSopraluce, "-")
                ' A value without '-' sets all four sides, so "5" gives 5-5-5-5, while "5-6-5-6"
                ' is read in Sx, Up, Dx, Dw order.
                If UBound(splitTlS) > 0 Then
                    boxSopraSx.Value = CInt(splitTlS(0))
                    boxSopraUp.Value = CInt(splitTlS(1))
                    boxSopraDx.Value = CInt(splitTlS(2))
                    boxSopraDown.Value = CInt(splitTlS(3))
                Else
                    boxSopraSx.Value = CInt(splitTlS(0))
                    boxSopraUp.Value = boxSopraSx.Value
                    boxSopraDx.Value = boxSopraSx.Value
                    boxSopraDown.Value = boxSopraSx.Value
                End If

                antaSopra.DimensioneTelaioSx = CInt(boxSopraSx.Value)
                antaSopra.DimensioneTelaioDx = CInt(boxSopraDx.Value)
                antaSopra.DimensioneTelaioUp = CInt(boxSopraUp.Value)
                antaSopra.DimensioneTelaioDw = CInt(boxSopraDown.Value)

                boxSopraAlt.Value = .hSopraluce
                chkSopraPannello.IsChecked = .pannelloSopra
            End If

            chkSottoluce.IsChecked = .sottoluce
            ' The lower height is loaded even when that strip is off, unlike the upper one.
            boxSottoAlt.Value = .hSottoluce


            If chkSottoluce.IsChecked Then
                splitTlS = Split(.telaioSottoluce, "-")
                blkSotto = .telaioBloccatoSotto
                imgLockSotto.Kind = setButtonLock(blkSotto)
                If UBound(splitTlS) > 0 Then
                    boxSottoSx.Value = CInt(splitTlS(0))
                    boxSottoUp.Value = CInt(splitTlS(1))
                    boxSottoDx.Value = CInt(splitTlS(2))
                    boxSottoDown.Value = CInt(splitTlS(3))
                Else
                    boxSottoSx.Value = CInt(splitTlS(0))
                    boxSottoUp.Value = boxSottoSx.Value
                    boxSottoDx.Value = boxSottoSx.Value
                    boxSottoDown.Value = boxSottoSx.Value
                End If
                antaSotto.DimensioneTelaioSx = CInt(boxSottoSx.Value)
                antaSotto.DimensioneTelaioDx = CInt(boxSottoDx.Value)
                antaSotto.DimensioneTelaioUp = CInt(boxSottoUp.Value)
                antaSotto.DimensioneTelaioDw = CInt(boxSottoDown.Value)

                chkSottoPannello.IsChecked = .pannelloSotto
            End If

            ' Missing counts and lists default to one column with one row, no panel and no lock;
            ' an empty frame list becomes a single "5-5-5-5" entry.
            If .numeroAnte = 0 Then .numeroAnte = 1
            If .numeroSezioni = "" Then .numeroSezioni = "1"

            splitT = Split(.numeroSezioni, ";")
            If .sTelaio = "" Then
                ReDim splitTlS(0)
                splitTlS(0) = "5-5-5-5"
            Else
                splitTlS = Split(.sTelaio, ";")
            End If

            If .pannello = "" Then .pannello = "0"
            splitVtS = Split(.pannello, ";")

            If .vincolaProporzioni = "" Then .vincolaProporzioni = "0"
            splitP = Split(.vincolaProporzioni, ";")

            ' bPrimoGiro is still True, so this write does not run boxNumAnte_ValueChanged. Each
            ' column is built here, followed by its extra rows, so ante ends up column-major; e.g.
            ' numeroSezioni "2;1" gives ante order (0,0), (0,1), (1,0).
            boxNumAnte.Value = .numeroAnte
            For i = 0 To CInt(boxNumAnte.Value) - 1
                newAnta = New ucAnta
                AddHandler newAnta.Click, AddressOf anta_cliccata
                newAnta.Enabled = True
                newAnta.Visibility = Windows.Visibility.Visible
                newAnta.idxColonna = cellaForo.ColumnDefinitions.Count
                newAnta.idxRiga = 0


                newAnta.SetValue(Grid.RowProperty, 0)

                aggiungiColonna(newAnta)

                ' k starts at 1 because aggiungiColonna already placed row 0; aggiungiSezione acts
                ' on colCorrente, which aggiungiColonna has just set to this column.
                For k = 1 To LoadNum(splitT(i)) - 1
                    newAnta = New ucAnta
                    AddHandler newAnta.Click, AddressOf anta_cliccata
                    newAnta.Enabled = True
                    newAnta.Visibility = Windows.Visibility.Visible
                    newAnta.idxColonna = colCorrente
                    newAnta.idxRiga = colonneForo(colCorrente).RowDefinitions.Count
                    newAnta.SetValue(Grid.RowProperty, newAnta.idxRiga)
                    aggiungiSezione(newAnta)
                Next
            Next

            ' Entry i of each list goes to ante(i), which relies on the column-major order built
            ' above.
            For i = 0 To ante.Count - 1

                splitV = Split(splitTlS(i), "-")
                ante(i).DimensioneTelaioSx = LoadNum(splitV(0))
                ante(i).DimensioneTelaioUp = LoadNum(splitV(1))
                ante(i).DimensioneTelaioDx = LoadNum(splitV(2))
                ante(i).DimensioneTelaioDw = LoadNum(splitV(3))
                ante(i).Vincola = LoadNum(splitP(i)) <> 0
                ante(i).TipoVetro = LoadNum(splitVtS(i))

            Next

            boxForoAlt.Value = .hForo
            boxForoLarg.Value = .lForo

            ' The stored area is shown as it is; calcola recomputes it.
            boxForoArea.Text = .areaForo

            ' The selection starts at the first column's top cell, and selezionaAnta fills the
            ' editors from it.
            colCorrente = 0
            rowCorrente = 0

            Call selezionaAnta()
        End With
    End Sub

    ''' <summary>
    ''' Serialises the dialog into PassaggioInfissi in the formats leggiDati reads. Cells are
    ''' written column by column, and within a column in ante order, which is row order because rows
    ''' are only appended or removed at the bottom.
    ''' </summary>
    Private Sub salvaDati()
        Dim listaVetro As String
        Dim listaTelai As String
        Dim listaPan As String
        Dim listaSez As String
        Dim i As Integer
        Dim j As Integer

        listaVetro = ""
        listaPan = ""
        listaTelai = ""
        listaSez = ""

        For i = 0 To cellaForo.ColumnDefinitions.Count - 1
            For j = 0 To ante.Count - 1
                If ante(j).idxColonna = i Then
                    ' A separator goes before every entry after the first; each entry is
                    ' non-empty, so listaVetro's length shows whether one was already written.
                    If listaVetro.Length > 0 Then
                        listaVetro &= ";"
                        listaPan &= ";"
                        listaTelai &= ";"
                    End If
                    listaVetro &= ante(j).TipoVetro.ToString
                    ' Lock flag stored as 1 for True and 0 for False.
                    listaPan &= Convert.ToInt16(ante(j).Vincola).ToString
                    listaTelai &= CStr(ante(j).DimensioneTelaioSx) & "-" & CStr(ante(j).DimensioneTelaioUp) & "-" & CStr(ante(j).DimensioneTelaioDx) & "-" & CStr(ante(j).DimensioneTelaioDw)


                End If
            Next

        Next

        ' One row count per column, in column order.
        For i = 0 To colonneForo.Count - 1
            If i > 0 Then
                listaSez &= ";"
            End If
            listaSez &= colonneForo(i).RowDefinitions.Count

        Next

        With PassaggioInfissi
            .mKey = codice
            .posizione = posizione

            .sopraluce = chkSopraluce.IsChecked
            .hSopraluce = boxSopraAlt.Value
            .telaioBloccatoSopra = blkSopra
            .telaioSopraluce = CStr(boxSopraSx.Value) & "-" & CStr(boxSopraUp.Value) & "-" & CStr(boxSopraDx.Value) & "-" & CStr(boxSopraDown.Value)
            .pannelloSopra = chkSopraPannello.IsChecked
            .numeroAnte = CInt(boxNumAnte.Value)
            .numeroSezioni = listaSez
            .sTelaio = listaTelai
            .vincolaProporzioni = listaPan
            .pannello = listaVetro
            .sottoluce = chkSottoluce.IsChecked
            .hSottoluce = boxSottoAlt.Value
            .telaioBloccatoSotto = blkSotto
            .telaioSottoluce = CStr(boxSottoSx.Value) & "-" & CStr(boxSottoUp.Value) & "-" & CStr(boxSottoDx.Value) & "-" & CStr(boxSottoDown.Value)
            .pannelloSotto = chkSottoPannello.IsChecked
            .hForo = LoadNum(boxForoAlt.Value)
            .lForo = LoadNum(boxForoLarg.Value)
            .areaForo = LoadNum(boxForoArea.Text)


        End With


    End Sub

    ''' <summary>
    ''' Fills PassaggioInfissi from the AutoComposizione|Dimensione_Foro element, with '|'-separated
    ''' child paths. The presence and panel flags are True only when the text equals "True",
    ''' compared case-insensitively under Option Compare Text. Both lock flags are True for any text
    ''' other than "False".
    ''' </summary>
    Public Sub leggiXML(ByVal xn2 As Chilkat.Xml)
        Dim xNode As Chilkat.Xml

        With PassaggioInfissi
            xNode = XMLPointerToPath(xn2, "AutoComposizione|Dimensione_Foro")
            .lForo = LoadNum(XMLValueFromPath(xNode, "Larghezza"))
            .hForo = LoadNum(XMLValueFromPath(xNode, "Altezza"))
            .areaForo = LoadNum(XMLValueFromPath(xNode, "Area"))
            .numeroAnte = LoadNum(XMLValueFromPath(xNode, "Numero_Ante"))
            .numeroSezioni = XMLValueFromPath(xNode, "Numero_Sezioni")
            .sTelaio = XMLValueFromPath(xNode, "Telaio")
            .vincolaProporzioni = XMLValueFromPath(xNode, "Vincola_Proporzioni")
            .pannello = XMLValueFromPath(xNode, "Pannelli")
            .sopraluce = CBool(IIf(XMLValueFromPath(xNode, "Sopraluce|Sopraluce_Presente") = "True", "True", "False"))
            .hSopraluce = LoadNum(XMLValueFromPath(xNode, "Sopraluce|Altezza"))
            .telaioBloccatoSopra = CBool(IIf(XMLValueFromPath(xNode, "Sopraluce|Vincola_Proporzioni") = "False", False, True))
            .telaioSopraluce = XMLValueFromPath(xNode, "Sopraluce|Telaio")
            .pannelloSopra = CBool(IIf(XMLValueFromPath(xNode, "Sopraluce|Pannello") = "True", "True", "False"))
            .sottoluce = CBool(IIf(XMLValueFromPath(xNode, "Sottoluce|Sottoluce_Presente") = "True", "True", "False"))
            .hSottoluce = LoadNum(XMLValueFromPath(xNode, "Sottoluce|Altezza"))
            .telaioSottoluce = XMLValueFromPath(xNode, "Sottoluce|Telaio")
            .telaioBloccatoSotto = CBool(IIf(XMLValueFromPath(xNode, "Sottoluce|Vincola_Proporzioni") = "False", False, True))
            .pannelloSotto = CBool(IIf(XMLValueFromPath(xNode, "Sottoluce|Pannello") = "True", "True", "False"))
        End With

    End Sub

    ''' <summary>
    ''' Writes PassaggioInfissi as the tree leggiXML reads: a new AutoComposizione child holding
    ''' Dimensione_Foro, then the numeric fields (each passed through ReplaceComma), the ';'-lists
    ''' as stored, and Sopraluce/Sottoluce subelements with "True"/"False" flags.
    ''' </summary>
    Public Sub salvaXml(ByVal xn2 As Chilkat.Xml)
        Dim xNode As Chilkat.Xml
        Dim xNode1 As Chilkat.Xml

        With PassaggioInfissi

            xNode = xn2.NewChild("AutoComposizione", "")
            xNode = xNode.NewChild("Dimensione_Foro", "")
            xNode.NewChild("Larghezza", ReplaceComma(CStr(.lForo)))
            xNode.NewChild("Altezza", ReplaceComma(CStr(.hForo)))
            xNode.NewChild("Area", ReplaceComma(CStr(.areaForo)))
            xNode.NewChild("Numero_Ante", ReplaceComma(CStr(.numeroAnte)))
            xNode.NewChild("Numero_Sezioni", .numeroSezioni)
            xNode.NewChild("Pannelli", .pannello)
            xNode.NewChild("Telaio", .sTelaio)
            xNode.NewChild("Vincola_Proporzioni", .vincolaProporzioni)
            xNode1 = xNode.NewChild("Sopraluce", "")
            xNode1.NewChild("Sopraluce_Presente", CStr(IIf(.sopraluce, "True", "False")))
            xNode1.NewChild("Altezza", ReplaceComma(CStr(.hSopraluce)))
            xNode1.NewChild("Telaio", .telaioSopraluce)
            xNode1.NewChild("Vincola_Proporzioni", CStr(IIf(.telaioBloccatoSopra, "True", "False")))
            xNode1.NewChild("Pannello", CStr(IIf(.pannelloSopra, "True", "False")))
            xNode1 = xNode.NewChild("Sottoluce", "")
            xNode1.NewChild("Sottoluce_Presente", CStr(IIf(.sottoluce, "True", "False")))
            xNode1.NewChild("Altezza", ReplaceComma(CStr(.hSottoluce)))
            xNode1.NewChild("Telaio", .telaioSottoluce)
            xNode1.NewChild("Vincola_Proporzioni", CStr(IIf(.telaioBloccatoSotto, "True", "False")))
            xNode1.NewChild("Pannello", CStr(IIf(.pannelloSotto, "True", "False")))
        End With

    End Sub


#End Region
End Class
