' Runs an editor user control for distribution entries: popolaCombo fills fixed choice lists, and
' the other routines read those lists by index, so item order matters. resettaDati restores
' defaults, while LayoutMetodoDiCalcolo shows or hides grid rows, group boxes and the Appendix A
' tab from the selected distribution type and method. For the "Aria trattata" type it hands the
' duct rows to LayoutPerAmbiente. gestTabellaCanali shows one to five channel rows;
' RicalcolaGrigliaTrasmittanza fills each row's transmittance through CalcoloTrasmittanzaEstivo,
' and rendimentodaProspetto fills an efficiency from a fixed table. The list routines walk the
' children of the shared xmlDistribuz node into cDistribuzioneC items bound to list boxes, adding
' a guid attribute to any node that lacks one.
Imports System.Windows

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

#Region "Funzioni Private"
    ''' <summary>
    ''' Builds one list item from a single distribution node; when the node is Nothing it returns a
    ''' new, empty cDistribuzioneC instead of failing.
    ''' </summary>
    Private Function leggiXmlLst(xn0 As Chilkat.Xml) As cDistribuzioneC
        Dim ric As New cDistribuzioneC

        ' A node without a guid attribute gets a fresh one written back into it, so the XML is
        ' changed and later reads of the same node return the same guid.
        If Not xn0 Is Nothing Then
            ' imposta un guid per ciascun elemento della lista
            If xn0.GetAttrValue("guid") Is Nothing Then
                ric.Guid = common.getGUID()
                xn0.AddAttribute("guid", ric.Guid)
            Else
                ric.Guid = xn0.GetAttrValue("guid")
            End If
            ' Description and method come straight from child paths; XMLValueFromPath takes a
            ' "|"-separated path of nested child names.
            ric.Descrizione = xn0.GetChildContent("Descrizione")
            ric.Distribuzione = XMLValueFromPath(xn0, "Tipo_Distribuzione|Descrizione")
            ric.Metodo = XMLValueFromPath(xn0, "Metodo_Di_Calcolo|Descrizione")
            '''' inizio modifica ''' 06/02/2018
            '''' Calcolo_Analitico|Appendice_A|Lunghezza_Elementi
            If LoadNum(XMLValueFromPath(xn0, "Tipo_Distribuzione|Codice")) = 2 Then
                ' The length column depends on the codes: with Tipo_Distribuzione code 2 and
                ' method code 1 it reads the element length under Calcolo_Analitico, with code 2
                ' and any other method it shows "-", and for every other type it reads
                ' Lunghezza_Totale.
                If LoadNum(XMLValueFromPath(xn0, "Metodo_Di_Calcolo|Codice")) = 1 Then
                    ' Passing the text through LoadNum and back to a string gives the column a
                    ' number formatted the same way in every case, rather than the raw XML text.
                    ric.Lunghezza = LoadNum(XMLValueFromPath(xn0, "Calcolo_Analitico|Appendice_A|Lunghezza_Elementi")).ToString
                Else
                    ric.Lunghezza = "-"
                End If
            Else
                ric.Lunghezza = LoadNum(XMLValueFromPath(xn0, "Lunghezza_Totale")).ToString
            End If
            '''' fine modifica ''' 06/02/2018
        End If
        leggiXmlLst = ric
    End Function

    ''' <summary>
    ''' Starting layout with no distribution type chosen: it collapses the optional rows 2 to 6 of
    ''' grdInizio, the grdCanali row 4, and both group boxes, and it returns to the first tab.
    ''' </summary>
    Private Sub LayoutInizio()
        grdInizio.RowDefinitions(2).Height = New GridLength(0)
        grdInizio.RowDefinitions(3).Height = New GridLength(0)
        grdInizio.RowDefinitions(4).Height = New GridLength(0)
        grdInizio.RowDefinitions(5).Height = New GridLength(0)
        grdInizio.RowDefinitions(6).Height = New GridLength(0)

        grdCanali.RowDefinitions(4).Height = New GridLength(0)

        gboxCanali.Visibility = Windows.Visibility.Collapsed
        gboxAusiliari.Visibility = Windows.Visibility.Collapsed
        tabDati.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Entry point for the layout; the branch is chosen by the item indexes set in popolaCombo,
    ''' where type 0 is "Aria trattata" and 1 is "Acqua refrigerata", and method 0, 1 and 2 are
    ''' Analitico, Semplificato and Inserimento manuale.
    ''' </summary>
    Private Sub LayoutMetodoDiCalcolo()
        ' With no type selected, the whole form falls back to the starting layout and nothing
        ' below runs.
        If cboTipoDistribuzione.SelectedIndex = -1 Then
            LayoutInizio()
            Exit Sub
        End If

        ' Row 2 of grdInizio is shown for any chosen type; rows 3 to 6 are then switched per
        ' method.
        grdInizio.RowDefinitions(2).Height = GridLength.Auto
        If (cboTipoDistribuzione.SelectedIndex = 0) Then
            tabDati.SelectedIndex = 0
            ' With no method selected (index -1) no case matches, so only row 2 and the first tab
            ' are set for the air type.
            Select Case cboMetodo.SelectedIndex
                Case 0 ' ' "Analitico"
                    grdInizio.RowDefinitions(3).Height = New GridLength(0)
                    grdInizio.RowDefinitions(4).Height = New GridLength(0)
                    grdInizio.RowDefinitions(5).Height = New GridLength(0)
                    grdInizio.RowDefinitions(6).Height = New GridLength(0)

                    grdCanali.RowDefinitions(4).Height = GridLength.Auto
                    grdCanali.RowDefinitions(5).Height = New GridLength(0)
                    grdCanali.RowDefinitions(6).Height = New GridLength(0)
                    grdCanali.RowDefinitions(7).Height = New GridLength(0)
                    grdCanali.RowDefinitions(8).Height = New GridLength(0)
                    grdCanali.RowDefinitions(9).Height = New GridLength(0)
                    ' Row 10 of grdCanali is shown only for the analytic method; LayoutPerAmbiente
                    ' sets it again to the same value.
                    grdCanali.RowDefinitions(10).Height = GridLength.Auto

                    gboxCanali.Visibility = Windows.Visibility.Visible
                    grdAusiliariAria.Visibility = Windows.Visibility.Visible
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Collapsed
                    gboxAusiliari.Visibility = Windows.Visibility.Visible

                    tabAppA.Visibility = Windows.Visibility.Collapsed
                    ' Every air method hides the Appendix A tab and calls ucAppA.AzzeraAppendiceA,
                    ' so data entered there is not kept when the user moves to the air type.
                    ucAppA.AzzeraAppendiceA()

                Case 1 'Semplificato"
                    grdInizio.RowDefinitions(3).Height = New GridLength(0)
                    grdInizio.RowDefinitions(4).Height = New GridLength(0)
                    grdInizio.RowDefinitions(5).Height = New GridLength(0)
                    grdInizio.RowDefinitions(6).Height = New GridLength(0)

                    grdCanali.RowDefinitions(4).Height = New GridLength(0)
                    grdCanali.RowDefinitions(5).Height = GridLength.Auto
                    grdCanali.RowDefinitions(6).Height = GridLength.Auto
                    ' Index 1 of cboCalcoloPer ("Trasmittanza lineare canale") shows row 7; index
                    ' 0, and also no selection, shows row 8 instead.
                    If cboCalcoloPer.SelectedIndex = 1 Then
                        grdCanali.RowDefinitions(7).Height = GridLength.Auto
                        grdCanali.RowDefinitions(8).Height = New GridLength(0)
                    Else
                        grdCanali.RowDefinitions(7).Height = New GridLength(0)
                        grdCanali.RowDefinitions(8).Height = GridLength.Auto
                    End If
                    grdCanali.RowDefinitions(9).Height = GridLength.Auto
                    grdCanali.RowDefinitions(10).Height = New GridLength(0)

                    gboxCanali.Visibility = Windows.Visibility.Visible
                    grdAusiliariAria.Visibility = Windows.Visibility.Visible
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Collapsed
                    gboxAusiliari.Visibility = Windows.Visibility.Visible

                    tabAppA.Visibility = Windows.Visibility.Collapsed
                    ucAppA.AzzeraAppendiceA()

                Case 2 'Inserimento manuale

                    grdInizio.RowDefinitions(3).Height = New GridLength(0)
                    grdInizio.RowDefinitions(4).Height = New GridLength(0)
                    grdInizio.RowDefinitions(5).Height = New GridLength(0)
                    ' Manual entry shows only grdInizio row 6 and collapses the duct group, so the
                    ' grdCanali rows set here stay hidden.
                    grdInizio.RowDefinitions(6).Height = GridLength.Auto

                    grdCanali.RowDefinitions(4).Height = New GridLength(0)
                    grdCanali.RowDefinitions(5).Height = New GridLength(0)
                    grdCanali.RowDefinitions(6).Height = New GridLength(0)
                    grdCanali.RowDefinitions(7).Height = New GridLength(0)
                    grdCanali.RowDefinitions(8).Height = New GridLength(0)
                    grdCanali.RowDefinitions(9).Height = New GridLength(0)
                    grdCanali.RowDefinitions(10).Height = New GridLength(0)

                    gboxCanali.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAria.Visibility = Windows.Visibility.Visible
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Collapsed
                    gboxAusiliari.Visibility = Windows.Visibility.Visible

                    tabAppA.Visibility = Windows.Visibility.Collapsed
                    ucAppA.AzzeraAppendiceA()

            End Select
            ' Runs after the method switch so its per-environment settings win; for example,
            ' Semplificato turns row 9 on above, and an outdoor environment turns it off again
            ' here.
            LayoutPerAmbiente()
        ElseIf (cboTipoDistribuzione.SelectedIndex = 1) Then ' acqua refrigerata
            ' The chilled-water branch never calls LayoutPerAmbiente and leaves the grdCanali rows
            ' as they were, because the duct group box is collapsed in every case.
            Select Case cboMetodo.SelectedIndex
                Case 0 '  "Analitico"
                    grdInizio.RowDefinitions(3).Height = New GridLength(0)
                    grdInizio.RowDefinitions(4).Height = New GridLength(0)
                    grdInizio.RowDefinitions(6).Height = New GridLength(0)
                    grdInizio.RowDefinitions(5).Height = New GridLength(0)

                    gboxCanali.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAria.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Visible
                    gboxAusiliari.Visibility = Windows.Visibility.Visible
                    ' Only the analytic chilled-water case shows the Appendix A tab, and it
                    ' neither resets ucAppA nor moves the selected tab, so entered Appendix A data
                    ' survives this call.
                    tabAppA.Visibility = Windows.Visibility.Visible
                Case 1 'Semplificato"
                    ' The simplified water method is the one case that shows rows 3 to 5 of
                    ' grdInizio.
                    grdInizio.RowDefinitions(3).Height = GridLength.Auto
                    grdInizio.RowDefinitions(4).Height = GridLength.Auto
                    grdInizio.RowDefinitions(5).Height = GridLength.Auto
                    grdInizio.RowDefinitions(6).Height = New GridLength(0)

                    gboxCanali.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAria.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Visible
                    gboxAusiliari.Visibility = Windows.Visibility.Visible
                    tabAppA.Visibility = Windows.Visibility.Collapsed
                    ucAppA.AzzeraAppendiceA()
                    tabDati.SelectedIndex = 0
                ' Case Else also catches index -1, so a water type with no method selected gets
                ' the manual-entry layout.
                Case Else 'Inserimento manuale

                    grdInizio.RowDefinitions(3).Height = New GridLength(0)
                    grdInizio.RowDefinitions(4).Height = New GridLength(0)
                    grdInizio.RowDefinitions(5).Height = New GridLength(0)
                    grdInizio.RowDefinitions(6).Height = GridLength.Auto


                    gboxCanali.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAria.Visibility = Windows.Visibility.Collapsed
                    grdAusiliariAcqua.Visibility = Windows.Visibility.Visible
                    gboxAusiliari.Visibility = Windows.Visibility.Visible
                    tabAppA.Visibility = Windows.Visibility.Collapsed
                    ucAppA.AzzeraAppendiceA()
                    tabDati.SelectedIndex = 0
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sets the grdCanali rows that depend on the environment; the outer test skips manual entry,
    ''' and Case Else skips an unselected method, so in those cases the rows are left untouched.
    ''' </summary>
    Private Sub LayoutPerAmbiente()
        If (cboMetodo.SelectedIndex <> 2) Then
            Select Case Me.cboMetodo.SelectedIndex
                Case 0 ' "Analitico"
                    grdCanali.RowDefinitions(10).Height = GridLength.Auto
                    ' Environment indexes follow popolaCombo: 0 Interno, 1 Non climatizzato, 2 and
                    ' 3 the two outdoor options; with no environment selected the rows keep their
                    ' previous heights.
                    Select Case Me.cboAmbiente.SelectedIndex
                        Case 0 ' "Interno"
                            grdCanali.RowDefinitions(1).Height = GridLength.Auto
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                        Case 1 ' "Non climatizzato"
                            grdCanali.RowDefinitions(1).Height = GridLength.Auto
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = GridLength.Auto
                        Case 2 ' "Esterno (protetto dal sole)"
                            grdCanali.RowDefinitions(1).Height = New GridLength(0)
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                        Case 3 ' "Esterno (esposto al sole)"
                            grdCanali.RowDefinitions(1).Height = New GridLength(0)
                            grdCanali.RowDefinitions(2).Height = GridLength.Auto
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                    End Select
                Case 1 'Semplificato"
                    ' In the simplified method row 10 is always hidden and row 9 is shown only for
                    ' the two indoor environments.
                    grdCanali.RowDefinitions(10).Height = New GridLength(0)
                    Select Case Me.cboAmbiente.SelectedIndex
                        Case 0 ' "Interno"
                            grdCanali.RowDefinitions(1).Height = GridLength.Auto
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                            grdCanali.RowDefinitions(4).Height = New GridLength(0)
                            grdCanali.RowDefinitions(9).Height = GridLength.Auto ' trasmittanza ridotta
                        Case 1 ' "Non climatizzato"
                            grdCanali.RowDefinitions(1).Height = GridLength.Auto
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = GridLength.Auto
                            grdCanali.RowDefinitions(4).Height = New GridLength(0)
                            grdCanali.RowDefinitions(9).Height = GridLength.Auto ' trasmittanza ridotta
                        Case 2 ' "Esterno (protetto dal sole)"
                            grdCanali.RowDefinitions(1).Height = New GridLength(0)
                            grdCanali.RowDefinitions(2).Height = New GridLength(0)
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                            grdCanali.RowDefinitions(4).Height = New GridLength(0)
                            grdCanali.RowDefinitions(9).Height = New GridLength(0)
                        Case 3 ' "Esterno (esposto al sole)"
                            grdCanali.RowDefinitions(1).Height = New GridLength(0)
                            grdCanali.RowDefinitions(2).Height = GridLength.Auto
                            grdCanali.RowDefinitions(3).Height = New GridLength(0)
                            grdCanali.RowDefinitions(4).Height = New GridLength(0)
                            grdCanali.RowDefinitions(9).Height = New GridLength(0)
                        Case Else

                    End Select
                Case Else


            End Select
        End If
    End Sub


    ''' <summary>
    ''' Each list is cleared before filling, so repeated calls do not duplicate items; the order of
    ''' the Add calls fixes the indexes tested in the layout, lookup and transmittance routines.
    ''' </summary>
    Private Sub popolaCombo()
        With cboTipoDistribuzione
            .Items.Clear()
            .Items.Add("Aria trattata")
            .Items.Add("Acqua refrigerata")
        End With
        With cboMetodo
            .Items.Clear()
            .Items.Add("Analitico")
            .Items.Add("Semplificato")
            .Items.Add("Inserimento manuale")
        End With
        With cboAmbiente
            .Items.Clear()
            .Items.Add("Interno")
            .Items.Add("Non climatizzato")
            .Items.Add("Esterno (protetto dal sole)")
            .Items.Add("Esterno (esposto al sole)")
        End With
        With cboFunzionamentoVent
            .Items.Clear()
            ' Index 0 stands for no fan, and the next item comes from the shared
            ' gArrayFunzVentilatore array rather than a literal.
            .Items.Add("(Assente)")
            .Items.Add(gArrayFunzVentilatore(0))
            .Items.Add("Unità con funzionamento dipendente dal fattore medio di carico della macchina frigorifera")
        End With
        With cboVelocitaPompa
            .Items.Clear()
            .Items.Add(gArrayFvPompa(0))
            .Items.Add(gArrayFvPompa(1))
        End With
        With cboNumPiani
            .Items.Clear()
            .Items.Add("1")
            .Items.Add("2")
            .Items.Add("3")
            .Items.Add("4")
            .Items.Add("5")
            ' The sixth floor-count entry (index 5) covers any count above five;
            ' rendimentodaProspetto maps it the same as index 4.
            .Items.Add(">5")
        End With
        With cboTipoRete
            .Items.Clear()
            .Items.Add("ad anello nel piano terreno e montanti verticali")
            .Items.Add("a distribuzione orizzontale di piano")
        End With
        With cboAltezza
            .Items.Clear()
            .Items.Add("3")
            .Items.Add("6")
        End With
        With cboCalcoloPer
            .Items.Clear()
            .Items.Add("Diametro equivalente medio canali principali")
            .Items.Add("Trasmittanza lineare canale")
        End With

        With cboOrigineCanale1
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  Prospetto A2")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineCanale2
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  Prospetto A2")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineCanale3
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  Prospetto A2")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineCanale4
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  Prospetto A2")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineCanale5
            .Items.Clear()
            .Items.Add("UNI/TS 11300-2:2014  Prospetto A2")
            .Items.Add("Inserimento manuale")
        End With


    End Sub

    ''' <summary>
    ''' Restores the form to its defaults for a new entry; cboTipoDistribuzione is not reset here,
    ''' so the layout type stays as it was.
    ''' </summary>
    Private Sub resettaDati()
        txtDescrizione.Text = ""
        ' Method and environment default to index 0 (Analitico, Interno), while several lookups
        ' are left with no selection (-1), so rendimentodaProspetto leaves its field unchanged
        ' until both of its lists are chosen.
        cboMetodo.SelectedIndex = 0
        cboAmbiente.SelectedIndex = 0
        cboFunzionamentoVent.SelectedIndex = 0
        cboVelocitaPompa.SelectedIndex = -1
        cboNumPiani.SelectedIndex = -1
        cboTipoRete.SelectedIndex = -1
        cboCalcoloPer.SelectedIndex = 0
        cboAltezza.SelectedIndex = -1
        txtNumCanali.Value = 1
        txtTempMandata.Text = ""
        txtDiametroEq.Text = ""
        txtTrasmittanzaLineare.Text = ""
        txtBtrx.Text = ""
        txtAssorbimento.Text = ""
        txtWvn.Text = ""
        txtWpo.Text = ""
        txtRendimentoProspetto.Text = ""
        txtRendimentoDistribuzione.Text = ""
        chkPompe.IsChecked = False
        ' Every month's temperature field defaults to 26.
        txtTempGen.Text = "26"
        txtTempFeb.Text = "26"
        txtTempMar.Text = "26"
        txtTempApr.Text = "26"
        txtTempMag.Text = "26"
        txtTempGiu.Text = "26"
        txtTempLug.Text = "26"
        txtTempAgo.Text = "26"
        txtTempSet.Text = "26"
        txtTempOtt.Text = "26"
        txtTempNov.Text = "26"
        txtTempDic.Text = "26"

        ' All five channel rows are cleared, hidden rows included, so no stale value can reappear
        ' when more channels are shown later.
        txtLungCanale1.Text = ""
        txtDIntCanale1.Text = ""
        txtSpesCanale1.Text = ""
        txtDEstCanale1.Text = ""
        cboOrigineCanale1.SelectedIndex = -1
        txtCondutCanale1.Text = ""
        txtTrasmCanale1.Text = ""

        txtLungCanale2.Text = ""
        txtDIntCanale2.Text = ""
        txtSpesCanale2.Text = ""
        txtDEstCanale2.Text = ""
        cboOrigineCanale2.SelectedIndex = -1
        txtCondutCanale2.Text = ""
        txtTrasmCanale2.Text = ""

        txtLungCanale3.Text = ""
        txtDIntCanale3.Text = ""
        txtSpesCanale3.Text = ""
        txtDEstCanale3.Text = ""
        cboOrigineCanale3.SelectedIndex = -1
        txtCondutCanale3.Text = ""
        txtTrasmCanale3.Text = ""


        txtLungCanale4.Text = ""
        txtDIntCanale4.Text = ""
        txtSpesCanale4.Text = ""
        txtDEstCanale4.Text = ""
        cboOrigineCanale4.SelectedIndex = -1
        txtCondutCanale4.Text = ""
        txtTrasmCanale4.Text = ""


        txtLungCanale5.Text = ""
        txtDIntCanale5.Text = ""
        txtSpesCanale5.Text = ""
        txtDEstCanale5.Text = ""
        cboOrigineCanale5.SelectedIndex = -1
        txtCondutCanale5.Text = ""
        txtTrasmCanale5.Text = ""

        ' The channel count is set to 1 above, and the grid rows are then matched to it explicitly
        ' by hiding rows 2 to 5.
        gestTabellaCanali(1)
        ' provenienza is set before AzzeraAppendiceA is called, so the reset runs with that value
        ' in place.
        ucAppA.provenienza = 3
        ucAppA.AzzeraAppendiceA()
        ' The efficiency field is locked because its text is written by rendimentodaProspetto.
        txtRendimentoProspetto.IsEnabled = False

    End Sub
    ''' <summary>
    ''' Shows the first newNum channel rows of grdNumCanali (row 1 is never touched and stays
    ''' visible) and hides the rest; values outside 1 to 5 change nothing.
    ''' </summary>
    Private Sub gestTabellaCanali(newNum As Integer)
        ' Returns early while the grid is not yet assigned.
        If grdNumCanali Is Nothing = True Then Exit Sub
        Select Case newNum
            Case 1
                grdNumCanali.RowDefinitions(2).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(3).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(4).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(5).Height = New GridLength(0)
            Case 2
                ' A row that was hidden (height 0) has its fields cleared just before it is shown,
                ' so going from 1 to 2 channels opens an empty second row; a row already visible
                ' keeps its data.
                If grdNumCanali.RowDefinitions(2).Height = New GridLength(0) Then
                    txtLungCanale2.Text = ""
                    txtDIntCanale2.Text = ""
                    txtSpesCanale2.Text = ""
                    txtDEstCanale2.Text = ""
                    cboOrigineCanale2.SelectedIndex = -1
                    txtCondutCanale2.Text = ""
                    txtTrasmCanale2.Text = ""
                End If
                grdNumCanali.RowDefinitions(2).Height = GridLength.Auto
                ' Lowering the count only hides the rows; their values are kept until the row is
                ' shown again and cleared by the check above.
                grdNumCanali.RowDefinitions(3).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(4).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(5).Height = New GridLength(0)
            Case 3
                grdNumCanali.RowDefinitions(2).Height = GridLength.Auto
                ' Only the row that matches newNum is checked and cleared; the rows before it are
                ' simply forced visible.
                If grdNumCanali.RowDefinitions(3).Height = New GridLength(0) Then
                    txtLungCanale3.Text = ""
                    txtDIntCanale3.Text = ""
                    txtSpesCanale3.Text = ""
                    txtDEstCanale3.Text = ""
                    cboOrigineCanale3.SelectedIndex = -1
                    txtCondutCanale3.Text = ""
                    txtTrasmCanale3.Text = ""
                End If
                grdNumCanali.RowDefinitions(3).Height = GridLength.Auto
                grdNumCanali.RowDefinitions(4).Height = New GridLength(0)
                grdNumCanali.RowDefinitions(5).Height = New GridLength(0)
            Case 4
                grdNumCanali.RowDefinitions(2).Height = GridLength.Auto
                grdNumCanali.RowDefinitions(3).Height = GridLength.Auto
                If grdNumCanali.RowDefinitions(4).Height = New GridLength(0) Then
                    txtLungCanale4.Text = ""
                    txtDIntCanale4.Text = ""
                    txtSpesCanale4.Text = ""
                    txtDEstCanale4.Text = ""
                    cboOrigineCanale4.SelectedIndex = -1
                    txtCondutCanale4.Text = ""
                    txtTrasmCanale4.Text = ""
                End If
                grdNumCanali.RowDefinitions(4).Height = GridLength.Auto
                grdNumCanali.RowDefinitions(5).Height = New GridLength(0)
            Case 5
                grdNumCanali.RowDefinitions(2).Height = GridLength.Auto
                grdNumCanali.RowDefinitions(3).Height = GridLength.Auto
                grdNumCanali.RowDefinitions(4).Height = GridLength.Auto
                If grdNumCanali.RowDefinitions(5).Height = New GridLength(0) Then
                    txtLungCanale5.Text = ""
                    txtDIntCanale5.Text = ""
                    txtSpesCanale5.Text = ""
                    txtDEstCanale5.Text = ""
                    cboOrigineCanale5.SelectedIndex = -1
                    txtCondutCanale5.Text = ""
                    txtTrasmCanale5.Text = ""
                End If
                grdNumCanali.RowDefinitions(5).Height = GridLength.Auto
        End Select

    End Sub

    ''' <summary>
    ''' Looks up the distribution efficiency from network type and floor count and writes it, with
    ''' three decimals, into txtRendimentoProspetto; for example, type index 0 with floor index 2
    ''' ("3") gives "0.985".
    ''' </summary>
    Private Function rendimentodaProspetto() As Single
        Dim rendimento As Single

        ' If either list has no selection the routine leaves at once and the text field keeps its
        ' previous value.
        If cboTipoRete.SelectedIndex = -1 Then Exit Function
        If cboNumPiani.SelectedIndex = -1 Then Exit Function

        Select Case cboTipoRete.SelectedIndex

            Case 0 'ad anello nel piano terreno e montanti verticali
                Select Case cboNumPiani.SelectedIndex
                    Case 0 ' 1 piano
                        rendimento = 0.975
                    Case 1
                        rendimento = 0.98
                    Case 2
                        rendimento = 0.985
                    Case 3
                        rendimento = 0.99
                    Case 4
                        rendimento = 0.99
                    Case 5
                        rendimento = 0.99
                End Select


            ' For the horizontal-per-floor network, one to three floors share 0.98, and four or
            ' more share 0.99.
            Case 1 'a distribuzione orizzontale di piano
                Select Case cboNumPiani.SelectedIndex
                    Case 0 ' 1 piano
                        rendimento = 0.98
                    Case 1
                        rendimento = 0.98
                    Case 2
                        rendimento = 0.98
                    Case 3
                        rendimento = 0.99
                    Case 4
                        rendimento = 0.99
                    Case 5
                        rendimento = 0.99
                End Select

        End Select
        txtRendimentoProspetto.Text = rendimento.ToString("N03")
    End Function

    ''' <summary>
    ''' Computes the value as PI divided by (ln(dEst/dInt)/(2*conduttivita) + rse/dEst), with the
    ''' diameters in metres; zero conductivity or a zero diameter returns 0.
    ''' </summary>
    Private Function CalcoloTrasmittanzaEstivo(conduttivita As Single, dEst As Single, dInt As Single, rse As Single) As Single
        Dim ric As Single = 0      ' W/m2k
        Dim sommatoria As Single


        ' The diameters are divided by 1000, so they arrive in millimetres; for example, 100 and
        ' 50 become 0.1 and 0.05 m.
        dEst = dEst / 1000
        dInt = dInt / 1000

        If conduttivita = 0 Then Return ric

        If dInt = 0 Then Return ric

        If dEst = 0 Then Return ric

        If conduttivita <> 0 Then sommatoria = 1.0F / (2 * conduttivita)
        ' The log term uses the outer-to-inner diameter ratio; with conductivity 0.04 it gives
        ' 12.5 * ln(2), about 8.664.
        If dInt <> 0 Then sommatoria *= Math.Log(dEst / dInt)

        ' devo tener conto anche della resistenza liminare rse sulla superficie esterna del tubo
        If dEst <> 0 Then sommatoria += rse / dEst
        If sommatoria = 0 Then Return ric

        ' Continuing the example with rse 0.13: 8.664 + 0.13/0.1 = 9.964, and PI/9.964 gives about
        ' 0.315.
        If sommatoria <> 0 Then ric = Math.PI / sommatoria
        Return ric

    End Function

    ''' <summary>
    ''' Recomputes all five channel rows, hidden ones included, from the text fields, and writes
    ''' each result back with three decimals.
    ''' </summary>
    Private Sub RicalcolaGrigliaTrasmittanza()
        Dim rse As Single

        ' Surface resistance follows the environment index: 0 and 1 (and no selection, -1) use
        ' 0.13, and the outdoor indexes 2 and 3 use 0.04.
        If cboAmbiente.SelectedIndex < 2 Then rse = 0.13 ' ambiente "interno" oppure "non climatizzato"
        If cboAmbiente.SelectedIndex >= 2 Then rse = 0.04 ' ambiente "esterno"

        txtTrasmCanale1.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale1.Text), LoadNum(txtDEstCanale1.Text), LoadNum(txtDIntCanale1.Text), rse).ToString("N03")
        txtTrasmCanale2.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale2.Text), LoadNum(txtDEstCanale2.Text), LoadNum(txtDIntCanale2.Text), rse).ToString("N03")
        txtTrasmCanale3.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale3.Text), LoadNum(txtDEstCanale3.Text), LoadNum(txtDIntCanale3.Text), rse).ToString("N03")
        txtTrasmCanale4.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale4.Text), LoadNum(txtDEstCanale4.Text), LoadNum(txtDIntCanale4.Text), rse).ToString("N03")
        txtTrasmCanale5.Text = CalcoloTrasmittanzaEstivo(LoadNum(txtCondutCanale5.Text), LoadNum(txtDEstCanale5.Text), LoadNum(txtDIntCanale5.Text), rse).ToString("N03")
    End Sub


