Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows.Controls.Primitives
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports scm = System.ComponentModel
Imports Xceed.Wpf.Toolkit
Imports Chilkat
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucRisultati
    Inherits System.Windows.Controls.UserControl

    Public bFabbricato As Boolean
    Public bImpianto As Boolean
    Public bRisc As Boolean
    Public bAcs As Boolean
    Public bRaff As Boolean
    Public bEnEl As Boolean
    Public bEnPr As Boolean

    ''' <summary>
    ''' 0 selects building-level loading in Loaded; any other value selects zone-level loading.
    ''' </summary>
    Public tipoSel As Integer
    Public umSel As Integer

    ''' <summary>
    ''' Loaded skips data loading when both ids are empty.
    ''' </summary>
    Public guidEdif As String = ""
    Public guidZona As String = ""

    Private xmlRisultati As Chilkat.Xml = New Chilkat.Xml()
    ''' <summary>
    ''' True while the panel is loading. tabRisult_SelectionChanged reads it to ignore selection
    ''' changes that loading causes, so those changes are not stored as the user's choice.
    ''' </summary>
    Private bCarica As Boolean = True

    Public Sub New()

        ' Chiamata richiesta dalla finestra di progettazione
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

    Private Sub ucRisultati_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        bCarica = True
        ' Results load only when a building or zone id is set; with both empty the method goes
        ' straight to restoring the remembered tab.
        If guidEdif <> "" Or guidZona <> "" Then

            ' The project XML must be present, but the results are read from xmlResP. A missing
            ' xmlResP skips loading without error.
            If mFunctionXml.xmlPrj IsNot Nothing Then

                ' This replaces the instance created at construction, so the panel reads the
                ' shared results document.
                xmlRisultati = mFunctionXml.xmlResP

                If xmlRisultati IsNot Nothing Then

                    ' A tipoSel of 0 uses the building path, where only bImpianto shows results.
                    ' Any other value uses the zone path.
                    If tipoSel = 0 Then

                        ' The flags are tested in a fixed order: heating, hot water, cooling,
                        ' on-site electricity, primary energy. Only the first one set is loaded.
                        If bImpianto Then

                            If bRisc Then

                                ' Case 0 is loaded in every edition. Cases 1 and 2 are loaded only
                                ' in the professional edition; otherwise their tabs are collapsed.
                                caricaDatiRiscaldamentoEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiRiscaldamentoEdificio(1)
                                    caricaDatiRiscaldamentoEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bAcs Then

                                caricaDatiACSEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiACSEdificio(1)
                                    caricaDatiACSEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bRaff Then

                                caricaDatiRaffrescamentoEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiRaffrescamentoEdificio(1)
                                    caricaDatiRaffrescamentoEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bEnEl Then

                                caricaDatiElettricaOnSiteEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiElettricaOnSiteEdificio(1)
                                    caricaDatiElettricaOnSiteEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bEnPr Then

                                caricaDatiEnergiaPrimariaEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiEnergiaPrimariaEdificio(1)
                                    caricaDatiEnergiaPrimariaEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            End If

                            ' The tab control is shown even when no energy flag is set, leaving
                            ' the grids as they were.
                            tabRisult.Visibility = Windows.Visibility.Visible

                        Else

                            tabRisult.Visibility = Windows.Visibility.Collapsed

                        End If

                    Else

                        ' The zone loaders cover only heating, hot water and cooling. On-site
                        ' electricity and primary energy are available here only through
                        ' bImpianto, using the building loaders.
                        If bFabbricato Then

                            If bRisc Then

                                caricaDatiRiscaldamentoZona(0)

                                If regularPROVersion Then

                                    caricaDatiRiscaldamentoZona(1)
                                    caricaDatiRiscaldamentoZona(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bAcs Then

                                caricaDatiACSZona(0)

                                If regularPROVersion Then

                                    caricaDatiACSZona(1)
                                    caricaDatiACSZona(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If


                            ElseIf bRaff Then

                                caricaDatiRaffrescamentoZona(0)

                                If regularPROVersion Then

                                    caricaDatiRaffrescamentoZona(1)
                                    caricaDatiRaffrescamentoZona(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            End If

                            tabRisult.Visibility = Windows.Visibility.Visible

                        ElseIf bImpianto Then

                            If bRisc Then

                                caricaDatiRiscaldamentoEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiRiscaldamentoEdificio(1)
                                    caricaDatiRiscaldamentoEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bAcs Then

                                caricaDatiACSEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiACSEdificio(1)
                                    caricaDatiACSEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bRaff Then

                                caricaDatiRaffrescamentoEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiRaffrescamentoEdificio(1)
                                    caricaDatiRaffrescamentoEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bEnEl Then

                                caricaDatiElettricaOnSiteEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiElettricaOnSiteEdificio(1)
                                    caricaDatiElettricaOnSiteEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            ElseIf bEnPr Then

                                caricaDatiEnergiaPrimariaEdificio(0)

                                If regularPROVersion Then

                                    caricaDatiEnergiaPrimariaEdificio(1)
                                    caricaDatiEnergiaPrimariaEdificio(2)

                                Else

                                    tabRisultRifer.Visibility = Windows.Visibility.Collapsed
                                    tabRisultStand.Visibility = Windows.Visibility.Collapsed

                                End If

                            End If

                            tabRisult.Visibility = Windows.Visibility.Visible

                        End If

                    End If

                    ' Each grid gets its own factory. The factories are assigned only when results
                    ' were available.
                    grdReale.CellFactory = New RowSubscriptCellFactory()
                    grdRif.CellFactory = New RowSubscriptCellFactory()
                    grdRifStandard.CellFactory = New RowSubscriptCellFactory()

                End If

            End If

        End If

        ' Restores the last tab the user picked, even when no data was loaded. bCarica is still
        ' True here, so the SelectionChanged raised by this assignment does not write back into
        ' risultTabSel.
        tabRisult.SelectedIndex = risultTabSel
        ' From here on, tab changes are user actions and get remembered.
        bCarica = False

    End Sub

    Private Sub tabRisult_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabRisult.SelectionChanged

        ' Skips changes made during Loaded, such as populating the grids and restoring
        ' SelectedIndex. Without this check the stored tab could be reset before the user touches
        ' it.
        If Not bCarica Then

            risultTabSel = tabRisult.SelectedIndex

        End If

    End Sub

    Private Sub grdReale_Loaded(sender As Object, e As RoutedEventArgs) Handles grdReale.Loaded

        ' Runs when the grid loads, after its columns exist, so header row 0 is present to resize.
        ' The same 30-unit height is applied to all three grids to keep them aligned.
        grdReale.ColumnHeaders.Rows(0).Height = 30

    End Sub

    Private Sub grdReale_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdReale.SelectionChanging

    End Sub

    Private Sub grdRif_Loaded(sender As Object, e As RoutedEventArgs) Handles grdRif.Loaded

        grdRif.ColumnHeaders.Rows(0).Height = 30

    End Sub

    Private Sub grdRif_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdRif.SelectionChanging

    End Sub

    Private Sub grdRifStandard_Loaded(sender As Object, e As RoutedEventArgs) Handles grdRifStandard.Loaded

        grdRifStandard.ColumnHeaders.Rows(0).Height = 30

    End Sub

    Private Sub grdRifStandard_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdRifStandard.SelectionChanging

    End Sub

End Class
