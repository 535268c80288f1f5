' Shows QT values from the shared project XML in three grouped grids (by room, by component and by
' exposure) and in three pie charts, and exports the grid on the selected tab to PDF. When the
' control loads, it fixes the thread culture and fills each grid from its own load method, then
' builds the charts. xmlSelezioneElementi flattens every Elemento into one list and returns the
' grand QT total; the component and exposure tables and the charts each call it again rather than
' share one result. For the charts, xmlRaggruppamento then sums that list by exposure, code and
' component type, in descending QT order. Option Compare Text makes every string equality in this
' file case-insensitive, including the tag checks and the type and exposure codes.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports C1.WPF.FlexGrid
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing
Imports Microsoft.Win32
Imports System.IO
Imports C1.WPF.Pdf

Public Class ucRisult12831
    ''' <summary>
    ''' Results document taken from the shared xmlResP on load; only its Data_Elaborazione child is
    ''' read here.
    ''' </summary>
    Private xmlRisultati As Chilkat.Xml
    ''' <summary>
    ''' Row collections for the three grids; each load method replaces its collection with a new
    ''' one, so a second load starts from empty instead of appending.
    ''' </summary>
    Private lstLocali As New ObservableCollection(Of cResLocale)()
    Private lstComponenti As New ObservableCollection(Of cResComp)()
    Private lstEsposizioni As New ObservableCollection(Of cResEspos)()
    ''' <summary>
    ''' Colour palette read by AddSlice, which takes the entry whose index equals the new point's
    ''' position in its series. Each chart method appends the same 18 colours before adding slices,
    ''' so slice n of any chart gets colour n of the palette.
    ''' </summary>
    Private ColorList As List(Of Colori) = New List(Of Colori)

    ''' <summary>
    ''' Data appears only when both the project and the 12831 documents exist; otherwise the grids
    ''' stay collapsed and the charts are not built. The tables are loaded before the charts, and
    ''' each table load and the chart load calls xmlSelezioneElementi separately.
    ''' </summary>
    Private Sub ucRisult12831_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The Italian culture is set on the whole UI thread, so every ToString("N02"), "P2" and
        ' Format call below uses a comma decimal separator and a dot for thousands: 1234.5
        ' formatted with N02 shows as 1.234,50.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("it-IT")
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture
        ' WPF bindings do not follow the thread culture; they use the element's Language, so it is
        ' set to the same culture to make bound values format the same way.
        Me.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' Collapsed first so a project with no results shows no empty grids.
        grdLocale.Visibility = Windows.Visibility.Collapsed
        grdComponente.Visibility = Windows.Visibility.Collapsed
        grdEsposizione.Visibility = Windows.Visibility.Collapsed


        ' xmlPrj, xmlResP and xml12831 are declared outside this class and must be set before the
        ' control loads.
        If Not xmlPrj Is Nothing Then
            xmlRisultati = xmlResP
            If Not xmlRisultati Is Nothing And Not xml12831 Is Nothing Then
                ' The processing date is shown as the raw text stored in the results document.
                labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")

                ' Each of these methods builds a new collection, wraps it in a grouped view and
                ' sets the grid's ItemsSource, so calling them again rebinds the grid instead of
                ' adding rows.
                caricaDatiLocali()
                caricaDatiComponenti()
                caricaDatiEsposizioni()

                grdLocale.Visibility = Windows.Visibility.Visible
                grdComponente.Visibility = Windows.Visibility.Visible
                grdEsposizione.Visibility = Windows.Visibility.Visible

                'Grafici sul tab "Dispersione per Esposizione" 
                caricaGrafici()
            End If
        End If
    End Sub

#Region "TAB Locali"
    Private Sub grdLocale_Loaded(sender As Object, e As RoutedEventArgs) Handles grdLocale.Loaded
        ' Gives the column header row a fixed height of 45.
        grdLocale.ColumnHeaders.Rows(0).Height = 45.0
    End Sub

    Private Sub grdLocale_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdLocale.SelectionChanging
    End Sub


    ''' <summary>
    ''' Builds one row per Ambiente under the first Impianto of Carico_Termico_Di_Progetto, copying
    ''' the Impianto and Zona descriptions onto every row so the view can group by them. Four values
    ''' are read per room: QT, QV, QRH and QHL. If the path or the Impianto is missing, the grid is
    ''' still bound, but to an empty collection.
    ''' </summary>
    Private Sub caricaDatiLocali()
        lstLocali = New ObservableCollection(Of cResLocale)()

        ' XMLPointerToPath returns Nothing when the path is absent, which the check below relies
        ' on.
        Dim xmlTemp As Chilkat.Xml = XMLPointerToPath(xml12831, "Carico_Termico_Di_Progetto")
        Dim xmlImpianto As Chilkat.Xml
        Dim xmlZona As Chilkat.Xml
        Dim xmlLocale As Chilkat.Xml

        If Not xmlTemp Is Nothing Then
            ' GetChildWithTag returns only the first matching child, so any later Impianto
            ' siblings are ignored.
            xmlImpianto = xmlTemp.GetChildWithTag("Impianto")
            If Not xmlImpianto Is Nothing Then
                Dim sEdificio As String = xmlImpianto.GetAttrValue("Descrizione")
                xmlZona = xmlImpianto.GetChildWithTag("Zona")
                ' NextSibling walks all following siblings whatever their tag, so the tag test
                ' inside filters out anything that is not a Zona.
                While Not xmlZona Is Nothing
                    If xmlZona.Tag = "Zona" Then
                        Dim sZona As String = xmlZona.GetAttrValue("Descrizione")
                        ' Starts at the first Ambiente of the zone; later siblings are reached
                        ' through NextSibling and filtered by tag in the same way.
                        xmlLocale = xmlZona.GetChildWithTag("Ambiente")
                        While Not xmlLocale Is Nothing
                            If xmlLocale.Tag = "Ambiente" Then
                                Dim item As New cResLocale
                                item.Guid = xmlLocale.GetAttrValue("guid")
                                item.Edificio = sEdificio
                                item.Zona = sZona
                                item.Locale = xmlLocale.GetAttrValue("Descrizione")
                                ' Each value passes through LoadNum before it is stored in the
                                ' row.
                                item.ValT = LoadNum(xmlLocale.GetChildContent("QT"))
                                item.ValH = LoadNum(xmlLocale.GetChildContent("QV"))
                                item.ValRH = LoadNum(xmlLocale.GetChildContent("QRH"))
                                item.ValHL = LoadNum(xmlLocale.GetChildContent("QHL"))

                                lstLocali.Add(item)
                            End If
                            xmlLocale = xmlLocale.NextSibling
                        End While
                    End If
                    xmlZona = xmlZona.NextSibling
                End While
            End If
        End If

        ' DeferRefresh batches the group changes into a single refresh when the Using block ends.
        ' Edificio is the outer level and Zona the inner one, so rooms appear under their zone,
        ' and zones under their building.
        Dim collectionView = New MyCollectionView(lstLocali)
        Using collectionView.DeferRefresh()
            collectionView.GroupDescriptions.Clear()
            collectionView.GroupDescriptions.Add(New PropertyGroupDescription("Edificio"))
            collectionView.GroupDescriptions.Add(New PropertyGroupDescription("Zona"))
        End Using
        ' The cell factory is set before ItemsSource so the first rendering of the rows already
        ' uses it.
        grdLocale.CellFactory = New Risult12831LocaliCF
        grdLocale.ItemsSource = collectionView

        ' Dropping the node references releases them before the method returns.
        xmlLocale = Nothing
        xmlZona = Nothing
        xmlImpianto = Nothing
        xmlTemp = Nothing
    End Sub