#End Region

#Region "Gestione Lista"

    ''' <summary>
    ''' Reloads the bound lists from the shared xmlDistribuz node; when that node is missing or has
    ''' no children, the lists keep whatever they showed before.
    ''' </summary>
    Private Sub leggiDistribuzioni()

        If Not xmlDistribuz Is Nothing Then
            If xmlDistribuz.NumChildren = 0 Then ' non è ancora caricato il file xml,oppure la lista è vuota
                Exit Sub
            End If
            ' Both loaders rebuild their own list objects, and the list boxes are then pointed at
            ' those new instances.
            CaricaAria()
            CaricaAcqua()
            lstAria.ItemsSource = listDistrAria
            lstAcqua.ItemsSource = listDistrAcqua
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the air list from scratch, keeping only the children whose Tipo_Distribuzione code
    ''' is 1.
    ''' </summary>
    Private Sub CaricaAria()
        Dim xnTmp As Chilkat.Xml
        Dim ed0 As cDistribuzioneC
        ' The list box is detached before the list is replaced; the new List instance is attached
        ' again at the end, since a plain List does not tell the control about added items.
        lstAria.ItemsSource = Nothing
        listDistrAria = New List(Of cDistribuzioneC)
        xnTmp = xmlDistribuz.FirstChild
        ' Walks the direct children through NextSibling until it returns Nothing; the loop
        ' variable is reused for each node.
        Do Until xnTmp Is Nothing
            ed0 = New cDistribuzioneC
            If LoadNum(XMLValueFromPath(xnTmp, "Tipo_Distribuzione|Codice")) = 1 Then
                ' As in leggiXmlLst, a missing guid is created and written back into the node, so
                ' each entry keeps the same identifier across reloads.
                If xnTmp.GetAttrValue("guid") Is Nothing Then
                    ed0.Guid = common.getGUID()
                    xnTmp.AddAttribute("guid", ed0.Guid)
                Else
                    ed0.Guid = xnTmp.GetAttrValue("guid")
                End If
                ed0.Descrizione = xnTmp.GetChildContent("Descrizione")
                ed0.Distribuzione = XMLValueFromPath(xnTmp, "Tipo_Distribuzione|Descrizione")
                ed0.Metodo = XMLValueFromPath(xnTmp, "Metodo_Di_Calcolo|Descrizione")
                '''' inizio modifica ''' 06/02/2018
                '''' Calcolo_Analitico|Appendice_A|Lunghezza_Elementi
                If Not LoadNum(XMLValueFromPath(xnTmp, "Tipo_Distribuzione|Codice")) = 2 Then
                    ' For these nodes the length always comes from Lunghezza_Totale, read through
                    ' LoadNum so it is shown as a number.
                    ed0.Lunghezza = LoadNum(XMLValueFromPath(xnTmp, "Lunghezza_Totale")).ToString
                End If
                '''' fine modifica ''' 06/02/2018
                listDistrAria.Add(ed0)
            End If
            xnTmp = xnTmp.NextSibling
        Loop
        lstAria.ItemsSource = listDistrAria
        xnTmp = Nothing
    End Sub

#End Region

End Class
