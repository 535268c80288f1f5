' Shows a summary grid of minimum-requirement energy indices, read from the project result XML,
' either for the whole building or for one classified zone picked in a combo box, and fills an
' energy-class scale table. On load, inizializza sets the date label, builds the combo through
' popolaCombo, records whether the intervention scope is APE and calls caricaDati for the
' building. Picking another combo entry calls caricaDati with that entry's guid. caricaDati
' rebuilds lstRisultati, binds it to the grid, hides rows and columns that do not apply to APE,
' sends the global index and class to energyLab and stores the scale limits in lstResScala for
' drawTabellaScala. Option Compare Text makes the string tests below case-insensitive, so "true"
' matches "True" and "POSITIVA" matches "Positiva".
Option Compare Text

#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

#End Region ' Imports

Public Class ucRiepilogo

#Region "Private Class Variables"

    ''' <summary>
    ''' Rows of the result grid. Each caricaDati call replaces it with a new collection and binds
    ''' that as the grid's ItemsSource, so rows are never edited in place.
    ''' </summary>
    Private lstRisultati As New ObservableCollection(Of cRisult)
    ''' <summary>
    ''' Combo entries. When the building node exists, index 0 is the building with an empty Guid,
    ''' followed by the classified zones. popolaCombo rebuilds it on each call.
    ''' </summary>
    Private lstZone As New ObservableCollection(Of cComboZona)
    ''' <summary>
    ''' Scale limits ordered from the highest A class down to G. caricaDati fills it and
    ''' drawTabellaScala reads it, so it carries state between the two calls.
    ''' </summary>
    Private lstResScala As New List(Of String)

    ''' <summary>
    ''' True when the intervention scope is APE. It is set in inizializza and read by caricaDati to
    ''' hide the η rows, the EPC,nd row and grid columns 3 and 4.
    ''' </summary>
    Private m_bAPE As Boolean

#End Region ' Private Class Variables

#Region "Constructor"

    Public Sub New()

        InitializeComponent()

    End Sub