#End Region

#Region "TAB Componenti"
    Private Sub grdComponente_Loaded(sender As Object, e As RoutedEventArgs) Handles grdComponente.Loaded
        grdComponente.ColumnHeaders.Rows(0).Height = 45.0
    End Sub

    Private Sub grdComponente_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdComponente.SelectionChanging
    End Sub


    ''' <summary>
    ''' Builds one row per Elemento, with its QT and its share of the grand QT in percent, then one
    ''' "Totali" row for each component type that occurred. Numbers are stored on the rows as text
    ''' already formatted in the Italian culture. Rows are grouped by Tipo, so each total row lands
    ''' in its type group after that group's elements, because it was added later.
    ''' </summary>
    Private Sub caricaDatiComponenti()
        Dim xmlElementi As New Chilkat.Xml

        lstComponenti = New ObservableCollection(Of cResComp)()

        Dim xmlCurrElement As Chilkat.Xml

        Dim dblTotQT As Double
        ' dblTotQT is passed ByRef and filled by xmlSelezioneElementi with the sum of all Elemento
        ' QT values.
        xmlElementi = xmlSelezioneElementi(dblTotQT)

        ' A zero total would make every share a division by zero, so in that case, and when there
        ' are no elements, the grid is bound to an empty list.
        If xmlElementi.NumChildren > 0 And dblTotQT <> 0.0 Then
            ' Three successive sorts; the last one, by Tipo_Di_Componente, sets the main order,
            ' which matches the grouping by Tipo used in the view.
            xmlElementi.SortRecordsByContent("Esposizione", True)
            xmlElementi.SortRecordsByContent("Ambiente_confinante", True)
            xmlElementi.SortRecordsByContent("Tipo_Di_Componente", True)

            Dim item As cResComp

            Dim haveOP As Boolean = False
            Dim haveTR As Boolean = False
            Dim haveVE As Boolean = False
            Dim havePT As Boolean = False

            Dim sTemp As String

            ' dLen is reused in each branch: first for Dimensione, then for QT, then for the
            ' rounded percentage.
            Dim dLen As Double
            'Opaque
            Dim dOPLenTot As Double
            Dim dOPQtTot As Double
            Dim dOPPercTot As Double
            'Trasp
            Dim dTRLenTot As Double
            Dim dTRQtTot As Double
            Dim dTRPercTot As Double
            'Ponti Term
            Dim dPTLenTot As Double
            Dim dPTQtTot As Double
            Dim dPTPercTot As Double
            'Verso Terreno
            Dim dVELenTot As Double
            Dim dVEQtTot As Double
            Dim dVEPercTot As Double

            xmlCurrElement = xmlElementi.FirstChild()
            Do Until xmlCurrElement Is Nothing

                item = New cResComp()

                item.Conf = xmlCurrElement.GetChildContent("Ambiente_confinante")
                item.Esp = xmlCurrElement.GetChildContent("Esposizione")
                item.Codice = xmlCurrElement.GetChildContent("Codice")
                item.Descr = xmlCurrElement.GetChildContent("Descrizione")
                ' Thermal transmittance shows three decimals, the other two factors fewer; values
                ' are formatted here, so the grid displays the text as given.
                item.TrasmTer = LoadNum(xmlCurrElement.GetChildContent("Trasmittanza_Termica")).ToString("N03")
                item.Ek = LoadNum(xmlCurrElement.GetChildContent("ek")).ToString("N02")
                item.Bu = LoadNum(xmlCurrElement.GetChildContent("Btr")).ToString("N03")

                ' Recognised codes are OP, TR, PT and PV, compared without case. An element with
                ' any other code is still added, but none of Tipo, Gradi, AreaLung, DispTerm or
                ' Perc is set, and it counts toward no total.
                sTemp = xmlCurrElement.FindChild("Tipo_Di_Componente").Content
                If sTemp = "OP" Then 'Opaco
                    haveOP = True
                    item.Tipo = "Componenti opachi"

                    item.Gradi = LoadNum(xmlCurrElement.GetChildContent("Te")).ToString("N02")

                    item.Fg1 = ""
                    item.Fg2 = ""
                    item.Gw = ""

                    dLen = LoadNum(xmlCurrElement.GetChildContent("Dimensione"))
                    ' Per-type running sums of size and QT feed the "Totali" rows built after the
                    ' loop.
                    dOPLenTot += dLen
                    item.AreaLung = dLen.ToString("N02")

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dOPQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    ' Share of the grand total in percent, rounded to two decimals: QT 350 out of
                    ' a total of 2000 gives 17.5, shown as 17,50.
                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    ' The total row adds up these already-rounded shares, so it can differ by a
                    ' few hundredths from the type's QT divided by the grand total.
                    dOPPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "TR" Then 'Trasparente
                    haveTR = True
                    item.Tipo = "Componenti trasparenti"

                    item.Gradi = LoadNum(xmlCurrElement.GetChildContent("Te")).ToString("N02")

                    item.Fg1 = ""
                    item.Fg2 = ""
                    item.Gw = ""

                    dLen = LoadNum(xmlCurrElement.GetChildContent("Dimensione"))
                    dTRLenTot += dLen
                    item.AreaLung = dLen.ToString("N02")

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dTRQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dTRPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "PT" Then 'Ponte termico
                    havePT = True
                    item.Tipo = "Ponti termici"

                    item.Gradi = LoadNum(xmlCurrElement.GetChildContent("Te")).ToString("N02")

                    item.Fg1 = ""
                    item.Fg2 = ""
                    item.Gw = ""

                    dLen = LoadNum(xmlCurrElement.GetChildContent("Dimensione"))
                    dPTLenTot += dLen
                    item.AreaLung = dLen.ToString("N02")

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dPTQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dPTPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "PV" Then 'Verso Terreno
                    haveVE = True
                    item.Tipo = "Componenti verso terreno"

                    item.Gradi = LoadNum(xmlCurrElement.GetChildContent("Te")).ToString("N02")

                    item.Fg1 = LoadNum(xmlCurrElement.GetChildContent("fg1")).ToString("N02")
                    item.Fg2 = LoadNum(xmlCurrElement.GetChildContent("fg2")).ToString("N02")
                    item.Gw = LoadNum(xmlCurrElement.GetChildContent("Gw")).ToString("N02")

                    dLen = LoadNum(xmlCurrElement.GetChildContent("Dimensione"))
                    dVELenTot += dLen
                    item.AreaLung = dLen.ToString("N02")

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dVEQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dVEPercTot += dLen
                    item.Perc = dLen.ToString("N02")
                End If

                lstComponenti.Add(item)

                xmlCurrElement = xmlCurrElement.NextSibling
            Loop

            ' One total row per type that actually occurred. All descriptive columns are blanked
            ' so only size, QT and share show, and Tipo matches the element rows so the row falls
            ' into the same group.
            If haveOP Then
                'Totale Opaque
                item = New cResComp()

                item.Conf = ""
                item.Esp = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.Ek = ""
                item.Bu = ""
                item.Gradi = ""
                item.Fg1 = ""
                item.Fg2 = ""
                item.Gw = ""

                item.Tipo = "Componenti opachi"
                item.Descr = "Totali"
                item.AreaLung = dOPLenTot.ToString("N02")
                item.DispTerm = dOPQtTot.ToString("N02")
                item.Perc = dOPPercTot.ToString("N02")

                lstComponenti.Add(item)
            End If

            If haveTR Then
                'Totale Trasp
                item = New cResComp()

                item.Conf = ""
                item.Esp = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.Ek = ""
                item.Bu = ""
                item.Gradi = ""
                item.Fg1 = ""
                item.Fg2 = ""
                item.Gw = ""

                item.Tipo = "Componenti trasparenti"
                item.Descr = "Totali"
                item.AreaLung = dTRLenTot.ToString("N02")
                item.DispTerm = dTRQtTot.ToString("N02")
                item.Perc = dTRPercTot.ToString("N02")

                lstComponenti.Add(item)
            End If

            If havePT Then
                'Totale Pont Term
                item = New cResComp()

                item.Conf = ""
                item.Esp = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.Ek = ""
                item.Bu = ""
                item.Gradi = ""
                item.Fg1 = ""
                item.Fg2 = ""
                item.Gw = ""

                item.Tipo = "Ponti termici"
                item.Descr = "Totali"
                item.AreaLung = dPTLenTot.ToString("N02")
                item.DispTerm = dPTQtTot.ToString("N02")
                item.Perc = dPTPercTot.ToString("N02")

                lstComponenti.Add(item)
            End If

            If haveVE Then
                'TOTAL Verso Terra
                item = New cResComp()

                item.Conf = ""
                item.Esp = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.Ek = ""
                item.Bu = ""
                item.Gradi = ""
                item.Fg1 = ""
                item.Fg2 = ""
                item.Gw = ""

                item.Tipo = "Componenti verso terreno"
                item.Descr = "Totali"
                item.AreaLung = dVELenTot.ToString("N02")
                item.DispTerm = dVEQtTot.ToString("N02")
                item.Perc = dVEPercTot.ToString("N02")

                lstComponenti.Add(item)
            End If
        End If

        ' Grouping by Tipo puts each "Totali" row at the end of its own type group, because the
        ' view keeps the source order inside each group.
        Dim collectionView = New MyCollectionView(lstComponenti)
        Using collectionView.DeferRefresh()
            collectionView.GroupDescriptions.Clear()
            collectionView.GroupDescriptions.Add(New PropertyGroupDescription("Tipo"))
        End Using
        ' Each grid uses its own cell factory class.
        grdComponente.CellFactory = New Risult12831ComponenteCF
        grdComponente.ItemsSource = collectionView

        xmlCurrElement = Nothing
        xmlElementi = Nothing
    End Sub
