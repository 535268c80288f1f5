' Wires the ribbon buttons of the main window to the project area, `gridProgetto`. Each handler
' either swaps the page shown there or forwards a command to the page already shown. A swap clears
' the grid, adds one new user control, stores it in `uc` and sets the caption. A command handler
' checks the type of `gridProgetto.Children(0)` or `uc` and then calls `Salva`, `Azzera`,
' `Stampa`, `Esporta` and similar members on `uc`. The page handlers also record which result or
' output page is active in `tipoFiglioRisultati` and `tipoFiglioElaborati`. The print button reads
' `tipoFiglioRisultati` later, so the page button must run before it. `Option Compare Text` makes
' `=`, `<>` and `Like` comparisons on strings in this file ignore case.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports MahApps.Metro.Dialogs
Imports MaterialDesignThemes.Wpf
Imports IXDEZA.mAltro
Imports IXDEZA.mEsporta
Imports IXDEZA.mTema
Imports IXDEZA.mXml
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Global.Fluent.RibbonWindow

#Region "Dichiarazione variabili"

#End Region

#Region "RIBBON 1 - GESTIONE PROGETTO"
    ''' <summary>
    ''' ha lo scopo di azzerare i dati relativi al fabbricato senza agire sugli impianti
    ''' </summary>
    Private Sub btnAzzeraDatiFabbricato_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraDatiFabbricato.Click
        ' With no page loaded there is nothing to reset, so the handler stops before the
        ' confirmation dialog and before any call on `uc`.
        If uc Is Nothing Then
            Exit Sub
        End If

        'richiesta di conferma
        Dim msg As MsgBoxResult
        ' Any answer other than Ok aborts, including Cancel or closing the box, so the page is
        ' cleared only on an explicit confirmation.
        msg = MsgBox("Questa funzione azzera i dati della pagina corrente. Vuoi proseguire?",
                              MsgBoxStyle.OkCancel)
        If msg <> MsgBoxResult.Ok Then
            Exit Sub
        End If

        'pulizia ed azzeramento user control corrente
        Dim a = gridProgetto.Children(0)
        ' The check runs on the control actually placed in the grid, not on `uc`, so the reset
        ' runs only while the building page is on screen. `Children(0)` expects the grid to hold
        ' at least one child; indexing an empty `UIElementCollection` throws.
        If TypeOf a Is ucMainFabbricato Then
            uc.Azzera()
        End If

        ' The project is flagged as modified once the user confirms, whether or not the type check
        ' let `Azzera` run.
        gChanged = True
    End Sub
#End Region

#Region "RIBBON 3 - DATI IMPIANTO"
    ''' <summary>
    ''' Every button of the installation tab follows this shape: if the installation page is loaded,
    ''' a fixed code string goes to `caricaUcFiglio`, which loads the matching sub-page. On any
    ''' other page the click does nothing. Each button passes its own distinct code, so a new button
    ''' needs only a new handler with a new code.
    ''' </summary>
    Private Sub ribTab3GroupRiscButEmissH_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButEmissH.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("EMREH")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButDistrH_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButDistrH.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("DSTRH")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButErogW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButErogW.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("EROGW")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButDistrW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButDistrW.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("DSTRW")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButAccumHW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButAccumHW.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("ACCUHW")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButPrimarioHW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButPrimarioHW.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("PRIMHW")
        End If
    End Sub

    Private Sub ribTab3GroupRiscButGenerHW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRiscButGenerHW.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("GENRHW")
        End If
    End Sub

    ''' <summary>
    ''' The cooling group repeats the same forwarding pattern with its own set of codes.
    ''' </summary>
    Private Sub ribTab3GroupRaffrButEmiss_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButEmiss.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("EMISC")
        End If
    End Sub

    Private Sub ribTab3GroupRaffrButRegola_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButRegola.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("REGOC")
        End If
    End Sub

    Private Sub ribTab3GroupRaffrButDistr_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButDistr.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("DSTRC")
        End If
    End Sub

    Private Sub ribTab3GroupRaffrButAccum_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButAccum.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("ACCUC")
        End If
    End Sub

    Private Sub ribTab3GroupRaffrButPrimario_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButPrimario.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("PRIMC")
        End If
    End Sub

    Private Sub ribTab3GroupRaffrButGener_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRaffrButGener.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("GENRC")
        End If
    End Sub

    ''' <summary>
    ''' The renewable-source buttons forward their codes exactly like the heating and cooling
    ''' groups.
    ''' </summary>
    Private Sub ribTab3GroupRinnoButFotov_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRinnoButFotov.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("FOTOR")
        End If
    End Sub

    Private Sub ribTab3GroupRinnoButTermi_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupRinnoButTermi.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("TERMR")
        End If
    End Sub

    ''' <summary>
    ''' The ventilation buttons use the same check-then-forward pattern.
    ''' </summary>
    Private Sub ribTab3GroupVentilButDistrV_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupVentilButDistrV.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("DSTRV")
        End If
    End Sub

    Private Sub ribTab3GroupVentilButTrattV_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupVentilButTrattV.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("TRATV")
        End If
    End Sub

    ''' <summary>
    ''' The transport-platform button is the last sub-page selector of this tab and behaves like the
    ''' others.
    ''' </summary>
    Private Sub ribTab3GroupTraspButPiattaf_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab3GroupTraspButPiattaf.Click
        If TypeOf uc Is ucMainImpianto Then
            CType(uc, ucMainImpianto).caricaUcFiglio("PIATTAT")
        End If
    End Sub

    ''' <summary>
    ''' Saving needs both a loaded page and `uc.uc1`, the sub-page held inside it. With no sub-page
    ''' loaded, the handler leaves before touching the grid or the modified flag.
    ''' </summary>
    Private Sub btnSalvaPaginaImpianto_Click(sender As Object, e As RoutedEventArgs) Handles btnSalvaPaginaImpianto.Click
        If uc Is Nothing Then
            Exit Sub
        End If
        If uc.uc1 Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainImpianto Then
            uc.Salva()
        End If

        gChanged = True
    End Sub

    ''' <summary>
    ''' Unlike save, apply checks only `uc` and not `uc.uc1`. It also sets `gChanged` whenever a
    ''' page is loaded.
    ''' </summary>
    Private Sub btnApplicaImpianto_Click(sender As Object, e As RoutedEventArgs) Handles btnApplicaImpianto.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainImpianto Then
            uc.Applica()
        End If

        gChanged = True
    End Sub

    ''' <summary>
    ''' This reset of the installation page asks for no confirmation, unlike the building reset, and
    ''' calls `Azzera` straight away when the installation page is shown.
    ''' </summary>
    Private Sub btnAzzeraDatiImpianto_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraDatiImpianto.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainImpianto Then
            uc.Azzera()
        End If

        gChanged = True
    End Sub
#End Region

#Region "RIBBON 4 - RISULTATI"
    'click sul pulsante GESTIONE - CALCOLO DA PULSANTE
    Private Sub ribTab4Group1ButCheck_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4Group1ButCheck.Click
        ' After `eseguiCalcolo` returns, any cursor override is cleared so the default cursor
        ' comes back, whatever cursor the calculation left in place.
        eseguiCalcolo()
        Mouse.OverrideCursor = Nothing
    End Sub

    'click sul pulsante INTERMEDI - ZONE NON CLIMATIZZATE
    Private Sub ribTab4GroupIntermButZoneNoClima_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupIntermButZoneNoClima.Click
        ' Result pages are built only when the shown control is of another type, so a second click
        ' on the same button keeps the existing control and its state. `uc` is cleared before
        ' `GC.Collect` so the old page is no longer referenced from here. `Clear` then `Add`
        ' leaves exactly one child, which the `Children(0)` checks elsewhere rely on.
        Dim ucFiglio As ucRisultZNC
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucRisultZNC) Then
            ucFiglio = New ucRisultZNC
            uc = Nothing : GC.Collect()
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Zone non climatizzate"
        End If
        ' Set outside the `If` so the print handler sees the right value even when the page was
        ' already displayed; 1 selects the first case in the print switch.
        tipoFiglioRisultati = 1
    End Sub

    'click sul pulsante INTERMEDI - VMC
    Private Sub ribTab4GroupIntermButVMC_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupIntermButVMC.Click
        Dim ucFiglio As ucRisultVMC
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucRisultVMC) Then
            ucFiglio = New ucRisultVMC
            uc = Nothing : GC.Collect()
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Riepilogo VMC"
        End If
        ' 2 is read by the print handler to cast `uc` to the VMC summary control.
        tipoFiglioRisultati = 2
    End Sub

    'click sul pulsante INTERMEDI - MILLESIMI
    Private Sub ribTab4GroupIntermButMillesimi_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupIntermButMillesimi.Click
        Dim ucFiglio As ucRisultMillesimi
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucRisultMillesimi) Then
            ucFiglio = New ucRisultMillesimi
            uc = Nothing : GC.Collect()
            ' The installation XML is handed over before the control enters the grid, so the data
            ' is already assigned when the control is added to the visual tree.
            ucFiglio.xmlEdifici = xmlImpianto
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Quote millesimali"
        End If
        ' 3 maps this page to the millesimal-quotas branch of the print switch.
        tipoFiglioRisultati = 3
    End Sub

    'click sul pulsante NORMATIVI - RISULTATI
    Private Sub ribTab4GroupRisultButRisult_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupRisultButRisult.Click
        Dim ucFiglio As ucMainRisult
        Dim c = gridProgetto.Children(0)
        ' One `ucMainRisult` serves three buttons, which differ only by `tipoRisultati` (0, 1, 2).
        ' When it is already shown, the control is kept and rebuilt through `inizializza` rather
        ' than recreated. For example, Results then Indicators keeps the same instance, sets
        ' `tipoRisultati` from 0 to 1, re-initialises it, and `tipoFiglioRisultati` moves from 4
        ' to 5.
        If Not (TypeOf c Is ucMainRisult) Then
            ucFiglio = New ucMainRisult
            uc = Nothing : GC.Collect()
            ucFiglio.xmlEdifici = xmlImpianto
            ucFiglio.tipoRisultati = 0
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Edificio/Impianto"
        Else
            ' The reuse branch tests `uc` rather than the grid child. If they differed, the view
            ' would not refresh, yet `tipoFiglioRisultati` would still be updated below.
            If TypeOf uc Is ucMainRisult Then
                Dim u As ucMainRisult = uc
                u.tipoRisultati = 0
                u.inizializza()
            End If
        End If
        ' 4 is one of the three values (4, 5, 6) that the print handler sends to `ucMainRisult`.
        tipoFiglioRisultati = 4
    End Sub

    'click sul pulsante NORMATIVI - 12831
    Private Sub ribTab4GroupRisultBut12831_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupRisultBut12831.Click
        Dim ucFiglio As ucRisult12831
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucRisult12831) Then
            ucFiglio = New ucRisult12831
            uc = Nothing : GC.Collect()
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : UNI EN 12831"
        End If
        ' 7 routes printing to the UNI EN 12831 result control.
        tipoFiglioRisultati = 7
    End Sub

    'click sul pulsante NORMATIVI - CANLOR CARRIER
    Private Sub ribTab4GroupRisultButCarrier_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupRisultButCarrier.Click
        Dim ucFiglio As ucRisultCarrier
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucRisultCarrier) Then
            ucFiglio = New ucRisultCarrier
            uc = Nothing : GC.Collect()
            ' Like the millesimal page, this control receives `xmlImpianto` before it is
            ' displayed; the 12831 and ZNC/VMC pages get no XML here.
            ucFiglio.xmlEdifici = xmlImpianto
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Metodo Carrier E20"
        End If
        ' 8 routes printing to the Carrier result control.
        tipoFiglioRisultati = 8
    End Sub

    'click sul pulsante NORMATIVI - Indicatori Energetici
    Private Sub ribTab4GroupRisultButIndicat_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupRisultButIndicat.Click
        Dim ucFiglio As ucMainRisult
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucMainRisult) Then
            ucFiglio = New ucMainRisult
            uc = Nothing : GC.Collect()
            ucFiglio.xmlEdifici = xmlImpianto
            ucFiglio.tipoRisultati = 1
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Indicatori energetici edificio"
        Else
            If TypeOf uc Is ucMainRisult Then
                Dim u As ucMainRisult = uc
                u.tipoRisultati = 1
                u.inizializza()
            End If
        End If
        ' The indicators view uses `tipoRisultati` 1 inside the control but 5 in
        ' `tipoFiglioRisultati`; the two numbers are independent scales.
        tipoFiglioRisultati = 5
    End Sub

    'click sul pulsante NORMATIVI - Verifiche requisiti minimi
    Private Sub ribTab4GroupRisultButVerifiche_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupRisultButVerifiche.Click
        Dim ucFiglio As ucMainRisult
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucMainRisult) Then
            ucFiglio = New ucMainRisult
            uc = Nothing : GC.Collect()
            ucFiglio.xmlEdifici = xmlImpianto
            ucFiglio.tipoRisultati = 2
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Risultati : Verifiche requisiti minimi"
        Else
            If TypeOf uc Is ucMainRisult Then
                Dim u As ucMainRisult = uc
                u.tipoRisultati = 2
                u.inizializza()
            End If
        End If
        ' The minimum-requirements view pairs `tipoRisultati` 2 with `tipoFiglioRisultati` 6.
        tipoFiglioRisultati = 6
    End Sub

    'stampa risultati
    Private Sub ribTab4Group4ButStampa_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4Group4ButStampa.Click
        Try
            ' The stored number chooses the cast, and every case also checks the type of `uc`, so
            ' printing happens only if the last result page is still on screen. For example, open
            ' VMC (value 2), then an archive page: `uc` is no longer `ucRisultVMC`, so case 2 does
            ' nothing. A value outside 1–8 matches no case and the click is silent.
            Select Case tipoFiglioRisultati
                Case 1
                    If TypeOf uc Is ucRisultZNC Then
                        Dim u As ucRisultZNC = uc
                        u.Stampa()
                    End If

                Case 2
                    If TypeOf uc Is ucRisultVMC Then
                        Dim u As ucRisultVMC = uc
                        u.Stampa()
                    End If

                Case 3
                    If TypeOf uc Is ucRisultMillesimi Then
                        Dim u As ucRisultMillesimi = uc
                        u.Stampa()
                    End If

                ' Three values share one control. What gets printed depends on the `tipoRisultati`
                ' last set by the result buttons, not on which of 4, 5 or 6 is stored.
                Case 4, 5, 6
                    If TypeOf uc Is ucMainRisult Then
                        Dim u As ucMainRisult = uc
                        u.Stampa()
                    End If

                Case 7
                    If TypeOf uc Is ucRisult12831 Then
                        Dim u As ucRisult12831 = uc
                        u.Stampa()
                    End If

                Case 8
                    If TypeOf uc Is ucRisultCarrier Then
                        Dim u As ucRisultCarrier = uc
                        u.Stampa()
                    End If
            End Select
        Catch ex As Exception
            ' Any exception thrown while printing is shown as a message box instead of propagating
            ' out of the click handler.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub ribTab4GroupExpButEnergia_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupExpButEnergia.Click

    End Sub

    Private Sub ribTab4GroupExpButRaffresca_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab4GroupExpButRaffresca.Click

    End Sub
#End Region

#Region "RIBBON 5 - ELABORATI"
    Private Sub ribTab5Group1ButAPE_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5Group1ButAPE.Click
        ' The output type is stored first because both branches below copy it into the control's
        ' `tipo`. Value 1 is APE, 2 is AQE and 3 is conventional APE.
        tipoFiglioElaborati = 1

        'visibilità pannelli ribbon : APE
        ribTab5GroupAPE.Visibility = Windows.Visibility.Visible
        ribTab5GroupAPEConv.Visibility = Windows.Visibility.Collapsed
        If regularPROVersion Then
            ribTab5Group2ButCopia.Visibility = Windows.Visibility.Visible
        Else
            ribTab5Group2ButCopia.Visibility = Windows.Visibility.Collapsed
        End If
        ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Visible

        'pulizia ed azzeramento user control corrente
        Dim ucFiglio As ucMainElaborati
        Dim c = gridProgetto.Children(0)
        ' Same swap pattern as the result pages. A new control gets `tipo` before display and its
        ' caption is written to `labGridProgetto` directly. An existing control is re-initialised
        ' with the new `tipo` and its caption is set through `impostaTitolo`.
        If Not (TypeOf c Is ucMainElaborati) Then
            ucFiglio = New ucMainElaborati
            uc = Nothing : GC.Collect()
            ucFiglio.tipo = tipoFiglioElaborati
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Elaborati : APE"
        Else
            If TypeOf uc Is ucMainElaborati Then
                Dim u As ucMainElaborati = uc
                u.tipo = tipoFiglioElaborati
                u.inizializza()
                impostaTitolo("Elaborati : APE")
            End If
        End If
    End Sub

    Private Sub ribTab5Group1ButAQE_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab5Group1ButAQE.Click
        ' For AQE both ribbon groups and the commercial-print button are hidden; copy still
        ' follows `regularPROVersion`.
        tipoFiglioElaborati = 2

        'visibilità pannelli ribbon : AQE
        ribTab5GroupAPE.Visibility = Windows.Visibility.Collapsed
        ribTab5GroupAPEConv.Visibility = Windows.Visibility.Collapsed
        If regularPROVersion Then
            ribTab5Group2ButCopia.Visibility = Windows.Visibility.Visible
        Else
            ribTab5Group2ButCopia.Visibility = Windows.Visibility.Collapsed
        End If
        ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Collapsed

        'pulizia ed azzeramento user control corrente
        Dim ucFiglio As ucMainElaborati
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucMainElaborati) Then
            ucFiglio = New ucMainElaborati
            uc = Nothing : GC.Collect()
            ucFiglio.tipo = tipoFiglioElaborati
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Elaborati : AQE"
        Else
            If TypeOf uc Is ucMainElaborati Then
                Dim u As ucMainElaborati = uc
                u.tipo = tipoFiglioElaborati
                u.inizializza()
                impostaTitolo("Elaborati : AQE")
            End If
        End If
    End Sub

    Private Sub ribTab5Group1ButConv_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ribTab5Group1ButConv.Click
        ' The conventional APE shows only its own group; copy and commercial print are hidden
        ' whatever the version flag.
        tipoFiglioElaborati = 3

        'visibilità pannelli ribbon : APE CONVENZIONALE
        ribTab5GroupAPE.Visibility = Windows.Visibility.Collapsed
        ribTab5GroupAPEConv.Visibility = Windows.Visibility.Visible
        ribTab5Group2ButCopia.Visibility = Windows.Visibility.Collapsed
        ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Collapsed

        'pulizia ed azzeramento user control corrente
        Dim ucFiglio As ucMainElaborati
        Dim c = gridProgetto.Children(0)
        If Not (TypeOf c Is ucMainElaborati) Then
            ucFiglio = New ucMainElaborati
            uc = Nothing : GC.Collect()
            ucFiglio.tipo = tipoFiglioElaborati
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucFiglio)
            uc = ucFiglio
            labGridProgetto.Content = "Elaborati : APE Convenzionale"
        Else
            If TypeOf uc Is ucMainElaborati Then
                Dim u As ucMainElaborati = uc
                u.tipo = tipoFiglioElaborati
                u.inizializza()
                impostaTitolo("Elaborati : APE Convenzionale")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copy is forwarded only while the output page is the grid's child; on any other page the
    ''' button has no effect.
    ''' </summary>
    Private Sub ribTab5Group2ButCopia_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5Group2ButCopia.Click
        If uc Is Nothing Then
            Exit Sub
        End If
        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Copia()
        End If
    End Sub

    ''' <summary>
    ''' Re-initialises the output page with the current `tipoFiglioElaborati`, so it re-reads data
    ''' for whichever of APE, AQE or conventional was last chosen.
    ''' </summary>
    Private Sub ribTab5Group2ButAggiorna_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5Group2ButAggiorna.Click
        If TypeOf uc Is ucMainElaborati Then
            Dim u As ucMainElaborati = uc
            u.tipo = tipoFiglioElaborati
            u.inizializza()
        End If
    End Sub

    ''' <summary>
    ''' The plain print passes 0; the commercial print below passes 1 to the same `Stampa` on the
    ''' output page.
    ''' </summary>
    Private Sub ribTab5Group2ButStampa_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5Group2ButStampa.Click
        If uc Is Nothing Then
            Exit Sub
        End If
        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Stampa(0)
        End If
    End Sub

    ''' <summary>
    ''' The argument 1 selects the commercial print; its button is made visible only in APE mode.
    ''' </summary>
    Private Sub ribTab5Group2ButStampaComm_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5Group2ButStampaComm.Click
        If uc Is Nothing Then
            Exit Sub
        End If
        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Stampa(1)
        End If
    End Sub

    Private Sub ribTab5GroupApeButDati_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5GroupApeButDati.Click
        ' The APE data window is modal: `ShowDialog` blocks until it closes and returns its
        ' `DialogResult` as a nullable Boolean.
        Dim wnd As New wndDatiAPE
        Dim Result = wnd.ShowDialog
        Select Case Result
            Case True

        End Select
    End Sub

    ''' <summary>
    ''' Export with `False`; the hash export below calls the same method with `True`.
    ''' </summary>
    Private Sub ribTab5GroupApeButEsporta_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5GroupApeButEsporta.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Esporta(False)
        End If
    End Sub

    ''' <summary>
    ''' Passing `True` asks `Esporta` for the hash variant of the export.
    ''' </summary>
    Private Sub ribTab5GroupApeButExpHash_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5GroupApeButExpHash.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Esporta(True)
        End If
    End Sub

    ''' <summary>
    ''' The conventional export uses the same call as the standard APE export. The control's `tipo`
    ''' (3 here) is the only thing that tells them apart.
    ''' </summary>
    Private Sub ribTab5GroupApeConvButEsporta_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5GroupApeConvButEsporta.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Esporta(False)
        End If
    End Sub

    ''' <summary>
    ''' Forwards the guide request to the output page; nothing happens when another page is loaded.
    ''' </summary>
    Private Sub ribTab5GroupApeConvButGuida_Click(sender As Object, e As RoutedEventArgs) Handles ribTab5GroupApeConvButGuida.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim c = gridProgetto.Children(0)
        If TypeOf c Is ucMainElaborati Then
            uc.Guida()
        End If
    End Sub

    ''' <summary>
    ''' Save, restore and delete on the output page all follow one shape: guard on `uc`, act only
    ''' when the output page is in the grid, then mark the project modified.
    ''' </summary>
    Private Sub btnSalvaPaginaElaborati_Click(sender As Object, e As RoutedEventArgs) Handles btnSalvaPaginaElaborati.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainElaborati Then
            uc.Salva()
        End If

        gChanged = True
    End Sub

    ''' <summary>
    ''' Restore also sets `gChanged`, even though it puts back earlier page data.
    ''' </summary>
    Private Sub btnRipristinaPaginaElaborati_Click(sender As Object, e As RoutedEventArgs) Handles btnRipristinaPaginaElaborati.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainElaborati Then
            uc.Ripristina()
        End If

        gChanged = True
    End Sub

    ''' <summary>
    ''' Delete marks the project modified whether or not the output page was the current child.
    ''' </summary>
    Private Sub btnEliminaPaginaElaborati_Click(sender As Object, e As RoutedEventArgs) Handles btnEliminaPaginaElaborati.Click
        If uc Is Nothing Then
            Exit Sub
        End If

        Dim a = gridProgetto.Children(0)
        If TypeOf a Is ucMainElaborati Then
            uc.Elimina()
        End If

        gChanged = True
    End Sub
#End Region

#Region "RIBBON 6 - ARCHIVI"

    Private Sub ribTab6GroupBaseButMateriali_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupBaseButMateriali.Click
        Dim ucFiglio As ucArchiviMateriali

        ' The archive button panel is hidden on every archive navigation, including clicks that
        ' keep the current page.
        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina materiali è attiva
        If Not TypeOf uc Is ucArchiviMateriali Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina materiali
            ucFiglio = New ucArchiviMateriali
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Materiali"
            Exit Sub
        End If

        'la pagina materiali è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 1 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina materiali
            ucFiglio = New ucArchiviMateriali
            ucFiglio.tipoArchivi = 1
            ' Subscribes the panel refresh to this page's `AggiornaPannello` event, so the handler
            ' runs when the page raises it.
            AddHandler ucFiglio.AggiornaPannello, AddressOf AggiornaPannelloDaArchivio

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Materiali"
        End If
    End Sub

    Private Sub AggiornaPannelloDaArchivio()
        ' A new collection is filled with the current contents of `mAltro.matUte` each time the
        ' event fires, and `iniziaGrdMat` then redraws the materials grid from it. Later changes
        ' to `matUte` appear only at the next event.
        Me.lstMatUtente = New ObservableCollection(Of CMat)(mAltro.matUte)
        iniziaGrdMat()
    End Sub

    Private Sub ribTab6GroupBaseButVettori_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupBaseButVettori.Click
        Dim ucFiglio As ucArchiviVettori

        ' Energy-carrier pages use the same two-stage check as materials, with `tipoArchivi` 1 for
        ' the base archive and no refresh event attached.
        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina vettori è attiva
        If Not TypeOf uc Is ucArchiviVettori Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina vettori
            ucFiglio = New ucArchiviVettori
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Vettori Energetici"
            Exit Sub
        End If

        'la pagina vettori è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 1 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina vettori
            ucFiglio = New ucArchiviVettori
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Vettori Energetici"
        End If
    End Sub

    ''' <summary>
    ''' Generator archive navigation follows the same pattern: rebuild on a different page type, or
    ''' on the same type at a level other than 1.
    ''' </summary>
    Private Sub ribTab6GroupBaseButGeneratori_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupBaseButGeneratori.Click
        Dim ucFiglio As ucArchiviGeneratori

        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina generatori è attiva
        If Not TypeOf uc Is ucArchiviGeneratori Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina generatori
            ucFiglio = New ucArchiviGeneratori
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Generatori"
            Exit Sub
        End If

        'la pagina generatori è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 1 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina generatori
            ucFiglio = New ucArchiviGeneratori
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Generatori"
        End If
    End Sub

    ''' <summary>
    ''' Component archive navigation repeats the pattern at base level 1.
    ''' </summary>
    Private Sub ribTab6GroupBaseButComponenti_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupBaseButComponenti.Click
        Dim ucFiglio As ucArchiviComponenti

        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina componenti è attiva
        If Not TypeOf uc Is ucArchiviComponenti Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina componenti
            ucFiglio = New ucArchiviComponenti
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Componenti"
            Exit Sub
        End If

        'la pagina componenti è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 1 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina componenti
            ucFiglio = New ucArchiviComponenti
            ucFiglio.tipoArchivi = 1

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Base : Componenti"
        End If
    End Sub

    Private Sub ribTab6GroupUtenteButMateriali_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupUtenteButMateriali.Click
        Dim ucFiglio As ucArchiviMateriali

        ' The user-level materials page uses `tipoArchivi` 2 and subscribes to `AggiornaPannello`
        ' in both branches, so edits to the user archive always refresh the materials panel.
        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina materiali è attiva
        If Not TypeOf uc Is ucArchiviMateriali Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina materiali
            ucFiglio = New ucArchiviMateriali
            ucFiglio.tipoArchivi = 2
            AddHandler ucFiglio.AggiornaPannello, AddressOf AggiornaPannelloDaArchivio

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Utente : Materiali"
            Exit Sub
        End If

        'la pagina materiali è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 2 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina materiali
            ucFiglio = New ucArchiviMateriali
            ucFiglio.tipoArchivi = 2
            AddHandler ucFiglio.AggiornaPannello, AddressOf AggiornaPannelloDaArchivio

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Utente : Materiali"
        End If
    End Sub

    Private Sub ribTab6GroupUtenteButVettori_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupUtenteButVettori.Click
        ' User energy carriers mirror the base handler with `tipoArchivi` 2. Switching from the
        ' base page keeps the control type but forces a rebuild because 1 <> 2.
        Dim ucFiglio As ucArchiviVettori

        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        'controllo se la pagina vettori è attiva
        If Not TypeOf uc Is ucArchiviVettori Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina vettori
            ucFiglio = New ucArchiviVettori
            ucFiglio.tipoArchivi = 2

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Utente : Vettori Energetici"
            Exit Sub
        End If

        'la pagina vettori è attiva - controllo che sia nel corretto livello gerarchico
        If uc.tipoArchivi <> 2 Then
            uc = Nothing : GC.Collect()

            'imposta parametri pagina vettori
            ucFiglio = New ucArchiviVettori
            ucFiglio.tipoArchivi = 2

            'azzeramento griglia
            gridProgetto.Children.Clear()

            'visualizza la pagina
            gridProgetto.Children.Add(ucFiglio)

            'salva
            uc = ucFiglio

            labGridProgetto.Content = "Archivi Utente : Vettori Energetici"
        End If
    End Sub

#End Region

#Region "RIBBON7 - IMPOSTAZIONI"

#End Region
End Class
