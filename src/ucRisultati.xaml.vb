' Shows the energy results of one building system or zone in three FlexGrid tabs: real
' calculation, reference building and standard reference building. Callers set the flags, tipoSel
' and the guids before the control loads; the Loaded handler then runs one loader, chosen by the
' first true service flag, once for each grid it fills. Each loader calls grigliaRisultati first,
' which repoints the shared xmlRisultati, then appends monthly rows through rigaMesi while a row
' counter passed by reference numbers them. The reference tabs are filled only under
' regularPROVersion and are collapsed otherwise. Option Compare Text makes the string comparisons
' here case-insensitive.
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

    ''' <summary>
    ''' With tipoSel not 0, bFabbricato selects the zone loaders and takes precedence over
    ''' bImpianto; with tipoSel 0 only bImpianto is looked at.
    ''' </summary>
    Public bFabbricato As Boolean
    Public bImpianto As Boolean
    ''' <summary>
    ''' Within each branch the first true flag in the order bRisc, bAcs, bRaff, bEnEl, bEnPr decides
    ''' the single loader that runs, so setting several shows only the first.
    ''' </summary>
    Public bRisc As Boolean
    Public bAcs As Boolean
    Public bRaff As Boolean
    Public bEnEl As Boolean
    Public bEnPr As Boolean

    ''' <summary>
    ''' 0 loads the whole system (the Impianto node, or the Edificio node of the standard
    ''' calculation); any other value loads the Zona matching guidZona and enables the bFabbricato
    ''' branch in the Loaded handler.
    ''' </summary>
    Public tipoSel As Integer
    Public umSel As Integer

    ''' <summary>
    ''' Read only when Loaded runs, so both must be set before the control is shown; guidEdif
    ''' matches the Edificio id attribute and guidZona the Zona guid attribute.
    ''' </summary>
    Public guidEdif As String = ""
    Public guidZona As String = ""

    ''' <summary>
    ''' Loaded sets it to xmlResP, and every loader call repoints it to the root of the grid it
    ''' fills; nodoEdificio and nodoRiferimentoStandard read from wherever it points at that moment.
    ''' </summary>
    Private xmlRisultati As Chilkat.Xml = New Chilkat.Xml()
    ''' <summary>
    ''' True while Loaded runs, so the SelectionChanged raised by restoring the tab index is not
    ''' written back into risultTabSel.
    ''' </summary>
    Private bCarica As Boolean = True

    Public Sub New()

        ' Chiamata richiesta dalla finestra di progettazione
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

    Private Sub ucRisultati_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        bCarica = True
        ' Nothing is loaded unless at least one guid was set, but the tab index is still restored
        ' below.
        If guidEdif <> "" Or guidZona <> "" Then

            ' Only the project document is checked here; the results come from xmlResP, which is
            ' checked next.
            If mFunctionXml.xmlPrj IsNot Nothing Then

                xmlRisultati = mFunctionXml.xmlResP

                If xmlRisultati IsNot Nothing Then

                    ' For the whole system only bImpianto is considered; without it the entire tab
                    ' control is hidden.
                    If tipoSel = 0 Then

                        If bImpianto Then

                            If bRisc Then

                                ' Real results first; grids 1 and 2 are filled only when
                                ' regularPROVersion is set, otherwise their tabs are hidden. Every
                                ' service below follows the same pattern.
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

                                ' The electricity and primary energy loaders have no separate
                                ' standard-reference path, so grid 2 reads the same Edifici layout
                                ' under Edificio_Riferimento_Standard.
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

                            ' Shown even when no service flag matched, which leaves the grids
                            ' empty.
                            tabRisult.Visibility = Windows.Visibility.Visible

                        Else

                            tabRisult.Visibility = Windows.Visibility.Collapsed

                        End If

                    Else

                        ' The zone loaders cover only heating, hot water and cooling; with bEnEl
                        ' or bEnPr here nothing is loaded, but the tabs are still made visible.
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

                            ' Same building loaders as above, but because tipoSel is not 0,
                            ' nodoEdificio picks the Zona child of guidZona instead of Impianto.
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

                    ' Each grid gets its own RowSubscriptCellFactory instance, assigned after the
                    ' rows are added; the symbol column holds the <sub> markup written by the
                    ' loaders.
                    grdReale.CellFactory = New RowSubscriptCellFactory()
                    grdRif.CellFactory = New RowSubscriptCellFactory()
                    grdRifStandard.CellFactory = New RowSubscriptCellFactory()

                End If

            End If

        End If

        ' Restores the tab last chosen by the user while bCarica is still True, so the handler
        ' below ignores this change; bCarica is cleared only afterwards.
        tabRisult.SelectedIndex = risultTabSel
        bCarica = False

    End Sub

    Private Sub tabRisult_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabRisult.SelectionChanged

        If Not bCarica Then

            ' Only user-driven changes reach this line, and the stored index is what the next
            ' Loaded restores.
            risultTabSel = tabRisult.SelectedIndex

        End If

    End Sub

    Private Sub grdReale_Loaded(sender As Object, e As RoutedEventArgs) Handles grdReale.Loaded

        ' Sets the single column-header row to 30 each time this grid loads; grdRif and
        ' grdRifStandard do the same below.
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

#Region "Impianto"

    ' The building loaders fill the grid chosen by tipoRisult (0 grdReale from Calcolo_11300, 1 grdRif
    ' from Edificio_Riferimento, 2 grdRifStandard from Edificio_Riferimento_Standard) with the same
    ' columns as the zone loaders: 0 row number, 1 description, 2 symbol with <sub> markup, 3 unit,
    ' 4 yearly total and 5 to 16 the months. They read the building whose id is guidEdif; with
    ' tipoSel 0 its Impianto node (the whole system), otherwise the Zona whose guid is guidZona.
    ' Rows are appended and never cleared; a missing node only leaves its rows out.

    ''' <summary>
    ''' Heating: useful demand of the system, then one block per generator of its Gruppo_Termico.
    ''' The standard reference grid shows the reference system of the standard calculation.
    ''' </summary>
    Private Sub caricaDatiRiscaldamentoEdificio(ByVal tipoRisult As Integer)
        ' grigliaRisultati must come first: besides choosing the grid, it repoints xmlRisultati,
        ' which the node lookups below read.
        Dim grd As C1FlexGrid = grigliaRisultati(tipoRisult)
        ' Row numbers start at 1, and each row helper advances idx only when it adds a row, so
        ' numbering stays contiguous: with Qh1 missing, Qh is row 1 and Qgnout row 2.
        Dim idx As Integer = 1
        ' The standard reference grid bypasses the Edifici path used by the other two grids and
        ' ends here.
        If tipoRisult = 2 Then
            ReportImpiantoRiferimentoStandard(nodoRiferimentoStandard(), grd, "Riscaldamento", idx)
            Return
        End If
        Dim xNode As Chilkat.Xml = nodoEdificio("Fabbisogno_Termico|Riscaldamento")
        rigaMesi(grd, idx, xNode, "Qh", "Fabbisogno ideale di energia termica utile", "Q<sub>h</sub>")
        rigaMesi(grd, idx, xNode, "Qh1", "Fabbisogno ideale netto per riscaldamento", "Q'<sub>h</sub>")
        rigaMesi(grd, idx, xNode, "Qgnout", "Energia termica utile richiesta al generatore", "Q<sub>gn,out</sub>")
        ' Generator blocks come from the same heating node, and their numbering continues after
        ' the demand rows.
        caricaGeneratori(grd, xNode, "Riscaldamento", tipoRisult, idx)
    End Sub

    ''' <summary>
    ''' Hot water: volume and energy need of the system, then its generators.
    ''' </summary>
    Private Sub caricaDatiACSEdificio(ByVal tipoRisult As Integer)
        Dim grd As C1FlexGrid = grigliaRisultati(tipoRisult)
        Dim idx As Integer = 1
        If tipoRisult = 2 Then
            ReportImpiantoRiferimentoStandard(nodoRiferimentoStandard(), grd, "Acqua_Calda_Sanitaria", idx)
            Return
        End If
        ' Volume and need come from the Acqua_Calda_Sanitaria node itself, while the generators
        ' below come from Fabbisogno_Termico|Acqua_Calda_Sanitaria, a different node.
        Dim xNode As Chilkat.Xml = nodoEdificio("Acqua_Calda_Sanitaria")
        Dim sVw As String = mFunctionXml.XMLValueFromPath(xNode, "Vw")
        ' When Vw is absent there is no row and no idx step.
        If sVw IsNot Nothing Then
            ' Vw is a single daily volume in l/G, shown in m³/G with three decimals as in the zone.
            Dim riga As Row = nuovaRiga(grd, idx, "Volume dell'acqua richiesta", "V<sub>W</sub>", "[" & "m" & ChrW(179) & "/G" & "]")
            ' Only the yearly column is filled, and the months stay empty from nuovaRiga; for
            ' example, 1500 becomes 1.5 and is shown with three decimals.
            riga(4) = (LoadNum(sVw) / 1000).ToString("N03")
            idx += 1
        End If
        rigaMesi(grd, idx, xNode, "Qhw", "Fabbisogno di energia termica per la produzione di acqua calda sanitaria", "Q<sub>W</sub>")
        rigaMesi(grd, idx, xNode, "Qgnout", "Energia termica utile richiesta al generatore", "Q<sub>gn,out</sub>")
        caricaGeneratori(grd, nodoEdificio("Fabbisogno_Termico|Acqua_Calda_Sanitaria"), "Acqua_Calda_Sanitaria", tipoRisult, idx)
    End Sub

    ''' <summary>
    ''' Cooling: need, generator output, delivered energy and auxiliaries, then primary energy.
    ''' </summary>
    Private Sub caricaDatiRaffrescamentoEdificio(ByVal tipoRisult As Integer)
        Dim grd As C1FlexGrid = grigliaRisultati(tipoRisult)
        Dim idx As Integer = 1
        If tipoRisult = 2 Then
            ReportImpiantoRiferimentoStandard(nodoRiferimentoStandard(), grd, "Raffrescamento", idx)
            Return
        End If
        Dim xNode As Chilkat.Xml = nodoEdificio("Fabbisogno_Termico|Raffrescamento")
        rigaMesi(grd, idx, xNode, "Qc", "Fabbisogno ideale di energia termica utile per raffrescamento", "Q<sub>C</sub>")
        rigaMesi(grd, idx, xNode, "Qgnout", "Energia termica utile richiesta al generatore", "Q<sub>gn,out</sub>")
        rigaMesi(grd, idx, xNode, "Qdel", "Energia fornita dal vettore energetico", "Q<sub>del</sub>")
        rigaMesi(grd, idx, xNode, "QauxTot", "Fabbisogno di energia elettrica per ausiliari", "Q<sub>aux</sub>")
        ' sRepRinnovabile receives the node directly, so it is called only when the node exists.
        If xNode IsNot Nothing Then sRepRinnovabile(xNode, grd, idx)
    End Sub

    ''' <summary>
    ''' Electricity produced on site (photovoltaic and cogeneration) and the exported share.
    ''' </summary>
    Private Sub caricaDatiElettricaOnSiteEdificio(ByVal tipoRisult As Integer)
        Dim grd As C1FlexGrid = grigliaRisultati(tipoRisult)
        Dim idx As Integer = 1
        ' There is no tipoRisult 2 branch here, so the standard reference grid reads the same
        ' Edifici path as the other grids.
        Dim xNode As Chilkat.Xml = nodoEdificio("Energia_Elettrica_OnSite")
        rigaMesi(grd, idx, xNode, "Eelpvout", "Energia elettrica prodotta da impianto fotovoltaico", "E<sub>el,pv,out</sub>")
        rigaMesi(grd, idx, xNode, "Eelcgout", "Energia elettrica prodotta da cogenerazione", "E<sub>el,cg,out</sub>")
        rigaMesi(grd, idx, xNode, "Eelcgout_ren", "Energia elettrica rinnovabile prodotta da cogenerazione", "E<sub>el,cg,out,ren</sub>")
        ' The exported share comes from the Energia_Elettrica node, not from
        ' Energia_Elettrica_OnSite.
        rigaMesi(grd, idx, nodoEdificio("Energia_Elettrica"), "Eelpvexp", "Energia elettrica esportata", "E<sub>el,pv,exp</sub>")
    End Sub

    ''' <summary>
    ''' Primary energy per service: non-renewable, renewable and total.
    ''' </summary>
    Private Sub caricaDatiEnergiaPrimariaEdificio(ByVal tipoRisult As Integer)
        Dim grd As C1FlexGrid = grigliaRisultati(tipoRisult)
        Dim idx As Integer = 1
        Dim xNode As Chilkat.Xml = nodoEdificio("Fabbisogno_Energia_Primaria")
        Dim servizi() As String = {"H|riscaldamento", "W|acqua calda sanitaria", "C|raffrescamento", "V|ventilazione", "L|illuminazione", "T|trasporto"}
        ' The outer loop runs over the type and the inner one over the service, giving 18 rows:
        ' nren for H, W, C, V, L, T, then ren, then tot. For example, nren with H reads child
        ' QpHnren and shows Q<sub>p,H,nren</sub>.
        For Each tipo As String In {"nren|non rinnovabile", "ren|rinnovabile", "tot|totale"}
            ' Each entry packs the tag code and its description around a pipe; index 0 goes into
            ' the tag and symbol, and index 1 into the description.
            Dim t() As String = tipo.Split("|"c)
            For Each servizio As String In servizi
                Dim s() As String = servizio.Split("|"c)
                rigaMesi(grd, idx, xNode, "Qp" & s(0) & t(0), "Energia primaria " & t(1) & " per " & s(1), "Q<sub>p," & s(0) & "," & t(0) & "</sub>")
            Next
        Next
        ' The overall Qp row always comes last, after the 18 per-service rows.
        rigaMesi(grd, idx, xNode, "Qp", "Energia primaria totale", "Q<sub>p</sub>")
    End Sub

    ''' <summary>
    ''' Points xmlRisultati at the root of tipoRisult, as the zone loaders do, and returns its grid.
    ''' </summary>
    Private Function grigliaRisultati(ByVal tipoRisult As Integer) As C1FlexGrid
        ' Case Else covers 0 and any other value, so every call returns a grid and leaves
        ' xmlRisultati on a child root, or on Nothing when FindChild finds no such child.
        Select Case tipoRisult
            Case 1
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento")
                Return grdRif
            Case 2
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento_Standard")
                Return grdRifStandard
            Case Else
                xmlRisultati = mFunctionXml.xmlResP.FindChild("Calcolo_11300")
                Return grdReale
        End Select
    End Function

    ''' <summary>
    ''' sPath under the building guidEdif, then its Impianto child (tipoSel 0) or the Zona child of
    ''' guidZona. Nothing when any step is missing.
    ''' </summary>
    Private Function nodoEdificio(ByVal sPath As String) As Chilkat.Xml
        ' The walk stops at the first missing step. With tipoSel 0 and sPath
        ' Fabbisogno_Termico|Riscaldamento it follows Edifici, the Edificio whose id is guidEdif,
        ' Fabbisogno_Termico, Riscaldamento and finally Impianto.
        Dim xn As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlRisultati, "Edifici")
        If xn IsNot Nothing Then xn = xn.GetChildWithAttr("Edificio", "id", guidEdif)
        If xn IsNot Nothing Then xn = mFunctionXml.XMLPointerToPath(xn, sPath)
        If xn Is Nothing Then Return Nothing
        If tipoSel = 0 Then Return xn.FindChild("Impianto")
        Return xn.GetChildWithAttr("Zona", "guid", guidZona)
    End Function

    ''' <summary>
    ''' The system (Edificio) or zone node of Calcolo_Edificio_Riferimento_Standard, whose service
    ''' children ReportImpiantoRiferimentoStandard reads.
    ''' </summary>
    Private Function nodoRiferimentoStandard() As Chilkat.Xml
        ' Unlike nodoEdificio, this lookup ignores guidEdif; the standard calculation node sits
        ' directly under the current root.
        Dim xn As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlRisultati, "Calcolo_Edificio_Riferimento_Standard")
        If xn Is Nothing Then Return Nothing
        If tipoSel = 0 Then Return xn.FindChild("Edificio")
        Return xn.GetChildWithAttr("Zona", "guid", guidZona)
    End Function

    ''' <summary>
    ''' One block per Sottosistema of the node's Gruppo_Termico, by Tipo|Codice, numbered on from
    ''' idx. The reference calculation stores only the generic generator data, so its blocks are
    ''' all generic.
    ''' </summary>
    Private Sub caricaGeneratori(ByVal grd As C1FlexGrid, ByVal xNode As Chilkat.Xml, ByVal sServizio As String, ByVal tipoRisult As Integer, ByRef idx As Integer)
        ' Starts at the first Sottosistema and walks its siblings in document order, so generator
        ' blocks appear in the order they are stored.
        Dim xs As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xNode, "Gruppo_Termico|Sottosistema")
        Do While xs IsNot Nothing
            ' Siblings with another tag are skipped; under Option Compare Text the tag match is
            ' case-insensitive.
            If xs.Tag = "Sottosistema" Then
                ' Only the real calculation reads the type code, which is converted to Integer to
                ' match the SOTTOSISTEMA_DI_GENERAZIONE cases.
                Select Case If(tipoRisult = 0, CInt(LoadNum(mFunctionXml.XMLValueFromPath(xs, "Tipo|Codice"))), 0)
                    Case SOTTOSISTEMA_DI_GENERAZIONE.SOLARE_TERMICO
                        repSolareTermico(xs, grd, sServizio, idx)
                    ' Biomass and fossil generators share the combustion report.
                    Case SOTTOSISTEMA_DI_GENERAZIONE.BIOMASSA, SOTTOSISTEMA_DI_GENERAZIONE.FOSSILE
                        repCombustione(xs, grd, idx)
                    Case SOTTOSISTEMA_DI_GENERAZIONE.PDC
                        repPDC(xs, grd, idx)
                    Case SOTTOSISTEMA_DI_GENERAZIONE.TELERISCALDAMENTO
                        repTeleriscaldamento(xs, grd, sServizio, idx)
                    Case SOTTOSISTEMA_DI_GENERAZIONE.COGENERAZIONE
                        repCogenerazione(xs, grd, idx)
                    Case Else
                        repGenerico(xs, grd, idx)
                End Select
            End If
            xs = xs.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Appends a numbered white row and advances idx.
    ''' </summary>
    Private Function nuovaRiga(ByVal grd As C1FlexGrid, ByVal idx As Integer, ByVal sDescr As String, ByVal sSimbolo As String, ByVal sUm As String) As Row
        ' idx arrives ByVal and is only written to column 0, so each caller increments its own
        ' counter after the call, as rigaMesi and the Vw row do.
        Dim riga As New Row()
        ' Rows are always appended at the end, and the row joins the grid before its cells are
        ' set.
        grd.Rows.Add(riga)
        riga.Background = Brushes.White
        riga(0) = idx.ToString()
        riga(1) = sDescr
        riga(2) = sSimbolo
        riga(3) = sUm
        ' The yearly and monthly cells start as empty strings, so a row that fills only some of
        ' them, like the Vw row, shows the rest blank.
        riga(4) = ""
        For i As Integer = 0 To 11
            riga(5 + i) = ""
        Next
        Return riga
    End Function

    ''' <summary>
    ''' A [Wh] row from the twelve monthly attributes of child sTag, read by position, with their
    ''' unrounded sum as yearly total. Nothing is added when the node or the child is missing.
    ''' </summary>
    Private Sub rigaMesi(ByVal grd As C1FlexGrid, ByRef idx As Integer, ByVal xNode As Chilkat.Xml, ByVal sTag As String, ByVal sDescr As String, ByVal sSimbolo As String)
        ' A missing child yields no row and no idx step, so absent quantities are simply left out
        ' and the numbering closes up.
        Dim x As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xNode, sTag)
        If x Is Nothing Then Return
        Dim riga As Row = nuovaRiga(grd, idx, sDescr, sSimbolo, "[Wh]")
        Dim tot As Double = 0
        ' Attributes 0 to 11 go to columns 5 to 16, one per month.
        For i As Integer = 0 To 11
            Dim v As Double = LoadNum(x.GetAttributeValue(i))
            tot += v
            ' Each month is shown rounded but summed unrounded: twelve months of 1000.4 each
            ' display as 1,000, while the total of 12004.8 displays as 12,005.
            riga(5 + i) = v.ToString("N00")
        Next
        riga(4) = tot.ToString("N00")
        idx += 1
    End Sub

#End Region

End Class