#End Region

#Region "TAB Esposizione"

    Private Sub grdEsposizione_Loaded(sender As Object, e As RoutedEventArgs) Handles grdEsposizione.Loaded
        grdEsposizione.ColumnHeaders.Rows(0).Height = 45.0
    End Sub

    Private Sub grdEsposizione_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdEsposizione.SelectionChanging
    End Sub


#Region "Tabella"
    ''' <summary>
    ''' Same scheme as the component table, but the rows and totals are keyed by the exposure code.
    ''' Fifteen recognised codes each have a running QT and share sum, and every other code,
    ''' including an empty one, falls into "Altro". Rows are grouped on the decoded exposure text,
    ''' so a total row joins its elements' group only where DecodificaEsposizione returns the same
    ''' label as the literal used for that total.
    ''' </summary>
    Private Sub caricaDatiEsposizioni()
        Dim xmlElementi As New Chilkat.Xml

        lstEsposizioni = New ObservableCollection(Of cResEspos)()

        Dim xmlCurrElement As Chilkat.Xml

        Dim dblTotQT As Double
        ' Fresh flattened element list and grand QT total; this tab does not reuse the data read
        ' for the component tab.
        xmlElementi = xmlSelezioneElementi(dblTotQT)

        ' Skips the table when there are no elements or the total is zero, which also avoids
        ' dividing by zero in the share calculation.
        If xmlElementi.NumChildren > 0 And dblTotQT <> 0.0 Then

            ' Sorting by Esposizione last makes exposure the main order, which matches the
            ' grouping used below.
            xmlElementi.SortRecordsByContent("Tipo_Di_Componente", True)
            xmlElementi.SortRecordsByContent("Esposizione", True)


            ' Each flag records that at least one element had that exposure, so a total row is
            ' emitted only for exposures that occur.
            Dim haveAltro As Boolean = False
            Dim haveEst As Boolean = False
            Dim haveNord As Boolean = False
            Dim haveNordEst As Boolean = False
            Dim haveNordOvest As Boolean = False
            Dim haveOvest As Boolean = False
            Dim haveSud As Boolean = False
            Dim haveSudEst As Boolean = False
            Dim haveSudOvest As Boolean = False
            Dim haveORiscOrParPav As Boolean = False
            Dim haveORiscSoffitto As Boolean = False
            Dim haveTerreno As Boolean = False
            Dim haveDivisorio As Boolean = False
            Dim haveTempDiversa As Boolean = False
            Dim haveVicini As Boolean = False

            Dim item As cResEspos
            Dim dLen As Double

            'Est
            Dim dEstQtTot As Double = 0.0
            Dim dEstPercTot As Double = 0.0
            'Ovest
            Dim dOvestQtTot As Double = 0.0
            Dim dOvestPercTot As Double = 0.0
            'Nord
            Dim dNordQtTot As Double = 0.0
            Dim dNordPercTot As Double = 0.0
            'Nord/Est
            Dim dNordEstQtTot As Double = 0.0
            Dim dNordEstPercTot As Double = 0.0
            'NordOvest
            Dim dNordOvestQtTot As Double = 0.0
            Dim dNordOvestPercTot As Double = 0.0
            'Sud
            Dim dSudQtTot As Double = 0.0
            Dim dSudPercTot As Double = 0.0
            'Sud/Est
            Dim dSudEstQtTot As Double = 0.0
            Dim dSudEstPercTot As Double = 0.0
            'Sud/Ovest
            Dim dSudOvestQtTot As Double = 0.0
            Dim dSudOvestPercTot As Double = 0.0
            'OR(C)
            Dim dOrizontaleCoperturaQtTot As Double = 0.0
            Dim dOrizontaleCoperturaPercTot As Double = 0.0
            'OR(P)
            Dim dOrizontalePavimentoQtTot As Double = 0.0
            Dim dOrizontalePavimentoPercTot As Double = 0.0
            'T
            Dim dTerrenoQtTot As Double = 0.0
            Dim dTerrenoPercTot As Double = 0.0
            'DI
            Dim dDivisorioQtTot As Double = 0.0
            Dim dDivisorioPercTot As Double = 0.0
            'TD
            Dim dTDiversaQtTot As Double = 0.0
            Dim dTDiversaPercTot As Double = 0.0
            'VA
            Dim dVicQtTot As Double = 0.0
            Dim dVicPercTot As Double = 0.0
            'ALTRO
            Dim dAltroQtTot As Double = 0.0
            Dim dAltroPercTot As Double = 0.0

            Dim sTemp As String

            xmlCurrElement = xmlElementi.FirstChild()
            Do Until xmlCurrElement Is Nothing
                Dim esp As String = xmlCurrElement.GetChildContent("Esposizione")

                item = New cResEspos()

                ' The displayed exposure is the decoded label, while the raw code in esp drives
                ' the bucket choice below.
                item.Esposizione = DecodificaEsposizione(esp)
                item.Conf = xmlCurrElement.GetChildContent("Ambiente_confinante")
                item.Tipo = xmlCurrElement.GetChildContent("Tipo_Di_Componente")
                item.Codice = xmlCurrElement.GetChildContent("Codice")
                item.Descr = xmlCurrElement.GetChildContent("Descrizione")
                item.TrasmTer = LoadNum(xmlCurrElement.GetChildContent("Trasmittanza_Termica")).ToString("N03")
                item.AreaLung = LoadNum(xmlCurrElement.GetChildContent("Dimensione")).ToString("N02")

                ' UCase is redundant under Option Compare Text but harmless; the codes are matched
                ' exactly otherwise, so "OR(C)" needs its parentheses.
                sTemp = UCase(esp)
                If sTemp = "E" Then 'Est
                    haveEst = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dEstQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    ' Same share rule as the component tab: QT 120 of a total of 4000 gives 3,
                    ' shown as 3,00.
                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dEstPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "O" Then 'Ovest
                    haveOvest = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dOvestQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dOvestPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "N" Then 'Nord
                    haveNord = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dNordQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dNordPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "S" Then 'SUD
                    haveSud = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dSudQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dSudPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "NE" Then 'NordEst
                    haveNordEst = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dNordEstQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dNordEstPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "NO" Then 'NordOvest
                    haveNordOvest = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dNordOvestQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dNordOvestPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "SE" Then 'SudEst
                    haveSudEst = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dSudEstQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dSudEstPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "SO" Then 'SudOvest
                    haveSudOvest = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dSudOvestQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dSudOvestPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "OR(C)" Then 'Orizzontale Copertura
                    haveORiscSoffitto = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dOrizontaleCoperturaQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dOrizontaleCoperturaPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "OR(P)" Then 'Orizzontale Pavimento
                    haveORiscOrParPav = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dOrizontalePavimentoQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dOrizontalePavimentoPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "T" Then 'Terreno
                    haveTerreno = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dTerrenoQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dTerrenoPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "DI" Then 'Divisorio
                    haveDivisorio = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dDivisorioQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dDivisorioPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "TD" Then 'Temperatura diversa
                    haveTempDiversa = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dTDiversaQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dTDiversaPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                ElseIf sTemp = "VA" Then 'Vicino
                    haveVicini = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dVicQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dVicPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                Else
                    haveAltro = True

                    dLen = LoadNum(xmlCurrElement.GetChildContent("QT"))
                    dAltroQtTot += dLen
                    item.DispTerm = dLen.ToString("N02")

                    dLen = Math.Round((dLen / dblTotQT) * 100, 2)
                    dAltroPercTot += dLen
                    item.Perc = dLen.ToString("N02")

                End If

                lstEsposizioni.Add(item)

                xmlCurrElement = xmlCurrElement.NextSibling
            Loop

            ' Total rows are appended in a fixed sequence (Altro, Est, Nord/Est, Nord, Nord/Ovest,
            ' Ovest, Sud/Est, Sud, Sud/Ovest, the two horizontal cases, Terreno, Divisorio,
            ' Temperatura diversa, Vicini), each carrying only QT and share.
            If haveAltro Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Altro"
                item.Descr = "Totali"
                item.DispTerm = dAltroQtTot.ToString("N02")
                item.Perc = dAltroPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveEst Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Est"
                item.Descr = "Totali"
                item.DispTerm = dEstQtTot.ToString("N02")
                item.Perc = dEstPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveNordEst Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Nord/Est"
                item.Descr = "Totali"
                item.DispTerm = dNordEstQtTot.ToString("N02")
                item.Perc = dNordEstPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveNord Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Nord"
                item.Descr = "Totali"
                item.DispTerm = dNordQtTot.ToString("N02")
                item.Perc = dNordPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveNordOvest Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Nord/Ovest"
                item.Descr = "Totali"
                item.DispTerm = dNordOvestQtTot.ToString("N02")
                item.Perc = dNordOvestPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveOvest Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Ovest"
                item.Descr = "Totali"
                item.DispTerm = dOvestQtTot.ToString("N02")
                item.Perc = dOvestPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveSudEst Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Sud/Est"
                item.Descr = "Totali"
                item.DispTerm = dSudEstQtTot.ToString("N02")
                item.Perc = dSudEstPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveSud Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Sud"
                item.Descr = "Totali"
                item.DispTerm = dSudQtTot.ToString("N02")
                item.Perc = dSudPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveSudOvest Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Sud/Ovest"
                item.Descr = "Totali"
                item.DispTerm = dSudOvestQtTot.ToString("N02")
                item.Perc = dSudOvestPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveORiscSoffitto Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Orizzontale (Copertura)"
                item.Descr = "Totali"
                item.DispTerm = dOrizontaleCoperturaQtTot.ToString("N02")
                item.Perc = dOrizontaleCoperturaPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveORiscOrParPav Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Orizontale (Pavimento)"
                item.Descr = "Totali"
                item.DispTerm = dOrizontalePavimentoQtTot.ToString("N02")
                item.Perc = dOrizontalePavimentoPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveTerreno Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Terreno"
                item.Descr = "Totali"
                item.DispTerm = dTerrenoQtTot.ToString("N02")
                item.Perc = dTerrenoPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveDivisorio Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Divisorio"
                item.Descr = "Totali"
                item.DispTerm = dDivisorioQtTot.ToString("N02")
                item.Perc = dDivisorioPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveTempDiversa Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Temperatura diversa"
                item.Descr = "Totali"
                item.DispTerm = dTDiversaQtTot.ToString("N02")
                item.Perc = dTDiversaPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If

            If haveVicini Then
                item = New cResEspos

                item.Conf = ""
                item.Tipo = ""
                item.Codice = ""
                item.TrasmTer = ""
                item.AreaLung = ""
                item.Esposizione = "Vicini (Assenti)"
                item.Descr = "Totali"
                item.DispTerm = dVicQtTot.ToString("N02")
                item.Perc = dVicPercTot.ToString("N02")

                lstEsposizioni.Add(item)
            End If
        End If

        ' Grouping by the Esposizione text gathers element rows and total rows that share the same
        ' label.
        Dim collectionView = New MyCollectionView(lstEsposizioni)
        Using collectionView.DeferRefresh()
            collectionView.GroupDescriptions.Clear()
            collectionView.GroupDescriptions.Add(New PropertyGroupDescription("Esposizione"))
        End Using
        grdEsposizione.CellFactory = New Risult12831EsposizioneCF
        grdEsposizione.ItemsSource = collectionView

        xmlCurrElement = Nothing
        xmlElementi = Nothing
    End Sub
#End Region


#Region "Grafici"

    ''' <summary>
    ''' Clears the three series, rebuilds the flattened element list and lets xmlRaggruppamento fill
    ''' the three grouped documents passed ByRef, each sorted by descending QT with the grand total
    ''' as its QT attribute. Each chart method then turns one document into slices.
    ''' </summary>
    Private Sub caricaGrafici()
        Dim dblTotQT As Double
        Dim xmlElementi As New Chilkat.Xml
        Dim xmlEsposizione As New Chilkat.Xml
        Dim xmlComponente As New Chilkat.Xml
        Dim xmlTipoComponente As New Chilkat.Xml

        ' Points are cleared first so a repeated call does not stack slices onto the previous
        ' ones.
        serieTipoComp.Points.Clear()
        serieComponenti.Points.Clear()
        serieEsposizioni.Points.Clear()

        xmlElementi = xmlSelezioneElementi(dblTotQT)
        xmlRaggruppamento(xmlEsposizione, xmlComponente, xmlTipoComponente, xmlElementi)

        'Tipo Componente
        creaGraficoTipoComp(xmlTipoComponente)

        'Componente    
        creaGraficoComponente(xmlComponente)

        'Esposizione
        creaGraficoEsposizione(xmlEsposizione)

    End Sub

    ''' <summary>
    ''' Turns the grouped component types into pie slices. Children arrive largest first, so the
    ''' first nine become their own slices and every later one is summed into a single "Resto"
    ''' slice. Values are fractions of the grand total: a type with QT 500 out of 2000 gets 0.25,
    ''' labelled 25,00 percent.
    ''' </summary>
    Private Sub creaGraficoTipoComp(ByVal xmlTipoComponente As Chilkat.Xml)
        Dim labels As New List(Of String)
        Dim vals As New List(Of Double)

        Dim xmlCurrElement As Chilkat.Xml

        Dim dblTotValue As Double
        Dim dblPercValue As Double
        Dim dblTemp As Double
        Dim intCounter As Integer
        Dim dblValue As Double

        'Font
        titoloTipoComp.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)
        lgndTipoComp.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 10)
        serieTipoComp.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)

        'Colori
        AddColore(254, 221, 0)
        AddColore(255, 6, 0)
        AddColore(28, 164, 33)
        AddColore(255, 163, 181)
        AddColore(0, 139, 205)
        AddColore(208, 211, 212)
        AddColore(233, 60, 172)
        AddColore(155, 203, 235)
        AddColore(228, 215, 126)
        AddColore(124, 135, 142)
        AddColore(0, 131, 48)
        AddColore(209, 53, 15)
        AddColore(46, 0, 139)
        AddColore(255, 181, 0)
        AddColore(251, 99, 126)
        AddColore(146, 199, 173)
        AddColore(143, 87, 58)
        AddColore(0, 173, 159)

        ' The grand total is the QT attribute written by xmlRaggruppamento. If it is missing, Val
        ' yields 0, every share stays 0, and no "Resto" slice is added.
        dblTotValue = Val(xmlTipoComponente.GetAttrValue("QT"))
        intCounter = 0
        dblTemp = 0.0

        xmlCurrElement = xmlTipoComponente.FirstChild()
        Do Until xmlCurrElement Is Nothing
            dblValue = Val(xmlCurrElement.GetAttrValue("QT"))

            dblPercValue = 0.0
            ' Guards against dividing by a zero or negative total.
            If dblTotValue > 0 Then
                dblPercValue = dblValue / dblTotValue
            End If

            Dim bAll As Boolean = True
            ' Once nine slices exist, every further child goes to the remainder.
            If intCounter >= 9 Then
                bAll = False
            End If

            If bAll Then
                ' intCounter equals the index of the label just added, because labels only grow in
                ' this branch.
                labels.Add(DecodificaTipoComponente(xmlCurrElement.Content))
                vals.Add(dblPercValue)
                AddSlice(serieTipoComp, labels(intCounter), vals(intCounter), sTooltip(labels(intCounter), dblValue))
                intCounter = intCounter + 1
            Else
                ' The remainder keeps absolute QT; it is turned into a share after the loop.
                dblTemp += Val(xmlCurrElement.GetAttrValue("QT"))
            End If

            ' NextSibling2 moves xmlCurrElement itself to the next sibling and returns False at
            ' the last one, so the loop ends there rather than through the Nothing test.
            If xmlCurrElement.NextSibling2() = False Then
                Exit Do
            End If
        Loop

        ' "Resto" is added only when some value was actually folded into it.
        If dblTemp > 0.0 AndAlso dblTotValue > 0 Then
            dblPercValue = dblTemp / dblTotValue

            labels.Add("Resto")
            vals.Add(dblPercValue)
            AddSlice(serieTipoComp, labels(labels.Count - 1), vals(vals.Count - 1), sTooltip(labels(labels.Count - 1), dblTemp))
        End If

        ' Y axis labels use two fixed decimals.
        chartTipoComp.ChartAreas.First.AxisY.LabelStyle.Format = "F2"

        xmlCurrElement = Nothing
    End Sub

    ''' <summary>
    ''' Same scheme as the type chart, keyed by component code, with two cut-offs: a code gets its
    ''' own slice only if its share is at least 2 percent and fewer than 11 slices exist. Because
    ''' children come largest first, once one share falls under 2 percent all the following ones go
    ''' to "Resto". With a total of 2000, a code with QT 30 has 0.015 and is folded in.
    ''' </summary>
    Private Sub creaGraficoComponente(ByVal xmlComponente As Chilkat.Xml)
        Dim labels As New List(Of String)
        Dim vals As New List(Of Double)

        Dim xmlCurrElement As Chilkat.Xml

        Dim dblTotValue As Double
        Dim dblPercValue As Double
        Dim dblTemp As Double
        Dim intCounter As Integer
        Dim dblValue As Double
        Dim tmp As String

        'Font
        titoloComponenti.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)
        lgndComponenti.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 10)
        serieComponenti.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)

        'Colori
        AddColore(254, 221, 0)
        AddColore(255, 6, 0)
        AddColore(28, 164, 33)
        AddColore(255, 163, 181)
        AddColore(0, 139, 205)
        AddColore(208, 211, 212)
        AddColore(233, 60, 172)
        AddColore(155, 203, 235)
        AddColore(228, 215, 126)
        AddColore(124, 135, 142)
        AddColore(0, 131, 48)
        AddColore(209, 53, 15)
        AddColore(46, 0, 139)
        AddColore(255, 181, 0)
        AddColore(251, 99, 126)
        AddColore(146, 199, 173)
        AddColore(143, 87, 58)
        AddColore(0, 173, 159)

        dblTotValue = Val(xmlComponente.GetAttrValue("QT"))
        intCounter = 0
        dblTemp = 0.0

        xmlCurrElement = xmlComponente.FirstChild()
        Do Until xmlCurrElement Is Nothing
            dblValue = Val(xmlCurrElement.GetAttrValue("QT"))

            dblPercValue = 0.0
            If dblTotValue > 0 Then
                dblPercValue = dblValue / dblTotValue
            End If

            Dim bAll As Boolean = True
            If dblPercValue < 0.02 Then
                bAll = False
            End If
            If intCounter >= 11 Then
                bAll = False
            End If

            If bAll Then
                tmp = xmlCurrElement.Content
                labels.Add(tmp)
                vals.Add(dblPercValue)
                ' The slice label is the bare code, while the tooltip adds the Descrizione
                ' attribute that xmlRaggruppamento copied from the first element with that code.
                AddSlice(serieComponenti, labels(intCounter), vals(intCounter), sTooltip(tmp & " - " & xmlCurrElement.GetAttrValue("Descrizione"), dblValue))
                intCounter = intCounter + 1
            Else
                dblTemp += Val(xmlCurrElement.GetAttrValue("QT"))
            End If

            If xmlCurrElement.NextSibling2() = False Then
                Exit Do
            End If
        Loop

        If dblTemp > 0.0 AndAlso dblTotValue > 0 Then
            dblPercValue = dblTemp / dblTotValue

            labels.Add("Resto")
            vals.Add(dblPercValue)
            AddSlice(serieComponenti, labels(labels.Count - 1), vals(vals.Count - 1), sTooltip(labels(labels.Count - 1), dblTemp))
        End If

        xmlCurrElement = Nothing
    End Sub

    ''' <summary>
    ''' Same scheme for exposures, with a 5 percent threshold and at most nine own slices; labels
    ''' come from DecodificaEsposizione. With a total of 2000, an exposure with QT 90 has 0.045 and
    ''' is folded into "Resto".
    ''' </summary>
    Private Sub creaGraficoEsposizione(ByVal xmlEsposizione As Chilkat.Xml)
        Dim labels As New List(Of String)
        Dim vals As New List(Of Double)

        Dim xmlCurrElement As Chilkat.Xml

        Dim dblTotValue As Double
        Dim dblPercValue As Double
        Dim dblTemp As Double
        Dim intCounter As Integer
        Dim dblValue As Double
        Dim tmp As String

        'Font
        titoloEsposizioni.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)
        lgndEsposizioni.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 10)
        serieEsposizioni.Font = New Font(System.Drawing.SystemFonts.DefaultFont.Name, 12)

        'Colori
        AddColore(254, 221, 0)
        AddColore(255, 6, 0)
        AddColore(28, 164, 33)
        AddColore(255, 163, 181)
        AddColore(0, 139, 205)
        AddColore(208, 211, 212)
        AddColore(233, 60, 172)
        AddColore(155, 203, 235)
        AddColore(228, 215, 126)
        AddColore(124, 135, 142)
        AddColore(0, 131, 48)
        AddColore(209, 53, 15)
        AddColore(46, 0, 139)
        AddColore(255, 181, 0)
        AddColore(251, 99, 126)
        AddColore(146, 199, 173)
        AddColore(143, 87, 58)
        AddColore(0, 173, 159)

        dblTotValue = Val(xmlEsposizione.GetAttrValue("QT"))
        intCounter = 0
        dblTemp = 0.0

        xmlCurrElement = xmlEsposizione.FirstChild()
        Do Until xmlCurrElement Is Nothing
            dblValue = Val(xmlCurrElement.GetAttrValue("QT"))

            dblPercValue = 0.0
            If dblTotValue > 0 Then
                dblPercValue = dblValue / dblTotValue
            End If

            Dim bAll As Boolean = True
            If dblPercValue < 0.05 Then
                bAll = False
            End If
            If intCounter >= 9 Then
                bAll = False
            End If

            If bAll Then
                tmp = DecodificaEsposizione(xmlCurrElement.Content)
                labels.Add(tmp)
                vals.Add(dblPercValue)
                AddSlice(serieEsposizioni, labels(intCounter), vals(intCounter), sTooltip(tmp, dblValue))
                intCounter = intCounter + 1
            Else
                dblTemp += Val(xmlCurrElement.GetAttrValue("QT"))
            End If

            If xmlCurrElement.NextSibling2() = False Then
                Exit Do
            End If
        Loop

        If dblTemp > 0.0 AndAlso dblTotValue > 0 Then
            dblPercValue = dblTemp / dblTotValue

            labels.Add("Resto")
            vals.Add(dblPercValue)
            AddSlice(serieEsposizioni, labels(labels.Count - 1), vals(vals.Count - 1), sTooltip(labels(labels.Count - 1), dblTemp))
        End If

        chartTipoComp.ChartAreas.First.AxisY.LabelStyle.Format = "F2"

        xmlCurrElement = Nothing
    End Sub


    ''' <summary>
    ''' Appends one RGB entry to the shared palette.
    ''' </summary>
    Private Sub AddColore(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer)
        Dim fetta As New Colori
        fetta.R = R
        fetta.G = G
        fetta.B = B
        ColorList.Add(fetta)
    End Sub

    ''' <summary>
    ''' Adds one slice, coloured from ColorList at the point's index. Each channel is capped at 205
    ''' so that adding 50 for the gradient's secondary colour stays within the 0 to 255 range that
    ''' FromArgb accepts: (254, 221, 0) becomes (205, 205, 0), with secondary colour (255, 255, 50).
    ''' The label shows the Y value as a percentage, the legend shows the name, and the tooltip
    ''' shows the absolute QT.
    ''' </summary>
    Private Sub AddSlice(serie As Series, ByVal nome As String, ByVal valore As Double, ByVal tTip As String)
        Dim iEndIdx As Integer
        Dim R, G, B As Integer
        serie.Points.AddXY(nome, valore)
        iEndIdx = serie.Points.Count - 1
        R = Me.ColorList(iEndIdx).R
        G = Me.ColorList(iEndIdx).G
        B = Me.ColorList(iEndIdx).B
        If R > 205 Then R = 205
        If G > 205 Then G = 205
        If B > 205 Then B = 205
        serie.Points(iEndIdx).Color = System.Drawing.Color.FromArgb(R, G, B)
        serie.Points(iEndIdx).BackSecondaryColor = System.Drawing.Color.FromArgb(R + 50, G + 50, B + 50)
        'Label
        serie.Points(iEndIdx).Label = serie.Points(iEndIdx).YValues(0).ToString("P2")
        serie.Points(iEndIdx).LabelForeColor = System.Drawing.Color.FromArgb(R, G, B)
        'LegendText
        serie.Points(iEndIdx).LegendText = serie.Points(iEndIdx).AxisLabel
        'Tooltip
        serie.Points(iEndIdx).ToolTip = tTip
        'PieLineColor
        serie.Points(iEndIdx).CustomProperties = "PieLabelStyle=Outside, PieLineColor=" & R & ";" & G & ";" & B & ", LabelsHorizontalLineSize=0.1, LabelsRadialLineSize=0.5"
    End Sub

    ''' <summary>
    ''' Formats an absolute QT for a tooltip: under 1000 as whole watts, otherwise in kilowatts with
    ''' two decimals. For example, 850 gives "name: 850 W" and 12345 gives "name: 12,35 kW", using
    ''' the current culture's separators.
    ''' </summary>
    Private Function sTooltip(ByVal sString As String, ByVal dValue As Double) As Object
        Dim sVal As String

        If dValue < 1000 Then
            sVal = Format(dValue, "0") & " W"
        Else
            sVal = Format(dValue / 1000, "0.00") & " kW"
        End If

        sTooltip = sString & ": " & sVal
    End Function