#End Region ' Constructor


    ''' <summary>
    ''' Each Loaded event reruns the whole initialisation, so reattaching the control reloads the
    ''' combo and the grid from the current XML.
    ''' </summary>
    Private Sub ucRisultMain_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        inizializza()

    End Sub

    ''' <summary>
    ''' The building entry carries an empty Guid, which caricaDati treats as the whole building. A
    ''' cleared selection, or an item that is not a cComboZona, gives Nothing from TryCast and is
    ''' ignored.
    ''' </summary>
    Private Sub cboSelect_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSelect.SelectionChanged

        If cboSelect.Items.Count > 0 Then
            Dim fz As cComboZona = TryCast(cboSelect.SelectedItem, cComboZona)

            If Not fz Is Nothing Then
                caricaDati(fz.Guid)
            End If
        End If

    End Sub

    Private Sub grdResult_Loaded(sender As Object, e As RoutedEventArgs) Handles grdResult.Loaded
        ' Only the first header row is resized, once the grid is loaded.
        grdResult.ColumnHeaders.Rows(0).Height = 26
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Does nothing when xmlPrj is Nothing, so the label, combo and grid keep what they showed
    ''' before. The date shown is read from xmlResP, not from xmlPrj.
    ''' </summary>
    Public Sub inizializza()
        Dim strTmp As String = "I dati si riferiscono all'ultima elaborazione del: "
        If Not xmlPrj Is Nothing Then
            labData.Content = strTmp & XMLValueFromPath(xmlResP, "Data_Elaborazione")

            ' Setting SelectedIndex inside popolaCombo can already raise SelectionChanged and run
            ' caricaDati before m_bAPE is updated on the next line. The explicit caricaDati("")
            ' afterwards reloads the building with the current APE flag.
            popolaCombo()
            m_bAPE = (common.ambitoDiIntervento = eIntervento.APE)
            caricaDati("")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the combo list from the Edifici|Edificio node of xmlProgetto: one building entry,
    ''' then the zones flagged for classification. If the building node is missing, the combo is
    ''' bound to an empty list.
    ''' </summary>
    Private Sub popolaCombo()

        Dim xmlListaZone, xmlEdificio, xmlZona As Chilkat.Xml
        ' This instance is used only for the building entry; each zone gets its own new instance
        ' so that entries are never shared.
        Dim fz As New cComboZona

        lstZone = New ObservableCollection(Of cComboZona)

        xmlEdificio = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")

        If Not xmlEdificio Is Nothing Then
            fz.Descrizione = xmlEdificio.GetAttrValue("id")
            fz.Guid = ""
            fz.Icona = "OfficeBuilding"
            fz.Colore = "Black"
            lstZone.Add(fz)

            ' Zones are offered only in the regular PRO mode; otherwise the combo holds just the
            ' building.
            If common.regularPROVersion Then
                xmlListaZone = xmlEdificio.FindChild("Zone")
                If Not xmlListaZone Is Nothing Then
                    xmlZona = xmlListaZone.FirstChild

                    ' Walks the direct children of Zone through FirstChild and NextSibling; the
                    ' loop ends when NextSibling returns Nothing.
                    Do Until xmlZona Is Nothing
                        ' Only zones whose Classificazione flag equals True, in any letter case,
                        ' are listed.
                        If XMLValueFromPath(xmlZona, "Dati_Generali|Classificazione") = "True" Then
                            fz = New cComboZona
                            fz.Descrizione = xmlZona.GetAttrValue("id")
                            ' This guid attribute is the value caricaDati later matches against
                            ' the guid of the Zona nodes in the results.
                            fz.Guid = xmlZona.GetAttrValue("guid")
                            fz.Icona = "FloorPlan"
                            fz.Colore = "Blue"

                            lstZone.Add(fz)
                        End If
                        xmlZona = xmlZona.NextSibling
                    Loop
                End If
            End If
        End If

        cboSelect.ItemsSource = lstZone
        ' Selecting the building entry can raise SelectionChanged, which loads its data.
        cboSelect.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Fills the grid for the building when guid is empty, or else for the zone with that guid. It
    ''' first finds the actual results node (xmlRM_Zona) and the standard reference node
    ''' (xmlRM_Std_Zona). If either is missing, bRestituisciRis ends False and only the labels are
    ''' listed. It then appends 13 rows in a fixed order, applies the APE visibility, and, when
    ''' Requisiti_Minimi exists, updates energyLab and the scale table.
    ''' </summary>
    Private Sub caricaDati(ByVal guid As String)

        Dim xmlRM_Std As Chilkat.Xml
        Dim xmlRM_Zona, xmlRM_Std_Zona As Chilkat.Xml
        Dim xmlRM_Area, xmlRM_Std_Area As Chilkat.Xml
        Dim xmlParent As Chilkat.Xml
        ' Row indices hidden in APE scope, in the 13-row order shared by both branches below: 1 =
        ' ηH, 3 = EPC,nd, 4 = ηC, 6 = ηW.
        Dim lstValue As Integer() = New Integer() {1, 3, 4, 6}
        Dim nPos As Integer

        ' Set True once a Requisiti_Minimi node is found, and cleared if any node needed for the
        ' selected building or zone is missing. It decides which branch fills the grid.
        Dim bRestituisciRis As Boolean = False
        Dim bEseguiVer As Boolean

        Dim strVer As String
        ' strEPH ends up holding the formatted global EP value and strEPC the energy class text.
        ' Both stay empty when no results are available, and both are passed to energyLab.
        Dim strEPH, strEPC As String
        strEPH = ""
        strEPC = ""

        ' Global verification flag read from Edificio_Zero and sent to energyLab; it stays False
        ' when that node or the matching zone is missing.
        Dim bEdGl As Boolean = False

        Dim itmRis As cRisult = New cRisult
        ' Results are looked for in xmlResPEr first.
        Dim xmlREp = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")
        If Not xmlREp Is Nothing Then
            'controlla la FORMA
            If xmlREp.NumChildren = 0 Then
                ' A Requisiti_Minimi with no children counts as no results, so the project's
                ' Output|Requisiti_Minimi is used instead. In that case xmlREp.GetParent below
                ' returns that Output node.
                xmlREp = XMLPointerToPath(xmlPrj, "Output|Requisiti_Minimi")
            End If
            If Not xmlREp Is Nothing Then

                bRestituisciRis = True

                If guid = "" Then
                    'controlla se il responso è stato fornito in presenza di selezione 
                    'dell'edificio o di una zona
                    xmlRM_Zona = XMLPointerToPath(xmlREp, "Edificio")
                    ' For the building, the actual values sit in the Edificio child of
                    ' Requisiti_Minimi.
                    If xmlRM_Zona Is Nothing Then bRestituisciRis = False
                    'legge standard dell'edificio
                    xmlParent = xmlREp.GetParent
                    ' The standard values sit under the reference-building calculation, a sibling
                    ' of Requisiti_Minimi under the same parent.
                    xmlRM_Std_Zona = XMLPointerToPath(xmlParent, "Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard|Edificio")
                    If xmlRM_Std_Zona Is Nothing Then bRestituisciRis = False
                Else
                    'per le zone
                    xmlRM_Zona = xmlREp
                    ' For a zone, the Zona element whose guid attribute matches the selected guid
                    ' is searched for below Requisiti_Minimi.
                    xmlRM_Zona = xmlREp.SearchForAttribute(xmlRM_Zona, "Zona", "guid", guid)
                    If xmlRM_Zona Is Nothing Then bRestituisciRis = False
                    'legge standard dell'edificio
                    xmlParent = xmlREp.GetParent
                    xmlRM_Std = XMLPointerToPath(xmlParent, "Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard")
                    If xmlRM_Std Is Nothing Then
                        bRestituisciRis = False
                    Else
                        ' The zone's standard values come from the Zona with the same guid inside
                        ' the reference-building calculation.
                        xmlRM_Std_Zona = xmlRM_Std.SearchForAttribute(xmlRM_Std, "Zona", "guid", guid)
                        If xmlRM_Std_Zona Is Nothing Then bRestituisciRis = False
                    End If
                End If

            End If
        End If

        ' A new collection on each call, so the grid shows only this selection's rows.
        lstRisultati = New ObservableCollection(Of cRisult)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' EDIFICIO ORIGINARIO / ZONA ORIGINARIA                       '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If bRestituisciRis Then
            ''''''''''''''''''''
            ' RISCALDAMENTO     '
            ''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Riscaldamento")
            ' Each service area (heating, cooling, hot water, ventilation, lighting, transport) is
            ' read both from the actual node and from the standard node. Its Incluso value decides
            ' whether the area's values are filled in.
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Riscaldamento")
            ' IIf returns an Object, which is converted to Boolean on assignment. Any Incluso text
            ' other than True leaves the η and nren rows of this area without values.
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' - RISCALDAMENTO
            ' EPH_nd
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>H,nd</sub>"
            itmRis.Descrizione = "Indice di prestazione termica utile per riscaldamento"
            itmRis.Um = "[kWh/m²]"
            ' The useful-need row is filled whatever Incluso says. The Standard column takes
            ' Limite_2019 from the same actual node, not from the standard node. N03 gives three
            ' decimals with group separators in the current culture, so 1234.5 shows as 1,234.500
            ' under en-US.
            itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Valore")).ToString("N03")
            itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Limite")).ToString("N03")
            itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Limite_2019")).ToString("N03")

            ' Badge rule repeated in the rows below: an empty Verifica hides the icon, Positiva
            ' shows a green happy face, and any other text shows a red sad face.
            strVer = XMLValueFromPath(xmlRM_Area, "Ep_invol|Verifica")
            If Len(strVer) = 0 Then
                itmRis.VisVer = "Hidden"
            Else
                If strVer = "Positiva" Then
                    itmRis.ImgVer = "EmoticonHappy"
                    itmRis.ColVer = "LightGreen"
                Else
                    itmRis.ImgVer = "EmoticonSad"
                    itmRis.ColVer = "#FFFF3C32"
                End If
                itmRis.VisVer = "Visible"
            End If
            lstRisultati.Add(itmRis)

            ' Etagms
            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>H</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di climatizzazione invernale"
            itmRis.Um = ""
            ' Starts hidden, so an area that is not included shows neither badge nor values. The η
            ' rows use four decimals (N04).
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Valore")).ToString("N04")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Limite")).ToString("N04")
                ' Efficiency rows have no standard-building value, so a dash is shown.
                itmRis.Standard = "-"

                strVer = XMLValueFromPath(xmlRM_Area, "Etagms|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ' EPH_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>H,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la climatizzazione invernale, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                ' The standard value is the EP child of the standard area node, not a field of the
                ' actual node.
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")

                strVer = XMLValueFromPath(xmlRM_Area, "EP|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ''''''''''''''''''''''
            '  RAFFRESCAMENTO     '
            ''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Raffrescamento")
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Raffrescamento")
            ' Cooling repeats the heating pattern: EPC,nd is always filled, while ηC and EPC,nren
            ' are filled only when the area is included.
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' EPC_nd
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>C,nd</sub>"
            itmRis.Descrizione = "Indice di prestazione termica utile per raffrescamento"
            itmRis.Um = "[kWh/m²]"
            itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Valore")).ToString("N03")
            itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Limite")).ToString("N03")
            itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Area, "Ep_invol|Limite_2019")).ToString("N03")

            strVer = XMLValueFromPath(xmlRM_Area, "Ep_invol|Verifica")
            If Len(strVer) = 0 Then
                itmRis.VisVer = "Hidden"
            Else
                If strVer = "Positiva" Then
                    itmRis.ImgVer = "EmoticonHappy"
                    itmRis.ColVer = "LightGreen"
                Else
                    itmRis.ImgVer = "EmoticonSad"
                    itmRis.ColVer = "#FFFF3C32"
                End If
                itmRis.VisVer = "Visible"
            End If
            lstRisultati.Add(itmRis)

            ' Etagms
            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>C</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di climatizzazione estiva"
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Valore")).ToString("N04")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Limite")).ToString("N04")
                itmRis.Standard = "-"

                strVer = XMLValueFromPath(xmlRM_Area, "Etagms|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ' EPC_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>C,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la climatizzazione estiva, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")

                strVer = XMLValueFromPath(xmlRM_Area, "EP|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ''''''''''''''''''''''
            ' ACS                '
            ''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Acqua_Calda_Sanitaria")
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Acqua_Calda_Sanitaria")
            ' Hot water has no useful-need row, so only ηW and EPW,nren are added here.
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' Etagms
            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>W</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di produzione dell'acqua calda sanitaria"
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Valore")).ToString("N04")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "Etagms|Limite")).ToString("N04")
                itmRis.Standard = "-"

                strVer = XMLValueFromPath(xmlRM_Area, "Etagms|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ' EPw_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>W,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la produzione di acqua calda sanitaria, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")

                strVer = XMLValueFromPath(xmlRM_Area, "EP|Verifica")
                If Len(strVer) > 0 Then
                    If strVer = "Positiva" Then
                        itmRis.ImgVer = "EmoticonHappy"
                        itmRis.ColVer = "LightGreen"
                    Else
                        itmRis.ImgVer = "EmoticonSad"
                        itmRis.ColVer = "#FFFF3C32"
                    End If
                    itmRis.VisVer = "Visible"
                End If
            End If
            lstRisultati.Add(itmRis)

            ''''''''''''''''''''''
            ' VENTILAZIONE       '
            ''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Ventilazione")
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Ventilazione")
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' EPv_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>V,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la ventilazione, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            ' Ventilation, lighting and transport never show a badge: visibility stays Hidden and
            ' the white happy icon is only a neutral default.
            itmRis.VisVer = "Hidden"
            itmRis.ImgVer = "EmoticonHappy"
            itmRis.ColVer = "White"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")
            End If
            lstRisultati.Add(itmRis)

            '''''''''''''''''''''''''''
            ' ILLUMINAZIONE        '
            '''''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Illuminazione")
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Illuminazione")
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' EPL_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>L,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per l'illuminazione artificiale"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            itmRis.ImgVer = "EmoticonHappy"
            itmRis.ColVer = "White"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")
            End If
            lstRisultati.Add(itmRis)

            '''''''''''''''''''''''''''
            ' TRASPORTO            '
            '''''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Trasporto")
            xmlRM_Std_Area = XMLPointerToPath(xmlRM_Std_Zona, "Trasporto")
            bEseguiVer = IIf(XMLValueFromPath(xmlRM_Area, "Incluso") = "True", True, False)

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' EPt_nren
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>T,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per il trasporto di persone e cose"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            itmRis.ImgVer = "EmoticonHappy"
            itmRis.ColVer = "White"
            If bEseguiVer Then
                itmRis.Reale = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
                itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
                itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EP")).ToString("N03")
            End If
            lstRisultati.Add(itmRis)

            ''''''''''''''''''''''
            ' GLOBALE            '
            ''''''''''''''''''''''
            xmlRM_Area = XMLPointerToPath(xmlRM_Zona, "Globale")
            ' The global standard value sits directly on the standard node as EPgl, not under a
            ' Globale child.
            xmlRM_Std_Area = xmlRM_Std_Zona

            ''''''''''''''''''''
            ' RISULTATI         '
            ''''''''''''''''''''
            ' EPgl_nren globale
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>gl,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica globale dell'edificio, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            ' Kept in strEPH so the same formatted text can be passed to energyLab.
            strEPH = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Valore")).ToString("N03")
            itmRis.Reale = strEPH
            itmRis.Riferimento = LoadNum(XMLValueFromPath(xmlRM_Area, "EP|Limite")).ToString("N03")
            itmRis.Standard = LoadNum(XMLValueFromPath(xmlRM_Std_Area, "EPgl")).ToString("N03")

            ' Unlike the per-area nren rows, the global badge does not depend on an Incluso flag.
            strVer = XMLValueFromPath(xmlRM_Area, "EP|Verifica")
            If Len(strVer) = 0 Then
                itmRis.VisVer = "Hidden"
            Else
                If strVer = "Positiva" Then
                    itmRis.ImgVer = "EmoticonHappy"
                    itmRis.ColVer = "LightGreen"
                Else
                    itmRis.ImgVer = "EmoticonSad"
                    itmRis.ColVer = "#FFFF3C32"
                End If
                itmRis.VisVer = "Visible"
            End If
            lstRisultati.Add(itmRis)

            ' class
            itmRis = New cRisult
            itmRis.Simbolo = "Classe energetica"
            itmRis.Descrizione = ""
            ' The class text goes in the unit column because this row has no numeric values. The
            ' same text is later passed to energyLab.
            strEPC = XMLValueFromPath(xmlRM_Zona, "Globale|Classe")
            itmRis.Um = strEPC
            itmRis.Reale = ""
            itmRis.Riferimento = ""
            itmRis.Standard = ""
            itmRis.VisVer = "Hidden"
            itmRis.ImgVer = "EmoticonHappy"
            itmRis.ColVer = "White"
            lstRisultati.Add(itmRis)
        Else
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' EDIFICIO SENZA PRESTAZIONI: PRESENTARE SOLO INDICI SENZA VALORI    '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>H,nd</sub>"
            itmRis.Descrizione = "Indice di prestazione termica utile per riscaldamento"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>H</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di climatizzazione invernale"
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>H,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la climatizzazione invernale, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>C,nd</sub>"
            itmRis.Descrizione = "Indice di prestazione termica utile per raffrescamento"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>C</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di climatizzazione estiva"
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>C,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la climatizzazione estiva, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "ɳ<sub>W</sub>"
            itmRis.Descrizione = "Efficienza media stagionale dell'impianto di produzione dell'acqua calda sanitaria"
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>W,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la produzione di acqua calda sanitaria, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>V,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per la ventilazione, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>L,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per l'illuminazione artificiale"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>T,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica per il trasporto di persone e cose"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "EP<sub>gl,nren</sub>"
            itmRis.Descrizione = "Indice di prestazione energetica globale dell'edificio, non rinnovabile"
            itmRis.Um = "[kWh/m²]"
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)

            itmRis = New cRisult
            itmRis.Simbolo = "Classe energetica"
            itmRis.Descrizione = ""
            itmRis.Um = ""
            itmRis.VisVer = "Hidden"
            lstRisultati.Add(itmRis)
        End If

        grdResult.ItemsSource = lstRisultati

        ' For each index in lstValue, scans the rows for that position and sets its visibility; an
        ' index past the last row is skipped. Visibility is assigned in both directions, so
        ' leaving APE scope shows the rows again.
        For nPos = 0 To lstValue.Count - 1
            For Cnt As Integer = 0 To grdResult.Rows.Count - 1
                If lstValue(nPos) = Cnt Then
                    grdResult.Rows(Cnt).Visible = Not m_bAPE
                    Exit For
                End If
            Next
        Next

        ' Columns 3 and 4 are hidden in APE scope and shown otherwise; which fields they display
        ' depends on the grid's column layout.
        grdResult.Columns(3).Visible = Not m_bAPE
        grdResult.Columns(4).Visible = Not m_bAPE

        ' The energyLab and scale updates run whenever a Requisiti_Minimi node exists, even when
        ' bRestituisciRis is False. Without that node, both keep their previous content.
        If Not xmlREp Is Nothing Then
            ''''''''''''''''''''''''''''''
            ' DATI PER COSTRUZIONE ENERGYLAB '
            ''''''''''''''''''''''''''''
            xmlParent = xmlREp.GetParent
            ' Edificio_Zero is looked up beside Requisiti_Minimi, under the same parent.
            xmlRM_Area = XMLPointerToPath(xmlParent, "Edificio_Zero")
            If Not xmlRM_Area Is Nothing Then
                If Len(guid) = 0 Then
                    'sezione edificio
                    bEdGl = XMLValueFromPath(xmlRM_Area, "Edificio|Globale|Verifica") = "True"
                Else
                    'sezione zona
                    xmlRM_Std_Area = xmlRM_Area.SearchForAttribute(xmlRM_Area, "Zona", "guid", guid)
                    If Not xmlRM_Std_Area Is Nothing Then
                        bEdGl = XMLValueFromPath(xmlRM_Std_Area, "Globale|Verifica") = "True"
                    End If
                End If
            End If
            ' Called with the class text first and the global EP value second; both are empty
            ' strings when no results were available.
            energyLab.impostaEP(strEPC, strEPH, "kWh/m²", bEdGl)

            ''''''''''''''''''''''''''''''
            ' DATI PER SCALA ENERGETICA: UNA TABELLA DI SUPPORTO DALL'A+ ALLA G
            ''''''''''''''''''''''''''''''
            lstResScala = New List(Of String)
            For Cnt As Integer = 0 To 9
                lstResScala.Add("0")
            Next

            If bRestituisciRis Then
                ' Read only when bRestituisciRis is True, because otherwise xmlRM_Std_Zona may be
                ' Nothing.
                xmlRM_Area = xmlRM_Std_Zona.FindChild("Scala")
                If Not xmlRM_Area Is Nothing Then
                    lstResScala = New List(Of String)

                    ' Each attribute of Scala becomes one entry, in attribute order. Val reads the
                    ' leading number with a dot as the decimal separator whatever the culture, so
                    ' "123.45" becomes 123.450. A Scala with other than ten attributes makes
                    ' drawTabellaScala leave the boxes unchanged.
                    For Cnt As Integer = 0 To xmlRM_Area.NumAttributes - 1
                        lstResScala.Add(Val(xmlRM_Area.GetAttributeValue(Cnt)).ToString("N03"))
                    Next
                End If
            End If

            drawTabellaScala()
        End If

        xmlRM_Area = Nothing
        xmlRM_Std_Area = Nothing
        xmlRM_Zona = Nothing
        xmlRM_Std_Zona = Nothing

    End Sub

    ''' <summary>
    ''' Copies the scale limits into the boxes, index 0 into A4 through index 9 into G. With any
    ''' count other than ten, every box keeps its previous text.
    ''' </summary>
    Private Sub drawTabellaScala()

        ' DEVE ESEGUIRE SEMPRE UN TENTATIVO: IN CASO DI EDIFICIO CON ZERO SUPERFICI VENGONO INSERITI IN NUMERO FISSO 10 ZERI
        If lstResScala.Count = 10 Then
            boxTabScalaA4.Text = lstResScala(0)
            boxTabScalaA3.Text = lstResScala(1)
            boxTabScalaA2.Text = lstResScala(2)
            boxTabScalaA1.Text = lstResScala(3)
            boxTabScalaB.Text = lstResScala(4)
            boxTabScalaC.Text = lstResScala(5)
            boxTabScalaD.Text = lstResScala(6)
            boxTabScalaE.Text = lstResScala(7)
            boxTabScalaF.Text = lstResScala(8)
            boxTabScalaG.Text = lstResScala(9)
        End If

    End Sub

#End Region ' Methods


End Class
