' Event handlers for a WPF control that edits distribution subsystems, kept in two places at once:
' `Sottosistema` nodes in a Chilkat Xml tree under the `Distribuzione` child of xmlElemento (type
' code 1 for air, 2 for water) and the in-memory lists listDistrAria and listDistrAcqua shown by
' lstAria and lstAcqua. Add, delete and clear handlers change both stores together, then reset
' selectedGuid, clear the detail fields through resettaDati, hide or show tabDati and refresh the
' Duplicate/Delete buttons. Lookup buttons open frmProspettoNew on a named table and copy its
' ValoreP result into a field. The five channel panels work out the external diameter and call
' CalcoloTrasmittanzaEstivo, but only while bCarica is False, so values being loaded into the
' controls are not recalculated. With Option Compare Text, string comparisons in this file ignore
' case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports Chilkat
Imports System.Windows.Threading

Partial Public Class ucRaffDistribuzione
    Inherits UserControl

    ''' <summary>
    ''' Deletes the selected water element after confirmation. The position of the selected item in
    ''' lstAcqua is used as an index into listDistrAcqua, so the list box items must stay in the
    ''' same order as that list.
    ''' </summary>
    Private Sub btnEliminaAcqua_Click(sender As Object, e As RoutedEventArgs) Handles btnEliminaAcqua.Click

        If lstAcqua.SelectedIndex <> -1 Then

            Dim index As Integer = lstAcqua.Items.IndexOf(lstAcqua.SelectedItem)
            ' The description is read for the prompt before anything is removed, while index still
            ' points at the chosen element.
            If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & listDistrAcqua(index).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = Windows.MessageBoxResult.Yes Then

                'Trovo l'elemento xml da rimuovere
                Dim xmlTmp As Xml = getElementoSelezionato(listDistrAcqua(index).Guid)
                'li rimuovo dagli elenchi
                listDistrAcqua.RemoveAt(index)
                ' The XML node was looked up by Guid before RemoveAt, because the index no longer
                ' matches once the list entry is gone. If getElementoSelezionato finds no node,
                ' only the list entry is removed and the tree is left as it was.
                If xmlTmp IsNot Nothing Then
                    xmlTmp.RemoveFromTree()
                    xmlTmp = Nothing
                End If


                ' Refresh makes the list box re-read the list after the removal. Setting
                ' SelectedIndex to -1 clears the selection, so pulsantiAcqua below disables
                ' Duplicate and Delete.
                lstAcqua.Items.Refresh()
                lstAcqua.SelectedIndex = -1


                ' An empty selectedGuid marks that no element is being edited. resettaDati then
                ' clears the detail fields, and the tab is hidden until another element is picked.
                selectedGuid = ""

                resettaDati()

                tabDati.Visibility = Windows.Visibility.Hidden

                pulsantiAcqua()

                xmlTmp = Nothing

            End If

        End If

    End Sub

    ''' <summary>
    ''' Removes every air subsystem (`Tipo_Distribuzione|Codice` equal to 1) from the XML and
    ''' empties the air list. Water subsystems and any other codes stay in the tree.
    ''' </summary>
    Private Sub btnAzzeraAria_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraAria.Click

        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi di Aria trattata?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = Windows.MessageBoxResult.Yes Then

            Dim xDistrA As Xml = xmlElemento.GetChildWithTag("Distribuzione")

            If xDistrA IsNot Nothing Then
                ' Walks the direct `Sottosistema` children one by one, in document order.
                Dim xSotto As Xml = xDistrA.FindChild("Sottosistema")
                Do Until xSotto Is Nothing
                    ' The code is read through the pipe-separated path and converted by LoadNum.
                    ' For example, a node whose Codice is "1" is removed and one with "2" is kept.
                    Dim tipoSotto As String = XMLValueFromPath(xSotto, "Tipo_Distribuzione|Codice")
                    ' The next sibling is taken before RemoveFromTree, so the walk can still go on
                    ' after xSotto has been detached from its parent.
                    Dim xSuccessivo As Xml = xSotto.NextSibling()
                    If LoadNum(tipoSotto) = 1 Then
                        xSotto.RemoveFromTree()
                    End If
                    xSotto = xSuccessivo
                Loop
            End If

            ' Reads the shared xmlDistribuz reference again from the tree so it points at the
            ' current `Distribuzione` node, or Nothing if xmlElemento has none.
            xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")

            selectedGuid = ""

            resettaDati()

            ' The selection is cleared before the list is emptied and the list box refreshed, so
            ' no selected item points into the cleared list.
            lstAria.SelectedIndex = -1
            listDistrAria.Clear()
            lstAria.Items.Refresh()

            tabDati.Visibility = Windows.Visibility.Hidden

            pulsantiAria()

        End If

    End Sub

    ''' <summary>
    ''' Same as the air clear above, but removes only subsystems whose code loads to 2 and empties
    ''' the water list. Air entries stay.
    ''' </summary>
    Private Sub btnAzzeraAcqua_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraAcqua.Click

        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi di Acqua refrigerata?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = Windows.MessageBoxResult.Yes Then

            Dim xDistrA As Xml = xmlElemento.GetChildWithTag("Distribuzione")

            If xDistrA IsNot Nothing Then
                Dim xSotto As Xml = xDistrA.FindChild("Sottosistema")
                Do Until xSotto Is Nothing
                    Dim tipoSotto As String = XMLValueFromPath(xSotto, "Tipo_Distribuzione|Codice")
                    ' The sibling is saved before removal, as in the air loop, so the walk
                    ' survives the node being detached.
                    Dim xSuccessivo As Xml = xSotto.NextSibling()
                    If LoadNum(tipoSotto) = 2 Then
                        xSotto.RemoveFromTree()
                    End If
                    xSotto = xSuccessivo
                Loop
            End If

            ' Re-reads the `Distribuzione` node for the shared xmlDistribuz reference, exactly as
            ' after the air clear.
            xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")

            selectedGuid = ""

            resettaDati()

            lstAcqua.SelectedIndex = -1
            listDistrAcqua.Clear()
            lstAcqua.Items.Refresh()

            tabDati.Visibility = Windows.Visibility.Hidden

            pulsantiAcqua()

        End If

    End Sub
    ''' <summary>
    ''' A change of distribution type rebuilds the layout through LayoutMetodoDiCalcolo, the same
    ''' routine the method combo below uses.
    ''' </summary>
    Private Sub cboTipoDistribuzione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoDistribuzione.SelectionChanged

        LayoutMetodoDiCalcolo()

    End Sub

    Private Sub cboMetodo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMetodo.SelectionChanged

        LayoutMetodoDiCalcolo()

    End Sub

    ''' <summary>
    ''' Changes to the number of floors or the network type both recompute the table efficiency
    ''' through rendimentodaProspetto.
    ''' </summary>
    Private Sub cboNumPiani_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboNumPiani.SelectionChanged

        rendimentodaProspetto()

    End Sub

    Private Sub cboTipoRete_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoRete.SelectionChanged

        rendimentodaProspetto()

    End Sub

    ''' <summary>
    ''' ShowDialog returns a nullable Boolean, so the fields are filled only on an explicit True.
    ''' ValoreP is split on the separator "?mci?" and needs at least three parts: floor index,
    ''' network index, efficiency. For example, "3?mci?1?mci?x" selects entry 3 in cboNumPiani and
    ''' entry 1 in cboTipoRete.
    ''' </summary>
    Private Sub btnProspettoA16_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoA16.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-3_ProspettoA16.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            Dim aVar() As String = frmProspetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            ' Setting each combo raises its SelectionChanged handler, which calls
            ' rendimentodaProspetto. txtRendimentoProspetto is written last, after both combos
            ' have been set.
            cboNumPiani.SelectedIndex = CInt(LoadNum(aVar(0)))
            cboTipoRete.SelectedIndex = CInt(LoadNum(aVar(1)))
            txtRendimentoProspetto.Text = LoadNum(aVar(2)).ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' The layout is rebuilt on every change. The transmittance grid is recomputed only outside
    ''' loading, because the channel formulas choose rse from cboAmbiente.SelectedIndex.
    ''' </summary>
    Private Sub cboAmbiente_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAmbiente.SelectionChanged

        LayoutPerAmbiente()
        If bCarica = False Then
            RicalcolaGrigliaTrasmittanza()
        End If


    End Sub

    ''' <summary>
    ''' Fills the absorption factor with one decimal (N01) from the single value the dialog returns.
    ''' </summary>
    Private Sub btnProspCoeffAss_Click(sender As Object, e As RoutedEventArgs) Handles btnProspCoeffAss.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-1_Prospetto_FattoreAssorbimento.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtAssorbimento.Text = LoadNum(frmProspetto.ValoreP).ToString("N01")
        End If

    End Sub

    ''' <summary>
    ''' ValoreP may hold several "?mci?"-separated parts, but only the first is used here, shown
    ''' with one decimal.
    ''' </summary>
    Private Sub btnProspetto5_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto5.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-1_Prospetto_7.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            Dim aVar() As String = frmProspetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtBtrx.Text = LoadNum(aVar(0)).ToString("N01")
        End If

    End Sub

    ''' <summary>
    ''' Keeps the channel count between 1 and 5, which matches the five sets of channel controls and
    ''' handlers below. The clamped value is the one passed to gestTabellaCanali.
    ''' </summary>
    Private Sub txtNumCanali_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtNumCanali.ValueChanged

        If txtNumCanali.Value < 1 Then
            txtNumCanali.Value = 1
        End If
        If txtNumCanali.Value > 5 Then
            txtNumCanali.Value = 5
        End If

        gestTabellaCanali(txtNumCanali.Value)

    End Sub

    ''' <summary>
    ''' Index 0 disables manual entry of conductivity and gives column 1 of grdCondCanale1 a width
    ''' of 25. Index 1 enables manual entry and collapses that column to 0. Any other index,
    ''' including -1, leaves the controls unchanged. Channels 2 to 5 repeat this on their own
    ''' controls.
    ''' </summary>
    Private Sub cboOrigineCanale1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineCanale1.SelectionChanged

        Select Case cboOrigineCanale1.SelectedIndex
            Case 0
                txtCondutCanale1.IsEnabled = False
                grdCondCanale1.ColumnDefinitions(1).Width = New GridLength(25)
            Case 1
                txtCondutCanale1.IsEnabled = True
                grdCondCanale1.ColumnDefinitions(1).Width = New GridLength(0)
        End Select

    End Sub

    ''' <summary>
    ''' Writing the text raises txtCondutCanale1.TextChanged, so when bCarica is False the channel
    ''' transmittance is recalculated at once with the new conductivity (three decimals).
    ''' </summary>
    Private Sub btnProspCanale1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspCanale1.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-2_Prospetto_A3.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtCondutCanale1.Text = LoadNum(frmProspetto.ValoreP).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 2 version of the origin switch: index 0 locks the field and shows the 25-wide
    ''' column, index 1 unlocks it and collapses the column.
    ''' </summary>
    Private Sub cboOrigineCanale2_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineCanale2.SelectionChanged

        Select Case cboOrigineCanale2.SelectedIndex
            Case 0
                txtCondutCanale2.IsEnabled = False
                grdCondCanale2.ColumnDefinitions(1).Width = New GridLength(25)
            Case 1
                txtCondutCanale2.IsEnabled = True
                grdCondCanale2.ColumnDefinitions(1).Width = New GridLength(0)
        End Select

    End Sub

    ''' <summary>
    ''' The table value lands in txtCondutCanale2, and its TextChanged handler then recalculates
    ''' channel 2.
    ''' </summary>
    Private Sub btnProspCanale2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspCanale2.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-2_Prospetto_A3.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtCondutCanale2.Text = LoadNum(frmProspetto.ValoreP).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 3 version of the origin switch, with the same two cases.
    ''' </summary>
    Private Sub cboOrigineCanale3_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineCanale3.SelectionChanged

        Select Case cboOrigineCanale3.SelectedIndex
            Case 0
                txtCondutCanale3.IsEnabled = False
                grdCondCanale3.ColumnDefinitions(1).Width = New GridLength(25)
            Case 1
                txtCondutCanale3.IsEnabled = True
                grdCondCanale3.ColumnDefinitions(1).Width = New GridLength(0)
        End Select

    End Sub

    ''' <summary>
    ''' Fills channel 3 conductivity from the same table, which triggers its recalculation.
    ''' </summary>
    Private Sub btnProspCanale3_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspCanale3.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-2_Prospetto_A3.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtCondutCanale3.Text = LoadNum(frmProspetto.ValoreP).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 4 version of the origin switch, with the same two cases.
    ''' </summary>
    Private Sub cboOrigineCanale4_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineCanale4.SelectionChanged

        Select Case cboOrigineCanale4.SelectedIndex
            Case 0
                txtCondutCanale4.IsEnabled = False
                grdCondCanale4.ColumnDefinitions(1).Width = New GridLength(25)
            Case 1
                txtCondutCanale4.IsEnabled = True
                grdCondCanale4.ColumnDefinitions(1).Width = New GridLength(0)
        End Select

    End Sub

    ''' <summary>
    ''' Fills channel 4 conductivity, which triggers its recalculation.
    ''' </summary>
    Private Sub btnProspCanale4_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspCanale4.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-2_Prospetto_A3.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtCondutCanale4.Text = LoadNum(frmProspetto.ValoreP).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 5 version of the origin switch, with the same two cases.
    ''' </summary>
    Private Sub cboOrigineCanale5_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineCanale5.SelectionChanged

        Select Case cboOrigineCanale5.SelectedIndex
            Case 0
                txtCondutCanale5.IsEnabled = False
                grdCondCanale5.ColumnDefinitions(1).Width = New GridLength(25)
            Case 1
                txtCondutCanale5.IsEnabled = True
                grdCondCanale5.ColumnDefinitions(1).Width = New GridLength(0)
        End Select

    End Sub

    ''' <summary>
    ''' Fills channel 5 conductivity, which triggers its recalculation.
    ''' </summary>
    Private Sub btnProspCanale5_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspCanale5.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-2_Prospetto_A3.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtCondutCanale5.Text = LoadNum(frmProspetto.ValoreP).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Grid rows are addressed by position: index 0 collapses row 7 and sizes row 8 to content, and
    ''' index 1 does the reverse. Adding or reordering rows in grdCanali would change which rows
    ''' these lines affect.
    ''' </summary>
    Private Sub cboCalcoloPer_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCalcoloPer.SelectionChanged

        Select Case cboCalcoloPer.SelectedIndex
            Case 0 'Sezione
                grdCanali.RowDefinitions(7).Height = New GridLength(0)
                grdCanali.RowDefinitions(8).Height = GridLength.Auto
            Case 1 'Locale
                grdCanali.RowDefinitions(7).Height = GridLength.Auto
                grdCanali.RowDefinitions(8).Height = New GridLength(0)
        End Select

    End Sub

    Private Sub cboAltezza_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboAltezza.SelectionChanged

    End Sub

    ''' <summary>
    ''' The delivery temperature is shown with no decimals (N00).
    ''' </summary>
    Private Sub btnTemperaturaMandata_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTemperaturaMandata.Click

        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-3_Temperatura_Mandata.htm"
        frmProspetto.dimensionaFrm()
        If frmProspetto.ShowDialog = True Then
            txtTempMandata.Text = LoadNum(frmProspetto.ValoreP).ToString("N00")
        End If

    End Sub

    ''' <summary>
    ''' Checking the pumps box enables the power field and the speed combo, which the unchecked
    ''' handler below disables.
    ''' </summary>
    Private Sub chkPompe_Checked(sender As Object, e As RoutedEventArgs) Handles chkPompe.Checked

        txtWpo.IsEnabled = True
        cboVelocitaPompa.IsEnabled = True

    End Sub

    ''' <summary>
    ''' The fields are cleared before being disabled, so a disabled pump section holds neither a
    ''' power value nor a speed selection.
    ''' </summary>
    Private Sub chkPompe_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPompe.Unchecked

        txtWpo.Text = ""
        cboVelocitaPompa.SelectedIndex = -1
        txtWpo.IsEnabled = False
        cboVelocitaPompa.IsEnabled = False

    End Sub

    Private Sub cboVelocitaPompa_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVelocitaPompa.SelectionChanged

    End Sub
    Private Sub cboFunzionamentoVent_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFunzionamentoVent.SelectionChanged

    End Sub

    ''' <summary>
    ''' The external diameter is the internal one plus twice the thickness; for example, 100 and 5
    ''' give 110. rse is 0.13 when cboAmbiente.SelectedIndex is below 2, including -1 for no
    ''' selection, and 0.04 otherwise. The transmittance then reads back the external diameter just
    ''' written and is shown with three decimals. Nothing runs while bCarica is True.
    ''' </summary>
    Private Sub txtDIntCanale1_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDIntCanale1.LostFocus

        If bCarica = False Then
            Dim DIntCanale1 As Single = LoadNum(txtDIntCanale1.Text)
            Dim SpesCanale1 As Single = LoadNum(txtSpesCanale1.Text)
            txtDEstCanale1.Text = (DIntCanale1 + (SpesCanale1 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04

            txtTrasmCanale1.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale1.Text), LoadNum(txtDEstCanale1.Text), LoadNum(txtDIntCanale1.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Does the same work as the internal-diameter handler, so editing either the diameter or the
    ''' thickness updates the external diameter and the transmittance when the field loses focus.
    ''' </summary>
    Private Sub txtSpesCanale1_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSpesCanale1.LostFocus

        If bCarica = False Then
            Dim DIntCanale1 As Single = LoadNum(txtDIntCanale1.Text)
            Dim SpesCanale1 As Single = LoadNum(txtSpesCanale1.Text)
            txtDEstCanale1.Text = (DIntCanale1 + (SpesCanale1 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04

            txtTrasmCanale1.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale1.Text), LoadNum(txtDEstCanale1.Text), LoadNum(txtDIntCanale1.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Only the conductivity changes here, so txtDEstCanale1 is used as it stands and not
    ''' recomputed from diameter and thickness. This handler also runs when a table lookup writes
    ''' the field.
    ''' </summary>
    Private Sub txtCondutCanale1_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCondutCanale1.TextChanged

        If bCarica = False Then
            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04

            txtTrasmCanale1.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale1.Text), LoadNum(txtDEstCanale1.Text), LoadNum(txtDIntCanale1.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 2 version: the external diameter is internal plus twice the thickness, then the
    ''' transmittance uses the same rse rule (0.13 below index 2, otherwise 0.04).
    ''' </summary>
    Private Sub txtDIntCanale2_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDIntCanale2.LostFocus

        If bCarica = False Then
            Dim DIntCanale2 As Single = LoadNum(txtDIntCanale2.Text)
            Dim SpesCanale2 As Single = LoadNum(txtSpesCanale2.Text)
            txtDEstCanale2.Text = (DIntCanale2 + (SpesCanale2 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale2.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale2.Text), LoadNum(txtDEstCanale2.Text), LoadNum(txtDIntCanale2.Text), rse).ToString("N03")


        End If

    End Sub

    ''' <summary>
    ''' Channel 2 thickness edit, doing the same work as the internal-diameter handler above.
    ''' </summary>
    Private Sub txtSpesCanale2_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSpesCanale2.LostFocus

        If bCarica = False Then
            Dim DIntCanale2 As Single = LoadNum(txtDIntCanale2.Text)
            Dim SpesCanale2 As Single = LoadNum(txtSpesCanale2.Text)
            txtDEstCanale2.Text = (DIntCanale2 + (SpesCanale2 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale2.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale2.Text), LoadNum(txtDEstCanale2.Text), LoadNum(txtDIntCanale2.Text), rse).ToString("N03")

        End If

    End Sub
    ''' <summary>
    ''' Channel 2 conductivity change: the transmittance is recomputed from the external diameter
    ''' already in the field.
    ''' </summary>
    Private Sub txtCondutCanale2_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCondutCanale2.TextChanged

        If bCarica = False Then
            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale2.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale2.Text), LoadNum(txtDEstCanale2.Text), LoadNum(txtDIntCanale2.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 3 version of the diameter and transmittance update, with the same rse rule.
    ''' </summary>
    Private Sub txtDIntCanale3_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDIntCanale3.LostFocus

        If bCarica = False Then
            Dim DIntCanale3 As Single = LoadNum(txtDIntCanale3.Text)
            Dim SpesCanale3 As Single = LoadNum(txtSpesCanale3.Text)
            txtDEstCanale3.Text = (DIntCanale3 + (SpesCanale3 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale3.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale3.Text), LoadNum(txtDEstCanale3.Text), LoadNum(txtDIntCanale3.Text), rse).ToString("N03")


        End If

    End Sub

    ''' <summary>
    ''' Channel 3 thickness edit, doing the same work as its diameter handler.
    ''' </summary>
    Private Sub txtSpesCanale3_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSpesCanale3.LostFocus

        If bCarica = False Then
            Dim DIntCanale3 As Single = LoadNum(txtDIntCanale3.Text)
            Dim SpesCanale3 As Single = LoadNum(txtSpesCanale3.Text)
            txtDEstCanale3.Text = (DIntCanale3 + (SpesCanale3 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale3.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale3.Text), LoadNum(txtDEstCanale3.Text), LoadNum(txtDIntCanale3.Text), rse).ToString("N03")


        End If

    End Sub
    ''' <summary>
    ''' Channel 3 conductivity change, reusing the external diameter already shown.
    ''' </summary>
    Private Sub txtCondutCanale3_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCondutCanale3.TextChanged

        If bCarica = False Then
            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale3.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale3.Text), LoadNum(txtDEstCanale3.Text), LoadNum(txtDIntCanale3.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 4 version of the diameter and transmittance update, with the same rse rule.
    ''' </summary>
    Private Sub txtDIntCanale4_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDIntCanale4.LostFocus

        If bCarica = False Then
            Dim DIntCanale4 As Single = LoadNum(txtDIntCanale4.Text)
            Dim SpesCanale4 As Single = LoadNum(txtSpesCanale4.Text)
            txtDEstCanale4.Text = (DIntCanale4 + (SpesCanale4 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale4.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale4.Text), LoadNum(txtDEstCanale4.Text), LoadNum(txtDIntCanale4.Text), rse).ToString("N03")


        End If

    End Sub

    ''' <summary>
    ''' Channel 4 thickness edit, doing the same work as its diameter handler.
    ''' </summary>
    Private Sub txtSpesCanale4_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSpesCanale4.LostFocus

        If bCarica = False Then
            Dim DIntCanale4 As Single = LoadNum(txtDIntCanale4.Text)
            Dim SpesCanale4 As Single = LoadNum(txtSpesCanale4.Text)
            txtDEstCanale4.Text = (DIntCanale4 + (SpesCanale4 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale4.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale4.Text), LoadNum(txtDEstCanale4.Text), LoadNum(txtDIntCanale4.Text), rse).ToString("N03")


        End If

    End Sub
    ''' <summary>
    ''' Channel 4 conductivity change, reusing the external diameter already shown.
    ''' </summary>
    Private Sub txtCondutCanale4_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCondutCanale4.TextChanged

        If bCarica = False Then
            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale4.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale4.Text), LoadNum(txtDEstCanale4.Text), LoadNum(txtDIntCanale4.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Channel 5 version of the diameter and transmittance update, with the same rse rule.
    ''' </summary>
    Private Sub txtDIntCanale5_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDIntCanale5.LostFocus

        If bCarica = False Then
            Dim DIntCanale5 As Single = LoadNum(txtDIntCanale5.Text)
            Dim SpesCanale5 As Single = LoadNum(txtSpesCanale5.Text)
            txtDEstCanale5.Text = (DIntCanale5 + (SpesCanale5 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale5.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale5.Text), LoadNum(txtDEstCanale5.Text), LoadNum(txtDIntCanale5.Text), rse).ToString("N03")


        End If

    End Sub

    ''' <summary>
    ''' Channel 5 thickness edit, doing the same work as its diameter handler.
    ''' </summary>
    Private Sub txtSpesCanale5_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSpesCanale5.LostFocus

        If bCarica = False Then
            Dim DIntCanale5 As Single = LoadNum(txtDIntCanale5.Text)
            Dim SpesCanale5 As Single = LoadNum(txtSpesCanale5.Text)
            txtDEstCanale5.Text = (DIntCanale5 + (SpesCanale5 * 2)).ToString

            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale5.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale5.Text), LoadNum(txtDEstCanale5.Text), LoadNum(txtDIntCanale5.Text), rse).ToString("N03")


        End If

    End Sub
    ''' <summary>
    ''' Channel 5 conductivity change, reusing the external diameter already shown.
    ''' </summary>
    Private Sub txtCondutCanale5_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCondutCanale5.TextChanged

        If bCarica = False Then
            Dim rse As Single
            If cboAmbiente.SelectedIndex < 2 Then rse = 0.13
            If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04
            txtTrasmCanale5.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale5.Text), LoadNum(txtDEstCanale5.Text), LoadNum(txtDIntCanale5.Text), rse).ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Filters typed text for numeric text boxes. It checks only the first character of each input:
    ''' digits (anything Char.IsNumber accepts) pass through, a point or comma is rewritten, and
    ''' everything else is blocked by marking the event handled.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As Input.TextCompositionEventArgs)


        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim t As TextBox = CType(sender, TextBox)
            ' The typed "." or "," is entered as separatoreDecimale at the caret.
            t.SelectedText = separatoreDecimale
            ' Setting SelectedText replaces any selection and leaves the inserted separator
            ' selected. Moving the caret to the end of that selection puts it just after the
            ' separator, and Handled stops the original character from also being typed.
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Duplicate and Delete for air are enabled only while an air item is selected. This is called
    ''' after every change that can clear the selection.
    ''' </summary>
    Private Sub pulsantiAria()

        If lstAria.SelectedItem Is Nothing Then
            btnDuplicaAria.IsEnabled = False
            btnEliminaAria.IsEnabled = False
        Else
            btnDuplicaAria.IsEnabled = True
            btnEliminaAria.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Same rule for the water buttons, based on lstAcqua's selection.
    ''' </summary>
    Private Sub pulsantiAcqua()

        If lstAcqua.SelectedItem Is Nothing Then
            btnDuplicaAcqua.IsEnabled = False
            btnEliminaAcqua.IsEnabled = False
        Else
            btnDuplicaAcqua.IsEnabled = True
            btnEliminaAcqua.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Creates the `Distribuzione` node on first use, then adds a `Sottosistema` node with the
    ''' element's guid, its description and type code 1, the code the air clear filters on. The new
    ''' item is selected by assuming it appears last in lstAria. The detail tab is loaded and shown
    ''' only if the element carries a non-empty Guid.
    ''' </summary>
    Private Sub AggiungiAria(ByVal distTmp As cDistribuzioneC)
        If xmlDistribuz Is Nothing Then
            xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
        End If

        Dim xDistr As Xml = xmlDistribuz.NewChild("Sottosistema", "")
        xDistr.AddAttribute("guid", distTmp.Guid)
        xDistr.NewChild("Descrizione", distTmp.Descrizione) 'descrizione
        Dim xTmp As Xml = xDistr.NewChild("Tipo_Distribuzione", "")
        xTmp.NewChild("Codice", "1")
        xTmp.NewChild("Descrizione", "Nuovo tratto di distribuzione aria")

        listDistrAria.Add(distTmp)
        lstAria.Items.Refresh()

        lstAria.SelectedIndex = lstAria.Items.Count - 1
        selectedGuid = distTmp.Guid
        resettaDati()

        If selectedGuid <> "" Then
            CaricaAria()
            tabDati.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Water version of AggiungiAria. It writes type code 2, which btnAzzeraAcqua removes, adds to
    ''' listDistrAcqua, selects the last lstAcqua item and loads it through CaricaAcqua.
    ''' </summary>
    Private Sub AggiungiAcqua(ByVal distTmp As cDistribuzioneC)

        If xmlDistribuz Is Nothing Then
            xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
        End If

        Dim xDistr As Xml = xmlDistribuz.NewChild("Sottosistema", "")
        xDistr.AddAttribute("guid", distTmp.Guid)
        xDistr.NewChild("Descrizione", distTmp.Descrizione) 'descrizione
        Dim xTmp As Xml = xDistr.NewChild("Tipo_Distribuzione", "")
        xTmp.NewChild("Codice", "2")
        xTmp.NewChild("Descrizione", "Nuovo tratto di distribuzione acqua")

        listDistrAcqua.Add(distTmp)
        lstAcqua.Items.Refresh()

        lstAcqua.SelectedIndex = lstAcqua.Items.Count - 1
        selectedGuid = distTmp.Guid
        resettaDati()

        If selectedGuid <> "" Then
            CaricaAcqua()
            tabDati.Visibility = Windows.Visibility.Visible
        End If


    End Sub
    ''' <summary>
    ''' Returns the direct `Sottosistema` child of xmlDistribuz whose guid attribute equals sGuid.
    ''' It returns Nothing when xmlDistribuz is Nothing or no child matches; deeper descendants are
    ''' not searched.
    ''' </summary>
    Private Function getElementoSelezionato(ByVal sGuid As String) As Xml
        getElementoSelezionato = Nothing
        Dim xSottosistema As Xml
        If xmlDistribuz IsNot Nothing Then

            xSottosistema = xmlDistribuz.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If xSottosistema IsNot Nothing Then
                getElementoSelezionato = xSottosistema
            End If

        End If
        xSottosistema = Nothing
    End Function


End Class
