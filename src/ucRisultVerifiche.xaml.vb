Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports Microsoft.Win32
Imports C1.WPF.FlexGrid
Imports C1.WPF.Pdf
Imports C1.WPF

Partial Public Class ucRisultVerifiche
    Inherits UserControl

#Region "Dichiarazioni"
    ''' <summary>
    ''' These are set by the host before the control loads. A non-empty guidZona switches every
    ''' table from whole-building values to that zone.
    ''' </summary>
    Public guidEdif As String = ""
    ''' <summary>
    ''' Either guid lets the load go ahead. With guidZona set, the summary and near-zero grids read
    ''' the matching Zona node and the gglsh grid scans only that zone's rooms. The transmittance
    ''' grid is then bound to an empty list.
    ''' </summary>
    Public guidZona As String = ""

    ''' <summary>
    ''' Holds the calculation results for the current load. The Loaded handler points it at xmlResP.
    ''' After that, caricaDatiVer uses it as the fallback source of Requisiti_Minimi, and
    ''' caricaTrasmittanzaMedia reads the component tables from it.
    ''' </summary>
    Dim xmlRisultati As New Chilkat.Xml
    ''' <summary>
    ''' Both lists are rebuilt on each load and bound to grdGglsh and grdTrasm.
    ''' </summary>
    Dim lstGglsh As New ObservableCollection(Of cGglsh)
    ''' <summary>
    ''' caricaTrasmittanzaMedia replaces this instance instead of clearing it. The grid therefore
    ''' has to be rebound to the new object after each load, or it would keep showing the old list.
    ''' </summary>
    Dim lstUMedia As New ObservableCollection(Of cTmedia)
#End Region

#Region "Control"
    ''' <summary>
    ''' The results tab stays collapsed unless three things hold: a building or zone guid was set
    ''' before loading, the project exists, and the result document exists.
    ''' </summary>
    Private Sub ucRisultVerifiche_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Collapsing first means that if any check below fails, even on a second load of the same
        ' control, no results from an earlier load stay visible.
        tabRisult.Visibility = Visibility.Collapsed
        ' guidEdif is read only in this test. The tables below find the building through the
        ' project and result documents, not through this value. VB's Or evaluates both sides,
        ' which costs nothing here because both are plain string comparisons.
        If guidEdif <> "" Or guidZona <> "" Then
            ' Only the presence of xmlPrj is tested here. The loaders then read xmlResP, xmlResPEr
            ' and xmlProgetto, and this test checks none of them.
            If xmlPrj IsNot Nothing Then
                ' From here on the field refers to xmlResP, so no loader uses the Chilkat.Xml
                ' created in the field's declaration.
                xmlRisultati = xmlResP
                If xmlRisultati IsNot Nothing Then
                    ' The processing date is shown as stored in the results, without reformatting.
                    labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")
                    ' All four grids are filled before the tab control becomes visible, so the
                    ' user never sees them half-built. CaricaDati also decides which of the four
                    ' tabs are shown.
                    CaricaDati()
                    ' Visibility is switched on only after CaricaDati returns. When the results
                    ' document is missing, the tab stays collapsed from the first step.
                    tabRisult.Visibility = Visibility.Visible
                End If
            End If
        End If
    End Sub

    Private Sub grdVerif_Loaded(sender As Object, e As RoutedEventArgs) Handles grdVerif.Loaded
        ' All four grids use the same 30-unit header row. Keep the values equal so the tabs look
        ' alike.
        grdVerif.ColumnHeaders.Rows(0).Height = 30
    End Sub

    Private Sub grdVerifZero_Loaded(sender As Object, e As RoutedEventArgs) Handles grdVerifZero.Loaded
        grdVerifZero.ColumnHeaders.Rows(0).Height = 30
    End Sub

    Private Sub grdTrasm_Loaded(sender As Object, e As RoutedEventArgs) Handles grdTrasm.Loaded
        grdTrasm.ColumnHeaders.Rows(0).Height = 30
    End Sub

    Private Sub grdGglsh_Loaded(sender As Object, e As RoutedEventArgs) Handles grdGglsh.Loaded
        grdGglsh.ColumnHeaders.Rows(0).Height = 30
    End Sub
#End Region

#Region "Popolamento dati"

    ''' <summary>
    ''' All tables are loaded first, then tab visibility is set. The near-zero grid is filled only
    ''' when the project flags the building as nearly-zero-energy.
    ''' </summary>
    Private Sub CaricaDati()
        ' Each of the three loaders reads its own document and fills its own grid. None of them
        ' relies on another's output.
        caricaDatiVer()
        caricaDatiTrasm()
        caricaDatiGglsh()
        ' Option Compare Text makes this and every other string comparison in the file
        ' case-insensitive, so "true" or "TRUE" also shows the near-zero tab.
        If XMLValueFromPath(xmlProgetto, "Dati_Generali|Edificio_Energia_Quasi_Zero") = "True" Then
            ' caricaDatiZero runs only on this branch. When the flag is not set, the near-zero
            ' grid is not cleared and keeps whatever rows it held before; it is only hidden.
            caricaDatiZero()
            ' The tab becomes visible only after its grid has been rebuilt.
            tabZero.Visibility = Visibility.Visible
        Else
            tabZero.Visibility = Visibility.Collapsed
        End If

        ' For the reference building the transmittance and gglsh tabs are hidden. Their data was
        ' already loaded above, so those grids are filled all the same.
        If TAG_ED = "Edificio_Riferimento" Then
            tabTrasm.Visibility = Visibility.Collapsed
            tabGglsh.Visibility = Visibility.Collapsed
        Else
            ' Any other TAG_ED value, an empty one included, shows both tabs.
            tabTrasm.Visibility = Visibility.Visible
            tabGglsh.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Builds the minimum-requirements summary as a flat run of grouped rows with three columns:
    ''' description in 0, unit in 1, and value or outcome in 2. Numeric cells are parsed with
    ''' LoadNum and written as formatted text. Outcome cells copy the stored text unchanged.
    ''' </summary>
    Private Sub caricaDatiVer()
        ' Minimum-requirement results come from xmlResPEr when its Requisiti_Minimi has at least
        ' two children. Otherwise the Requisiti_Minimi child of xmlRisultati is used, including
        ' when xmlResPEr has no such node.
        Dim xmlRis As Chilkat.Xml = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")
        Dim xmlTmp As Chilkat.Xml
        ' Reused for every numeric cell. Each value is parsed into it and then formatted straight
        ' into the row's third column.
        Dim nVal As Double
        ' Reassigned for every row. Once a new row is created, earlier rows can be reached only
        ' through grdVerif.Rows.
        Dim Gru As GroupRow

        ' The grid is cleared even when neither document has a Requisiti_Minimi. In that case the
        ' summary tab shows an empty grid, not earlier results.
        grdVerif.Rows.Clear()
        If xmlRis Is Nothing Then
            ' The fallback reads the Requisiti_Minimi child directly under the root of the results
            ' document.
            xmlRis = xmlRisultati.GetChildWithTag("Requisiti_Minimi")
        Else
            ' For example, a Requisiti_Minimi with no children or a single child falls back to the
            ' results document. One with two or more children is used as it is.
            If xmlRis.NumChildren < 2 Then
                xmlRis = xmlRisultati.GetChildWithTag("Requisiti_Minimi")
            End If
        End If
        ' A zone is picked by its guid attribute. With no zone set, the Edificio node supplies the
        ' whole-building values.
        If guidZona <> "" Then
            ' The search runs only when a results node was found. With none, xmlTmp is left
            ' unassigned, and the block below is skipped because it tests the same node.
            If xmlRis IsNot Nothing Then xmlTmp = xmlRis.SearchForAttribute(xmlRis, "Zona", "guid", guidZona)
        Else
            ' With no zone set, the Edificio child of the chosen Requisiti_Minimi supplies every
            ' value read below.
            xmlTmp = XMLPointerToPath(xmlRis, "Edificio")
        End If
        ' Heating, cooling, global and other-check sections are always added. ACS, ventilation,
        ' lighting and transport sections appear only when their Incluso flag is "True".
        If xmlRis IsNot Nothing Then
            'Riscaldamento
            Gru = New GroupRow
            ' Each row is added to the grid before its cells are filled. Level 0 is the section
            ' header, level 1 the index title, and level 2 its Valore, Limite and Verifica lines.
            ' Only level-0 rows get explicit brushes.
            grdVerif.Rows.Add(Gru)
            ' SteelBlue with white text marks a section header. Every level-0 row in this method
            ' and in caricaDatiZero uses the same pair.
            Gru.Background = Media.Brushes.SteelBlue
            Gru.Foreground = Media.Brushes.White
            Gru.Level = 0
            ' Header rows carry the section name in column 0 and empty strings in the other two,
            ' so no unit or value appears on them.
            Gru(0) = "Riscaldamento"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Indice di prestazione termica utile per il riscaldamento. EP<sub>H,nd</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            ' A bracketed unit marks an energy index per square metre. Efficiency rows put "-"
            ' here instead, and title rows leave the column empty.
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Valore"))
            ' N03 means three decimals with group separators in the current culture. For example,
            ' 1234.5 shows as 1,234.500 in en-US and 1.234,500 in it-IT.
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Limite"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Verifica"
            Gru(1) = ""
            ' The Verifica row shows the stored outcome text itself, such as Positiva or Negativa.
            ' Nothing is computed from the Valore and Limite shown above it.
            Gru(2) = XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Verifica")
            Select Case XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Verifica")
                Case "Positiva"

                Case "Negativa"

            End Select
            ' The heating header and the EP_H,nd rows are always shown. The efficiency and
            ' EP_H,nren rows appear only when Riscaldamento|Incluso is "True".
            If XMLValueFromPath(xmlTmp, "Riscaldamento|Incluso") = "True" Then
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                ' The efficiency is a ratio, which is why its rows put "-" in the unit column
                ' instead of a bracketed unit.
                Gru(0) = "Efficienza media stagionale dell'impianto di climatizzazione invernale, η<sub>H</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = ""
                Gru(2) = XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Verifica")
                ' EP_H,nren lists only Valore and Limite. Unlike EP_H,nd and the efficiency above,
                ' no Verifica row follows it.
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione energetica per la climatizzazione invernale. EP<sub>H,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'ACS
            If XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Incluso") = "True" Then
                ' When ACS Incluso is anything but "True", the whole ACS section, header included,
                ' is left out and the next section follows directly.
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                ' The header shows the node name as it is, underscores included.
                Gru(0) = "Acqua_Calda_Sanitaria"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Efficienza media stagionale dell'impianto di produzione dell'acqua calda sanitaria, ɳ<sub>W</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = ""
                Gru(2) = XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Verifica")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                ' Like the heating EP index, EP_W,nren has no Verifica row.
                Gru(0) = "Indice di prestazione energetica per la produzione dell'acqua calda sanitaria. EP<sub>W,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'Ventilazione
            If XMLValueFromPath(xmlTmp, "Ventilazione|Incluso") = "True" Then
                ' Ventilation adds only its EP index, with Valore and Limite rows. It has no
                ' efficiency block and no Verifica row.
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Ventilazione"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione energetica per la ventilazione EP<sub>V,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Ventilazione|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Ventilazione|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'Raffrescamento
            Gru = New GroupRow
            ' Cooling is always listed after ventilation, whatever the Incluso flags of the
            ' earlier sections say.
            grdVerif.Rows.Add(Gru)
            Gru.Background = Media.Brushes.SteelBlue
            Gru.Foreground = Media.Brushes.White
            Gru.Level = 0
            Gru(0) = "Raffrescamento"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Indice di prestazione termica utile per il raffrescamento, EP<sub>C,nd</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Valore"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Limite"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            ' This outcome row reads Ep_invol|Verifica, the same kind of node that heating shows
            ' under the label Verifica. Here the label is Qualita_Prestazionale.
            Gru(0) = "Qualita_Prestazionale"
            Gru(1) = "-"
            Gru(2) = XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Verifica")
            ' The cooling header and the EP_C,nd rows are always shown. The efficiency and
            ' EP_C,nren rows depend on Raffrescamento|Incluso.
            If XMLValueFromPath(xmlTmp, "Raffrescamento|Incluso") = "True" Then
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Efficienza media stagionale dell'impianto di climatizzazione estiva, ɳ<sub>C</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                ' Outcome rows in the cooling, global and other-check sections put "-" in the unit
                ' column. The heating and ACS outcome rows leave it empty.
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Verifica")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione energetica per la climatizzazione estiva. EP<sub>C,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'Illuminazione
            If XMLValueFromPath(xmlTmp, "Illuminazione|Incluso") = "True" Then
                ' Lighting and transport each add a single EP index with Valore and Limite, and
                ' only when their own Incluso flag is "True".
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Illuminazione"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione energetica per l'illuminazione artificiale, EP<sub>L,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Illuminazione|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Illuminazione|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'Trasporto
            If XMLValueFromPath(xmlTmp, "Trasporto|Incluso") = "True" Then
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Trasporto"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione energetica del servizio per il trasporto di persone e cose, EP<sub>T,nren</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Trasporto|EP|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerif.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Trasporto|EP|Limite"))
                Gru(2) = nVal.ToString("N03")
            End If
            'Globale
            Gru = New GroupRow
            ' Globale is always added. It lists two global indices: the non-renewable one without
            ' a Verifica row and the total one with it.
            grdVerif.Rows.Add(Gru)
            Gru.Background = Media.Brushes.SteelBlue
            Gru.Foreground = Media.Brushes.White
            Gru.Level = 0
            Gru(0) = "Globale"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Indice di prestazione energetica globale dell'edificio, EP<sub>gl(nren)</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EP|Valore"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EP|Limite"))
            Gru(2) = nVal.ToString("N03")

            ' EP_gl(tot) reads the EPglTot node, while EP_gl(nren) above reads Globale|EP.
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Indice di prestazione energetica globale dell'edificio, EP<sub>gl(tot)</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EPglTot|Valore"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EPglTot|Limite"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Verifica"
            Gru(1) = "-"
            Gru(2) = XMLValueFromPath(xmlTmp, "Globale|EPglTot|Verifica")
            'Altre verifiche
            Gru = New GroupRow
            ' The other checks are read from Globale|Altre_Verifiche, not from a node of their
            ' own, yet they get their own SteelBlue header in this grid.
            grdVerif.Rows.Add(Gru)
            Gru.Background = Media.Brushes.SteelBlue
            Gru.Foreground = Media.Brushes.White
            Gru.Level = 0
            Gru(0) = "Altre verifiche"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Coefficiente medio globale di scambio termico per trasmissione per unità di superficie disperdente, H'<sub>T</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            Gru(1) = "[kWh/m²]"
            ' The H'T Valore, Limite and Verifica rows all come from the VerificaH1T node, and
            ' both numbers use three decimals.
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Valore"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "[kWh/m²]"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Limite"))
            Gru(2) = nVal.ToString("N03")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Verifica"
            Gru(1) = "-"
            Gru(2) = XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Verifica")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            Gru(0) = "Area solare equivalente estiva per unità di superficie utile, A<sub>sol,est</sub>/A<sub>sup,utile</sub>"
            Gru(1) = ""
            Gru(2) = ""
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Valore"
            Gru(1) = "-"
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Valore"))
            ' The solar-area ratio uses four decimals because its values are small. For example,
            ' 0.03127 shows as 0.0313.
            Gru(2) = nVal.ToString("N04")
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Limite"
            Gru(1) = "-"
            ' The limit is parsed before the zero test below, so a limit that parses as zero shows
            ' as a dash, not a number.
            nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Limite"))
            ' A zero limit is shown as "-" rather than as 0.0000.
            If nVal = 0 Then
                Gru(2) = "-"
            Else
                Gru(2) = nVal.ToString("N04")
            End If
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 2
            Gru(0) = "Verifica"
            Gru(1) = "-"
            ' The ASolEst outcome comes straight from the stored Verifica text. Showing a dash for
            ' a zero limit above does not change it.
            Gru(2) = XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Verifica")
            Dim richiesta As String
            ' An ambitoDiIntervento above 3 skips the mass check entirely and reports it as not
            ' required. At 3 or below, VerificaMassa decides, using the fixed wall giacitura passed
            ' here.
            If ambitoDiIntervento > 3 Then
                ' Setting richiesta to "No" here is what makes the row below read "Non richiesta"
                ' without calling VerificaMassa.
                richiesta = "No"
            Else
                Dim giacitura = "Verticale verso l'esterno, gli ambienti non climatizzati o contro terra"
                Dim irradianzaMax As Single
                Dim verificaMs As String
                Dim massa As Single
                Dim zn As String
                Dim limiteMS As Single = 290
                VerificaMassa(irradianzaMax, richiesta, giacitura, limiteMS, verificaMs, massa, zn)
            End If
            Gru = New GroupRow
            grdVerif.Rows.Add(Gru)
            Gru.Level = 1
            ' This title row carries the outcome in its own value column and has no level-2 rows
            ' under it.
            Gru(0) = "Verifica massa superficiale Ms o trasmittanza termica periodica YIE richiesta:"
            Gru(1) = ""
            ' Only a richiesta equal to "Si" shows "Richiesta". Under Option Compare Text the match
            ' ignores case. Any other value, including one VerificaMassa leaves unset, shows "Non
            ' richiesta".
            Gru(2) = IIf(richiesta = "Si", "Richiesta", "Non richiesta")

            ' By this point every cell holds plain text, so the selected node is no longer needed.
            xmlTmp = Nothing

            ' The cell factory is assigned after all rows are in place, and only when results were
            ' found.
            grdVerif.CellFactory = New RisVerificheCellFactory  'Formatting 
        End If
    End Sub

    ''' <summary>
    ''' Builds the nearly-zero-energy checks in grdVerifZero with the same three-column grouped
    ''' layout as the summary. The sections here are fixed, and renewable-source coverage comes at
    ''' the end.
    ''' </summary>
    Private Sub caricaDatiZero()
        ' Near-zero results are read from xmlResPEr only, without the xmlRisultati fallback the
        ' summary uses.
        Dim xmlRis As Chilkat.Xml = XMLPointerToPath(xmlResPEr, "Edificio_Zero")
        Dim xmlTmp As Chilkat.Xml
        Dim nVal As Double
        Dim Gru As GroupRow

        ' Without an Edificio_Zero node, the grid is not cleared and keeps whatever it held.
        If xmlRis IsNot Nothing Then
            grdVerifZero.Rows.Clear()
            If guidZona <> "" Then
                ' Here xmlRis needs no null test, because this whole block runs only when
                ' Edificio_Zero was found. If xmlTmp ends up Nothing, the test below skips every
                ' row and the grid stays empty after the clear.
                xmlTmp = xmlRis.SearchForAttribute(xmlRis, "Zona", "guid", guidZona)
            Else
                xmlTmp = XMLPointerToPath(xmlRis, "Edificio")
            End If
            ' Unlike the summary, the heating efficiency rows here are shown regardless of
            ' Incluso. For ACS only the efficiency rows are listed, not its EP. There are no
            ' ventilation, lighting or transport sections.
            If xmlTmp IsNot Nothing Then
                'Riscaldamento
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Riscaldamento"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione termica utile per il riscaldamento. EP<sub>H,nd</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                ' Values use the same N03 pattern as the summary, so both grids show the same
                ' figures for the same node.
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                ' Here the heating Ep_invol outcome is labelled Qualita_Prestazionale, while the
                ' summary labels the same node Verifica.
                Gru(0) = "Qualita_Prestazionale"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Riscaldamento|Ep_invol|Verifica")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                ' In this grid no EP_H,nren index follows the heating efficiency. The heating
                ' section ends with the efficiency's Verifica row.
                Gru(0) = "Efficienza media stagionale dell'impianto di climatizzazione invernale, ɳ<sub>H</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Riscaldamento|Etagms|Verifica")
                'ACS
                If XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Incluso") = "True" Then
                    ' The ACS section adds a header, an efficiency title and three rows, or
                    ' nothing at all when Incluso is not "True".
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Background = Media.Brushes.SteelBlue
                    Gru.Foreground = Media.Brushes.White
                    Gru.Level = 0
                    Gru(0) = "Acqua_Calda_Sanitaria"
                    Gru(1) = ""
                    Gru(2) = ""
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 1
                    Gru(0) = "Efficienza media stagionale dell'impianto di produzione dell'acqua calda sanitaria, ɳ<sub>W</sub>"
                    Gru(1) = ""
                    Gru(2) = ""
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Valore"
                    Gru(1) = "-"
                    nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Valore"))
                    Gru(2) = nVal.ToString("N03")
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Limite"
                    Gru(1) = "-"
                    nVal = LoadNum(XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Limite"))
                    Gru(2) = nVal.ToString("N03")
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Verifica"
                    Gru(1) = "-"
                    Gru(2) = XMLValueFromPath(xmlTmp, "Acqua_Calda_Sanitaria|Etagms|Verifica")
                End If
                'Raffrescamento
                Gru = New GroupRow
                ' The cooling section is always present, whether or not the ACS section was added
                ' before it.
                grdVerifZero.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Raffrescamento"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Indice di prestazione termica utile per il raffrescamento, EP<sub>C,nd</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                ' Unlike the summary, this grid labels the cooling Ep_invol outcome Verifica.
                Gru(2) = XMLValueFromPath(xmlTmp, "Raffrescamento|Ep_invol|Verifica")
                ' Only the cooling efficiency rows depend on Raffrescamento|Incluso. The EP_C,nd
                ' rows above are always shown.
                If XMLValueFromPath(xmlTmp, "Raffrescamento|Incluso") = "True" Then
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 1
                    Gru(0) = "Efficienza media stagionale dell'impianto di climatizzazione estiva, ɳ<sub>C</sub>"
                    Gru(1) = ""
                    Gru(2) = ""
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Valore"
                    Gru(1) = "-"
                    nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Valore"))
                    Gru(2) = nVal.ToString("N03")
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Limite"
                    Gru(1) = "-"
                    nVal = LoadNum(XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Limite"))
                    Gru(2) = nVal.ToString("N03")
                    Gru = New GroupRow
                    grdVerifZero.Rows.Add(Gru)
                    Gru.Level = 2
                    Gru(0) = "Verifica"
                    Gru(1) = "-"
                    Gru(2) = XMLValueFromPath(xmlTmp, "Raffrescamento|Etagms|Verifica")
                End If
                'Globale
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Globale"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                ' The requirement is part of the title text. The value column holds only the
                ' Positiva or Negativa outcome.
                Gru(0) = "Potenza rinnovabili:20W/m² di superficie in pianta"
                Gru(1) = ""
                ' Anything other than "True", including a missing node, reports "Negativa". The
                ' panel check below follows the same rule.
                Gru(2) = IIf(XMLValueFromPath(xmlTmp, "Globale|Potenza") = "True", "Positiva", "Negativa")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Pannelli PV e ST complanari, aderenti o integrati"
                Gru(1) = ""
                Gru(2) = IIf(XMLValueFromPath(xmlTmp, "Globale|Pannelli") = "True", "Positiva", "Negativa")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                ' Only the total global index is checked in this grid. There is no EP_gl(nren)
                ' block.
                Gru(0) = "Indice di prestazione energetica globale dell'edificio, EP<sub>gl,(tot)</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EPglTot|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|EPglTot|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Globale|EPglTot|Verifica")
                'Altre verifiche
                Gru = New GroupRow
                ' No level-0 header comes before the H'T title here, so the other checks appear as
                ' part of the Globale section, unlike in the summary.
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Coefficiente medio globale di scambio termico per trasmissione per unità di superficie disperdente, H'<sub>T</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "[kWh/m²]"
                ' The H'T rows read the same Altre_Verifiche nodes as the summary, so both grids
                ' agree on these values.
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Valore"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[kWh/m²]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|VerificaH1T|Verifica")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Area solare equivalente estiva per unità di superficie utile, A<sub>sol,est</sub>/A<sub>sup,utile</sub>"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Valore"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Valore"))
                Gru(2) = nVal.ToString("N04")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "-"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Limite"))
                ' This limit uses three decimals while its value above uses four, and a zero limit
                ' is not replaced by a dash as it is in the summary. For example, in en-US a limit
                ' of 0.03127 shows as 0.031 and zero as 0.000.
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Globale|Altre_Verifiche|Verifica_ASolEst|Verifica")
                'Fonti_Rinnovabili
                Gru = New GroupRow
                ' The renewable-source section reads Globale|FER. It lists coverage for ACS and
                ' for the whole building, each with quota, limit and outcome.
                grdVerifZero.Rows.Add(Gru)
                Gru.Background = Media.Brushes.SteelBlue
                Gru.Foreground = Media.Brushes.White
                Gru.Level = 0
                Gru(0) = "Fonti_Rinnovabili"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Acqua calda sanitaria"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Quota di energia rinnovabile"
                Gru(1) = "[%]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_ACS|QR"))
                ' Quotas use four decimals and their limits three. For example, in en-US a quota
                ' of 55.12345 shows as 55.1235 against a limit of 50 shown as 50.000.
                Gru(2) = nVal.ToString("N04")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                ' The ACS limit row leaves the unit column empty, whereas the global limit row
                ' below shows [%].
                Gru(1) = ""
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_ACS|QR_limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                ' The outcome is the stored Verifica_QR text. The quota and limit are not compared
                ' here.
                Gru(2) = XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_ACS|Verifica_QR")

                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 1
                Gru(0) = "Globale"
                Gru(1) = ""
                Gru(2) = ""
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Quota di energia rinnovabile"
                ' The quota is shown as stored under the [%] unit, with no scaling applied.
                Gru(1) = "[%]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_Globale|QR"))
                Gru(2) = nVal.ToString("N04")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Limite"
                Gru(1) = "[%]"
                nVal = LoadNum(XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_Globale|QR_limite"))
                Gru(2) = nVal.ToString("N03")
                Gru = New GroupRow
                grdVerifZero.Rows.Add(Gru)
                Gru.Level = 2
                Gru(0) = "Verifica"
                Gru(1) = "-"
                Gru(2) = XMLValueFromPath(xmlTmp, "Globale|FER|Copertura_Globale|Verifica_QR")
                xmlTmp = Nothing
                ' As in the summary, the cell factory is attached only after the rows exist, and
                ' only when a matching Edificio or Zona node was found.
                grdVerifZero.CellFactory = New RisVerificheCellFactory  'Formatting 
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows are cleared before rebinding, so a reload never shows stale components.
    ''' </summary>
    Private Sub caricaDatiTrasm()
        grdTrasm.Rows.Clear()
        ' caricaTrasmittanzaMedia then rebuilds and binds the list. With a zone set, the list it
        ' binds is empty.
        caricaTrasmittanzaMedia()
    End Sub

    ''' <summary>
    ''' Collects every component row under the results' Trasmittanza_Media node into lstUMedia. It
    ''' appends Tabella1 OP, Tabella2 TR, Tabella3 PV, Tabella4 TR and TabellaNC OP in that order,
    ''' so the grid shows them as one flat sequence.
    ''' </summary>
    Private Sub caricaTrasmittanzaMedia()

        ' A new list is created on every load, so rows from an earlier load never mix with the new
        ' ones.
        lstUMedia = New ObservableCollection(Of cTmedia)
        Dim xmlTrasm As Chilkat.Xml = XMLPointerToPath(xmlRisultati, "Calcolo_11300|Edifici|Edificio|Trasmittanza_Media")
        ' When this node is Nothing, ItemsSource is not reassigned at all. The grid keeps its
        ' earlier binding even though lstUMedia already points to a new, empty list.
        If xmlTrasm IsNot Nothing Then
            Dim xmlOpac As Chilkat.Xml
            ' Component rows are listed only for the whole building. With a zone selected, the
            ' grid is bound to an empty list.
            If guidZona = "" Then
                'Tabella 1: Componenti opachi
                xmlOpac = XMLPointerToPath(xmlTrasm, "Tabella1|OP")
                ' The loop ends when NextSibling returns Nothing after the last sibling. If the
                ' first node is already Nothing, no rows are added.
                Do While Not xmlOpac Is Nothing
                    Dim u As New cTmedia
                    u.Componente = XMLValueFromPath(xmlOpac, "Codice")
                    u.Descrizione = XMLValueFromPath(xmlOpac, "Descrizione")
                    ' UMedia shows the component's Trasmittanza_Termica, parsed with LoadNum like
                    ' Area, HT and Limite.
                    u.UMedia = LoadNum(XMLValueFromPath(xmlOpac, "Trasmittanza_Termica"))
                    ' Only the text "False" counts as a failure, in any case. A missing or empty
                    ' Verifica node, or any other text, shows as "Positiva". The four loops below
                    ' apply the same rule.
                    u.Verifica = IIf(XMLValueFromPath(xmlOpac, "Verifica") = "False", "Negativa", "Positiva")
                    ' A failure gets a light red background with red text, a pass light green with
                    ' green text. The Verifica templates in the XAML read these through cSfondo
                    ' and cTesto.
                    If u.Verifica = "Negativa" Then
                        ' The colours are stored on the row object as hex strings, not as brushes.
                        ' Each loop below repeats the same two pairs, so a change of colour must
                        ' be made in every one of them.
                        u.cSfondo = "#EBC9C9"
                        u.cTesto = "#E10000"
                    Else
                        u.cSfondo = "#D1F2EB"
                        u.cTesto = "#1D8348"
                    End If
                    ' Zona and Ambiente are kept as text, so each row shows where the component
                    ' sits.
                    u.Zona = XMLValueFromPath(xmlOpac, "Zona")
                    u.Ambiente = XMLValueFromPath(xmlOpac, "Ambiente")
                    u.Area = LoadNum(XMLValueFromPath(xmlOpac, "Area"))
                    u.HT = LoadNum(XMLValueFromPath(xmlOpac, "Ht"))
                    u.Limite = LoadNum(XMLValueFromPath(xmlOpac, "Limite"))
                    lstUMedia.Add(u)
                    ' NextSibling does not filter by tag, so every sibling after the first OP node
                    ' becomes a row, whatever its tag.
                    xmlOpac = xmlOpac.NextSibling
                Loop
                'Tabella 2: Componenti trasparenti
                xmlOpac = XMLPointerToPath(xmlTrasm, "Tabella2|TR")
                ' Transparent components are appended after the opaque ones. The grid keeps this
                ' table order and does not sort.
                Do While Not xmlOpac Is Nothing
                    Dim u As New cTmedia
                    u.Componente = XMLValueFromPath(xmlOpac, "Codice")
                    u.Descrizione = XMLValueFromPath(xmlOpac, "Descrizione")
                    u.UMedia = LoadNum(XMLValueFromPath(xmlOpac, "Trasmittanza_Termica"))
                    u.Verifica = IIf(XMLValueFromPath(xmlOpac, "Verifica") = "False", "Negativa", "Positiva")
                    If u.Verifica = "Negativa" Then
                        u.cSfondo = "#EBC9C9"
                        u.cTesto = "#E10000"
                    Else
                        u.cSfondo = "#D1F2EB"
                        u.cTesto = "#1D8348"
                    End If
                    u.Zona = XMLValueFromPath(xmlOpac, "Zona")
                    u.Ambiente = XMLValueFromPath(xmlOpac, "Ambiente")
                    u.Area = LoadNum(XMLValueFromPath(xmlOpac, "Area"))
                    u.HT = LoadNum(XMLValueFromPath(xmlOpac, "Ht"))
                    u.Limite = LoadNum(XMLValueFromPath(xmlOpac, "Limite"))
                    lstUMedia.Add(u)
                    xmlOpac = xmlOpac.NextSibling
                Loop
                'Tabella 3
                xmlOpac = XMLPointerToPath(xmlTrasm, "Tabella3|PV")
                ' Tabella3 rows come from PV nodes and use the same fields and the same pass rule
                ' as the other tables.
                Do While Not xmlOpac Is Nothing
                    Dim u As New cTmedia
                    u.Componente = XMLValueFromPath(xmlOpac, "Codice")
                    u.Descrizione = XMLValueFromPath(xmlOpac, "Descrizione")
                    u.UMedia = LoadNum(XMLValueFromPath(xmlOpac, "Trasmittanza_Termica"))
                    u.Verifica = IIf(XMLValueFromPath(xmlOpac, "Verifica") = "False", "Negativa", "Positiva")
                    If u.Verifica = "Negativa" Then
                        u.cSfondo = "#EBC9C9"
                        u.cTesto = "#E10000"
                    Else
                        u.cSfondo = "#D1F2EB"
                        u.cTesto = "#1D8348"
                    End If
                    u.Zona = XMLValueFromPath(xmlOpac, "Zona")
                    u.Ambiente = XMLValueFromPath(xmlOpac, "Ambiente")
                    u.Area = LoadNum(XMLValueFromPath(xmlOpac, "Area"))
                    u.HT = LoadNum(XMLValueFromPath(xmlOpac, "Ht"))
                    u.Limite = LoadNum(XMLValueFromPath(xmlOpac, "Limite"))
                    lstUMedia.Add(u)
                    xmlOpac = xmlOpac.NextSibling
                Loop
                'Tabella 4
                xmlOpac = XMLPointerToPath(xmlTrasm, "Tabella4|TR")
                ' Tabella4 uses the same TR layout as Tabella2 and is appended after Tabella3.
                Do While Not xmlOpac Is Nothing
                    Dim u As New cTmedia
                    u.Componente = XMLValueFromPath(xmlOpac, "Codice")
                    u.Descrizione = XMLValueFromPath(xmlOpac, "Descrizione")
                    u.UMedia = LoadNum(XMLValueFromPath(xmlOpac, "Trasmittanza_Termica"))
                    u.Verifica = IIf(XMLValueFromPath(xmlOpac, "Verifica") = "False", "Negativa", "Positiva")
                    If u.Verifica = "Negativa" Then
                        u.cSfondo = "#EBC9C9"
                        u.cTesto = "#E10000"
                    Else
                        u.cSfondo = "#D1F2EB"
                        u.cTesto = "#1D8348"
                    End If
                    u.Zona = XMLValueFromPath(xmlOpac, "Zona")
                    u.Ambiente = XMLValueFromPath(xmlOpac, "Ambiente")
                    u.Area = LoadNum(XMLValueFromPath(xmlOpac, "Area"))
                    u.HT = LoadNum(XMLValueFromPath(xmlOpac, "Ht"))
                    u.Limite = LoadNum(XMLValueFromPath(xmlOpac, "Limite"))
                    lstUMedia.Add(u)
                    xmlOpac = xmlOpac.NextSibling
                Loop
                'TabellaNC: Componenti opachi
                xmlOpac = XMLPointerToPath(xmlTrasm, "TabellaNC|OP")
                ' TabellaNC is appended last, with the same OP fields as Tabella1.
                Do While Not xmlOpac Is Nothing
                    Dim u As New cTmedia
                    u.Componente = XMLValueFromPath(xmlOpac, "Codice")
                    u.Descrizione = XMLValueFromPath(xmlOpac, "Descrizione")
                    u.UMedia = LoadNum(XMLValueFromPath(xmlOpac, "Trasmittanza_Termica"))
                    u.Verifica = IIf(XMLValueFromPath(xmlOpac, "Verifica") = "False", "Negativa", "Positiva")
                    If u.Verifica = "Negativa" Then
                        u.cSfondo = "#EBC9C9"
                        u.cTesto = "#E10000"
                    Else
                        u.cSfondo = "#D1F2EB"
                        u.cTesto = "#1D8348"
                    End If
                    u.Zona = XMLValueFromPath(xmlOpac, "Zona")
                    u.Ambiente = XMLValueFromPath(xmlOpac, "Ambiente")
                    u.Area = LoadNum(XMLValueFromPath(xmlOpac, "Area"))
                    u.HT = LoadNum(XMLValueFromPath(xmlOpac, "Ht"))
                    u.Limite = LoadNum(XMLValueFromPath(xmlOpac, "Limite"))
                    lstUMedia.Add(u)
                    xmlOpac = xmlOpac.NextSibling
                Loop
            End If

            ' Clearing ItemsSource first makes the grid drop its bound rows before it takes the
            ' new list.
            grdTrasm.ItemsSource = Nothing
            ' The grid is bound to the new list only here, after every table has been read, so it
            ' gets all rows in a single binding.
            grdTrasm.ItemsSource = lstUMedia

            xmlOpac = Nothing
        End If
        xmlTrasm = Nothing
    End Sub

    ''' <summary>
    ''' Builds the gglsh table by scanning the project's zones, rooms and external elements. It
    ''' keeps transparent elements whose exposure code qualifies and grades each by its
    ''' movable-shading value.
    ''' </summary>
    Private Sub caricaDatiGglsh()
        ' A new list is created on every load, so entries from an earlier load are discarded.
        lstGglsh = New ObservableCollection(Of cGglsh)
        ' Gglsh rows come from the project document, not from the calculation results, so they
        ' follow the current inputs.
        Dim xmlPrg As Chilkat.Xml = xmlProgetto
        ' Without a project document the grid is not rebound. It keeps its earlier ItemsSource
        ' even though lstGglsh has already been replaced.
        If xmlPrg IsNot Nothing Then
            Dim xmlZone As Chilkat.Xml
            Dim xmlZona As Chilkat.Xml
            Dim xmlAmb As Chilkat.Xml
            Dim xmlElem As Chilkat.Xml
            If guidZona = "" Then
                ' This walks every Zona of the building, each of its Ambiente nodes and each
                ' external Elemento. Only components whose acronym is "TR" are considered.
                xmlZone = XMLPointerToPath(xmlPrg, "Edifici|Edificio|Zone|Zona")
                ' Each of the three nested loops advances with NextSibling, so rows appear zone by
                ' zone and room by room in document order.
                Do While Not xmlZone Is Nothing
                    xmlAmb = XMLPointerToPath(xmlZone, "Ambienti|Ambiente")
                    Do While Not xmlAmb Is Nothing
                        xmlElem = XMLPointerToPath(xmlAmb, "Elementi|Esterno|Elemento")
                        Do While Not xmlElem Is Nothing
                            If XMLValueFromPath(xmlElem, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                ' The exposure code is parsed with LoadNum and held as an Integer
                                ' for the range test below.
                                Dim codEsposizione As Integer = LoadNum(XMLValueFromPath(xmlElem, "Esposizione|Codice"))
                                ' Only exposure codes 5 to 9 produce a row. Both bounds are
                                ' exclusive, so 4 and 10 are left out.
                                If codEsposizione > 4 And codEsposizione < 10 Then
                                    Dim g As New cGglsh
                                    ' The value is read from the element's own Schermatura_Mobile
                                    ' node in the project, not from any results document.
                                    g.Gglsh = LoadNum(XMLValueFromPath(xmlElem, "Schermatura_Mobile|Gglsh_Val"))
                                    ' The threshold is strict: 0.35 passes and 0.351 fails.
                                    If g.Gglsh > 0.35 Then
                                        ' The same two colour pairs as the transmittance table are
                                        ' used, so a pass or a fail looks alike in both grids.
                                        g.Verifica = "Negativa"
                                        g.cSfondo = "#EBC9C9"
                                        g.cTesto = "#E10000"
                                    Else
                                        g.Verifica = "Positiva"
                                        g.cSfondo = "#D1F2EB"
                                        g.cTesto = "#1D8348"
                                    End If
                                    ' Componente shows the element's Descrizione, whereas the
                                    ' transmittance table fills Componente from Codice.
                                    g.Componente = XMLValueFromPath(xmlElem, "Descrizione")
                                    ' Esposizione shows the exposure's description text. Only its
                                    ' code decided whether the row appears.
                                    g.Esposizione = XMLValueFromPath(xmlElem, "Esposizione|Descrizione")
                                    lstGglsh.Add(g)
                                End If
                            End If
                            ' The step to the next element sits outside the TR and exposure tests.
                            ' Elements that fail those tests are skipped without ending the scan.
                            xmlElem = xmlElem.NextSibling
                        Loop
                        xmlAmb = xmlAmb.NextSibling
                    Loop
                    ' The loop moves to the next zone only after all rooms of the current one,
                    ' which keeps the rows grouped by zone.
                    xmlZone = xmlZone.NextSibling
                Loop
            Else
                xmlZone = XMLPointerToPath(xmlPrg, "Edifici|Edificio|Zone")
                ' The zone is located by its guid attribute among the children of Zone. Its rooms
                ' are then scanned in the same way as in the whole-building branch.
                xmlZona = xmlZone.SearchForAttribute(xmlZone, "Zona", "guid", guidZona)
                xmlAmb = XMLPointerToPath(xmlZona, "Ambienti|Ambiente")
                Do While Not xmlAmb Is Nothing
                    xmlElem = XMLPointerToPath(xmlAmb, "Elementi|Esterno|Elemento")
                    Do While Not xmlElem Is Nothing
                        If XMLValueFromPath(xmlElem, "Tipo_Di_Componente|Acronimo") = "TR" Then
                            Dim codEsposizione As Integer = LoadNum(XMLValueFromPath(xmlElem, "Esposizione|Codice"))
                            If codEsposizione > 4 And codEsposizione < 10 Then
                                Dim g As New cGglsh
                                g.Gglsh = LoadNum(XMLValueFromPath(xmlElem, "Schermatura_Mobile|Gglsh_Val"))
                                If g.Gglsh > 0.35 Then
                                    g.Verifica = "Negativa"
                                    g.cSfondo = "#EBC9C9"
                                    g.cTesto = "#E10000"
                                Else
                                    g.Verifica = "Positiva"
                                    g.cSfondo = "#D1F2EB"
                                    g.cTesto = "#1D8348"
                                End If
                                g.Componente = XMLValueFromPath(xmlElem, "Descrizione")
                                g.Esposizione = XMLValueFromPath(xmlElem, "Esposizione|Descrizione")
                                lstGglsh.Add(g)
                            End If
                        End If
                        ' As in the whole-building branch, the sibling step sits outside the
                        ' filters, so rejected elements do not stop the scan.
                        xmlElem = xmlElem.NextSibling
                    Loop
                    xmlAmb = xmlAmb.NextSibling
                Loop
            End If

            ' Same two-step rebinding as the transmittance grid.
            grdGglsh.ItemsSource = Nothing
            grdGglsh.ItemsSource = lstGglsh
            xmlElem = Nothing
            xmlAmb = Nothing
            xmlZona = Nothing
            xmlZone = Nothing
            xmlPrg = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Exports the grid of the selected tab to a PDF file the user chooses. Control goes from the
    ''' save dialog, to rendering into a new C1PdfDocument, to writing that document through the
    ''' dialog's stream. The wait cursor covers rendering and saving.
    ''' </summary>
    Public Sub Stampa()
        Dim sfd As New Microsoft.Win32.SaveFileDialog()
        ' The suggested name is shown in the dialog, and the filter limits the listed files to
        ' PDF.
        sfd.FileName = "Risultati verifiche"
        sfd.Filter = "PDF files (*.pdf)|*.pdf"

        ' ShowDialog returns False on cancel, so the method exits before the wait cursor is set.
        Dim ret As Boolean? = sfd.ShowDialog()
        If Not ret.Value Then Exit Sub

        ' OverrideCursor puts the wait cursor on the whole application until it is set back to
        ' Nothing at the end of this method.
        Mouse.OverrideCursor = Cursors.Wait

        ' create pdf document
        Dim pdf As New C1PdfDocument()
        ' Landscape orientation and PageWidth scaling fit the wide grids across the page width.
        ' The output is written uncompressed.
        pdf.Landscape = True
        pdf.Compression = CompressionLevel.NoCompression

        ' setup export options
        Dim exportOptions As New PdfExportOptions()
        ' Thickness(16) gives the same 16-unit margin on all four sides of the page.
        exportOptions.Margin = New Thickness(16)
        exportOptions.ScaleMode = ScaleMode.PageWidth
        ' Indices 0 to 3 follow the tab order in the XAML: summary, near-zero, transmittance,
        ' gglsh. Collapsed tabs still keep their index, so reordering or inserting a TabItem
        ' changes which grid gets printed. Any other index, such as -1 with nothing selected,
        ' renders no grid, and the document is still saved.
        If tabRisult.SelectedIndex = 0 Then
            ' The title is set just before rendering, so each export carries the name of the table
            ' it holds.
            exportOptions.DocumentTitle = "Riepilogo verifiche"
            ' RenderGrid draws the grid into the PDF document using the margin, scale mode and
            ' title set above.
            GridExport.RenderGrid(pdf, grdVerif, exportOptions)
        ElseIf tabRisult.SelectedIndex = 1 Then
            exportOptions.DocumentTitle = "Verifiche edificio energia quasi zero"
            GridExport.RenderGrid(pdf, grdVerifZero, exportOptions)
        ElseIf tabRisult.SelectedIndex = 2 Then
            exportOptions.DocumentTitle = "Verifica trasmittanza"
            GridExport.RenderGrid(pdf, grdTrasm, exportOptions)
        ElseIf tabRisult.SelectedIndex = 3 Then
            exportOptions.DocumentTitle = "Verifica gglsh"
            GridExport.RenderGrid(pdf, grdGglsh, exportOptions)
        End If

        ' save document
        Dim stream As System.IO.Stream = Nothing
        ' stream starts as Nothing, so Finally can tell whether OpenFile succeeded before it tries
        ' to close anything.
        Try
            ' OpenFile creates or overwrites the chosen file. Any error is reported in a message
            ' box, and the stream is closed in Finally either way.
            stream = sfd.OpenFile()

            If stream IsNot Nothing Then
                ' The whole document is written in one Save call, after rendering has finished.
                pdf.Save(stream)
            End If
        Catch ex As Exception
            ' The message adds the exception's own text to a fixed prefix. The method then carries
            ' on, so the cursor is still restored afterwards.
            MessageBox.Show("Problema sul file. Errore originale: " & ex.Message)
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try

        ' The cursor is restored only here, after the save attempt has finished.
        Mouse.OverrideCursor = Nothing
    End Sub

End Class