#End Region

#Region "PreDispersione"

    ''' <summary>
    ''' Copies every Elemento from each Ambiente of each Zona under
    ''' Carico_Termico_Di_Progetto|Impianto into a new flat document, and sums their QT values into
    ''' dblTotQT. The ByRef total is reset to 0 first, so the caller's previous value is always
    ''' overwritten. If xml12831 or the path is missing, it returns an empty document and a total of
    ''' 0, which the callers' NumChildren and total checks handle.
    ''' </summary>
    Private Function xmlSelezioneElementi(ByRef dblTotQT As Double, Optional sIDImpianto As String = "", Optional sIDZona As String = "", Optional sIDLocale As String = "") As Chilkat.Xml
        Dim xmlOut As New Chilkat.Xml
        Dim xmlImpianto As Chilkat.Xml
        Dim xmlZona As Chilkat.Xml
        Dim xmlAmbiente As Chilkat.Xml
        Dim xmlElemento As Chilkat.Xml
        Dim xmlQT As Chilkat.Xml

        dblTotQT = 0.0

        If Not xml12831 Is Nothing Then

            ' The pipe-separated string is a path through nested tags, resolved by
            ' XMLPointerToPath.
            xmlImpianto = XMLPointerToPath(xml12831, "Carico_Termico_Di_Progetto|Impianto")

            If Not xmlImpianto Is Nothing Then
                ' FindChild returns the first child with that tag; later zones are reached through
                ' NextSibling and filtered by tag.
                xmlZona = xmlImpianto.FindChild("Zona")
                While Not xmlZona Is Nothing
                    If xmlZona.Tag = "Zona" Then
                        xmlAmbiente = xmlZona.FindChild("Ambiente")
                        While Not xmlAmbiente Is Nothing

                            If xmlAmbiente.Tag = "Ambiente" Then
                                xmlElemento = xmlAmbiente.FindChild("Elemento")
                                While Not xmlElemento Is Nothing

                                    If xmlElemento.Tag = "Elemento" Then
                                        xmlQT = xmlElemento.FindChild("QT")
                                        ' The total is summed through LoadNum, the same conversion
                                        ' the tables use for each element's QT.
                                        dblTotQT += LoadNum(xmlQT.Content)
                                        ' Each element is copied into xmlOut, which the tables
                                        ' then sort and read.
                                        XMLCopyTree(xmlElemento, xmlOut)
                                    End If

                                    xmlElemento = xmlElemento.NextSibling
                                End While
                            End If

                            xmlAmbiente = xmlAmbiente.NextSibling
                        End While
                    End If

                    xmlZona = xmlZona.NextSibling
                End While
            End If
        End If

        xmlQT = Nothing
        xmlElemento = Nothing
        xmlAmbiente = Nothing
        xmlZona = Nothing
        xmlImpianto = Nothing

        Return xmlOut
    End Function

    ''' <summary>
    ''' Groups the flattened elements three ways in one pass, by Esposizione, Codice and
    ''' Tipo_Di_Componente. Each scratch document gets one child per distinct value, with that value
    ''' as its content and the summed QT as its QT attribute. Each scratch list is then moved into
    ''' its output in descending QT order, and the grand total is written on all three outputs.
    ''' Example: elements E 100, E 50 and N 200 give scratch children E:150 and N:200, then an
    ''' output ordered N, E with QT 350.
    ''' </summary>
    Private Sub xmlRaggruppamento(ByRef xmlEsposizione As Chilkat.Xml, ByRef xmlComponente As Chilkat.Xml, ByRef xmlTipoComponente As Chilkat.Xml, ByRef xmlsrc As Chilkat.Xml)
        Dim xmlEspos As New Chilkat.Xml
        Dim xmlCompo As New Chilkat.Xml
        Dim xmlTipoComp As New Chilkat.Xml

        Dim work As Chilkat.Xml
        Dim xmlDstTemp As Chilkat.Xml
        Dim sDstAttrib As String
        Dim sTemp As String
        Dim sDstQT As String
        Dim dTmp As Double
        Dim dDstAttrib As Double
        Dim dblQTTot As Double = 0.0

        xmlEspos.Clear()
        xmlCompo.Clear()
        xmlTipoComponente.Clear()

        ' With no source children nothing is written, so the outputs carry no QT attribute and the
        ' chart methods read a total of 0.
        If Not xmlsrc.NumChildren = 0 Then
            'Scrivo nuova struttura		
            work = xmlsrc.GetSelf()
            work.FirstChild2()

            'Ciclo elementi sorgente: estraggo dati
            While Not work Is Nothing
                sTemp = work.GetChildContent("QT")
                ' An empty QT counts as 0 in the sums, but a group's first element stores its raw
                ' QT text as the group's initial attribute.
                If Len(sTemp) > 0 Then
                    dDstAttrib = Val(sTemp)
                Else
                    dDstAttrib = 0.0
                End If
                'Totale generale
                dblQTTot += dDstAttrib


                'Esposizione	
                sDstAttrib = work.GetChildContent("Esposizione")
                ' The group is looked up by exact content, so elements with the same exposure text
                ' fall into the same child.
                xmlDstTemp = xmlEspos.GetChildWithContent(sDstAttrib)
                If xmlDstTemp Is Nothing Then
                    xmlEspos.NewChild("Esposizione", sDstAttrib).AddAttribute("QT", sTemp)
                Else
                    ' Existing group: parse its stored sum, add this element's QT and write the
                    ' result back as the attribute text.
                    sDstQT = xmlDstTemp.GetAttrValue("QT")
                    If Len(sDstQT) > 0 Then
                        dTmp = Val(sDstQT)
                    Else
                        dTmp = 0.0
                    End If
                    dTmp = dTmp + dDstAttrib
                    xmlDstTemp.UpdateAttribute("QT", ReplaceComma(dTmp))
                End If

                'Componente
                sDstAttrib = work.GetChildContent("Codice")
                xmlDstTemp = xmlCompo.GetChildWithContent(sDstAttrib)
                If xmlDstTemp Is Nothing Then
                    With xmlCompo.NewChild("Codice", sDstAttrib)
                        .AddAttribute("QT", sTemp)
                        ' The description comes from the first element seen with this code; later
                        ' elements with the same code only add to its QT.
                        .AddAttribute("Descrizione", work.FindChild("Descrizione").Content)
                    End With
                Else
                    sDstQT = xmlDstTemp.GetAttrValue("QT")
                    If Len(sDstQT) > 0 Then
                        dTmp = Val(sDstQT)
                    Else
                        dTmp = 0.0
                    End If
                    dTmp = dTmp + dDstAttrib
                    xmlDstTemp.UpdateAttribute("QT", ReplaceComma(dTmp))
                End If

                'Tipo Componente
                sDstAttrib = work.GetChildContent("Tipo_Di_Componente")
                xmlDstTemp = xmlTipoComp.GetChildWithContent(sDstAttrib)
                If xmlDstTemp Is Nothing Then
                    xmlTipoComp.NewChild("Tipo_Di_Componente", sDstAttrib).AddAttribute("QT", sTemp)
                Else
                    sDstQT = xmlDstTemp.GetAttrValue("QT")
                    If Len(sDstQT) > 0 Then
                        dTmp = Val(sDstQT)
                    Else
                        dTmp = 0.0
                    End If
                    dTmp = dTmp + dDstAttrib
                    xmlDstTemp.UpdateAttribute("QT", ReplaceComma(dTmp))
                End If

                ' When NextSibling2 reports the last sibling, work is set to Nothing so the outer
                ' While ends.
                If work.NextSibling2 = False Then
                    work = Nothing
                End If
            End While

            'Ordino ed estraggo Esposizione
            xmlEsposizione.Clear()
            ' Selection sort: each pass scans the remaining children, keeps the one with the
            ' largest QT (with >=, the later of two equal values wins), and moves it to the
            ' output. The loop relies on AddChildTree transferring the node out of xmlEspos, which
            ' shrinks NumChildren on every pass.
            While xmlEspos.NumChildren > 0
                xmlDstTemp = Nothing
                work = xmlEspos.GetSelf()
                work.FirstChild2()
                ' The running maximum starts at 0, so a child with QT 0 can still be picked, but
                ' when only negative values remain nothing is found and the pass exits, leaving
                ' those children out of the output.
                dDstAttrib = 0.0
                dTmp = 0.0
                Do While Not work Is Nothing
                    dTmp = Val(work.GetAttrValue("QT"))
                    If dTmp >= dDstAttrib Then
                        dDstAttrib = dTmp
                        xmlDstTemp = work.GetSelf()
                    End If
                    If work.NextSibling2 = False Then
                        work = Nothing
                    End If
                Loop
                If xmlDstTemp Is Nothing Then
                    'non ho trovato, esco
                    Exit While
                End If
                ' Children are appended in the order found, so the output runs from the largest QT
                ' down.
                xmlEsposizione.AddChildTree(xmlDstTemp)
            End While

            'Ordino ed estraggo Componente
            xmlComponente.Clear()
            While xmlCompo.NumChildren > 0
                xmlDstTemp = Nothing
                work = xmlCompo.GetSelf()
                work.FirstChild2()
                dDstAttrib = 0.0
                dTmp = 0.0
                Do While Not work Is Nothing
                    dTmp = Val(work.GetAttrValue("QT"))
                    If dTmp >= dDstAttrib Then
                        dDstAttrib = dTmp
                        xmlDstTemp = work.GetSelf()
                    End If
                    If work.NextSibling2 = False Then
                        work = Nothing
                    End If
                Loop
                If xmlDstTemp Is Nothing Then
                    'non ho trovato, esco
                    Exit While
                End If
                xmlComponente.AddChildTree(xmlDstTemp)
            End While

            'Ordino ed estraggo Tipo Componente
            xmlTipoComponente.Clear()
            While xmlTipoComp.NumChildren > 0
                xmlDstTemp = Nothing
                work = xmlTipoComp.GetSelf()
                work.FirstChild2()
                dDstAttrib = 0.0
                dTmp = 0.0
                Do While Not work Is Nothing
                    dTmp = Val(work.GetAttrValue("QT"))
                    If dTmp >= dDstAttrib Then
                        dDstAttrib = dTmp
                        xmlDstTemp = work.GetSelf()
                    End If
                    If work.NextSibling2 = False Then
                        work = Nothing
                    End If
                Loop
                If xmlDstTemp Is Nothing Then
                    'non ho trovato, esco
                    Exit While
                End If
                xmlTipoComponente.AddChildTree(xmlDstTemp)
            End While

            'Totale generale
            xmlEsposizione.AddAttribute("QT", ReplaceComma(dblQTTot))
            xmlComponente.AddAttribute("QT", ReplaceComma(dblQTTot))
            xmlTipoComponente.AddAttribute("QT", ReplaceComma(dblQTTot))

            work = Nothing
            xmlDstTemp = Nothing

            xmlEspos = Nothing
            xmlCompo = Nothing
            xmlTipoComp = Nothing
        End If
    End Sub

#End Region

#End Region

#Region "Stampa"
    ''' <summary>
    ''' Asks for a PDF file name, renders the grid on the selected tab into a landscape PDF through
    ''' GridExport, and saves it to the chosen file. The wait cursor is shown from the render until
    ''' the save attempt ends. A failure while opening or writing the file is reported in a message
    ''' box, and the stream is closed in every case.
    ''' </summary>
    Public Sub Stampa()

        Dim sfd As New SaveFileDialog
        sfd.FileName = "Risultati 12831"
        sfd.Filter = "PDF files (*.pdf)|*.pdf"
        ' ShowDialog returns a nullable Boolean; Value is True only when the user confirmed a
        ' file.
        If sfd.ShowDialog().Value Then

            Mouse.OverrideCursor = Cursors.Wait

            Dim doc As New C1PdfDocument
            ' Landscape orientation, with the grid scaled to the page width below, gives the wide
            ' grids more room per page.
            doc.Landscape = True

            ' disable compression to speed up export 
            ' (if size is not an issue)
            doc.Compression = CompressionLevel.NoCompression

            'oggetto che specifica le opzioni di esportazione
            Dim op = New PdfExportOptions
            op.Margin = New Thickness(16)

            ' scale grid to fit page width
            op.ScaleMode = ScaleMode.PageWidth

            ' Only tab indexes 0 to 2 render a grid; any other index saves a document with nothing
            ' rendered.
            If tab12831.SelectedIndex = 0 Then
                'Dispersione Locali
                op.DocumentTitle = "Dispersione Locale"
                GridExport.RenderGrid(doc, grdLocale, op)
            ElseIf tab12831.SelectedIndex = 1 Then
                'Dispersione Componente
                op.DocumentTitle = "Dispersione Componente"
                GridExport.RenderGrid(doc, grdComponente, op)
            ElseIf tab12831.SelectedIndex = 2 Then
                'Dispersione Esposizione
                op.DocumentTitle = "Dispersione Esposizione"
                GridExport.RenderGrid(doc, grdEsposizione, op)
            End If


            ' get stream to save from dialog
            Dim stream As Stream = Nothing
            Try
                ' OpenFile creates or overwrites the file chosen in the dialog.
                stream = sfd.OpenFile()
                If stream IsNot Nothing Then
                    doc.Save(stream)
                End If
            Catch ex As Exception
                MessageBox.Show("Problema sul file. Errore originale: " & ex.Message)
            Finally
                ' The Finally block closes the stream even when saving threw and the error was
                ' shown.
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try

            ' Restores the normal cursor after the save attempt, whether or not it succeeded.
            Mouse.OverrideCursor = Nothing

        End If
    End Sub
#End Region

End Class
