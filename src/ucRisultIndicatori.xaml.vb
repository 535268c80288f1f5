' Builds a read-only, grouped table of energy performance indicators for one building or one
' thermal zone, and can export that table to a PDF file. When the control loads, it narrows the
' shared results XML to the Calcolo_11300 Edifici node and calls caricaDati. That method reads
' three trees side by side: the project node of the chosen building, its entry in the minimum
' requirements, and the matching reference building. Each indicator becomes one GroupRow in
' grdIndicatori, with label, unit, project value, colour keyword and limit or reference columns.
' Option Compare Text makes every string test case-insensitive, including checks such as Incluso =
' "True" and the verification keywords.
Option Compare Text

Imports Chilkat
Imports System.IO
Imports System.Printing
Imports C1.WPF.FlexGrid
Imports System.ComponentModel

''' <summary>
''' Callers set guidEdif, and guidZona when a zone is wanted, before the control is loaded. The
''' Loaded handler reads these fields once to decide whether any rows are built, so changing them
''' afterwards has no effect on the grid until the handler runs again.
''' </summary>
Public Class ucRisultIndicatori

    ''' <summary>
    ''' Value of the id attribute of the Edificio node to show. GetChildWithAttr compares it against
    ''' the direct Edificio children of the Edifici node. It is empty by default, and if guidZona is
    ''' also empty, the Loaded handler leaves the grid collapsed.
    ''' </summary>
    Public guidEdif As String = ""
    ''' <summary>
    ''' Guid of a thermal zone. When it is non-empty, caricaDati switches its lookups in the project
    ''' results, the requirements and the reference building from the building-level Edificio node
    ''' to the Zona node whose guid attribute matches. It also adds zone-only rows such as the
    ''' thousandth share.
    ''' </summary>
    Public guidZona As String = ""
    ''' <summary>
    ''' Tree that caricaDati searches for the Edificio id. The Loaded handler replaces this initial
    ''' empty object with xmlResP and then moves it down to Calcolo_11300|Edifici. caricaDati
    ''' therefore depends on running after that narrowing, which is the only place it is called.
    ''' </summary>
    Dim xmlRisultati As New Chilkat.Xml


    ''' <summary>
    ''' The grid is collapsed first and made visible again only after the results root and its
    ''' Edifici node were both found and caricaDati has run. If either node is missing, the grid
    ''' stays hidden. The date label is left untouched when the results root itself is Nothing.
    ''' </summary>
    Private Sub ucRisultIndicatori_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        grdDati.Visibility = Visibility.Collapsed

        ' Either identifier is enough to continue, but an open project, xmlPrj, is also required.
        ' xmlPrj and xmlResP are not declared in this class, so the control reads them from
        ' outside rather than receiving them as parameters.
        If (guidEdif <> "" Or guidZona <> "") AndAlso Not xmlPrj Is Nothing Then
            xmlRisultati = xmlResP
            If Not xmlRisultati Is Nothing Then
                ' The processing date is read as a direct child of the results root. It must be
                ' read here, before the pointer is moved down to Edifici, because the
                ' GetChildContent call on the next node would look among different children.
                labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")
                ' Path segments are separated by a vertical bar. After this call the field refers
                ' to the Edifici node. caricaDati then looks for the Edificio child by id under
                ' it, so a result of Nothing here stops both the load and the display of the grid.
                xmlRisultati = XMLPointerToPath(xmlRisultati, "Calcolo_11300|Edifici")
                If Not xmlRisultati Is Nothing Then

                    ' caricaDati appends rows to whatever grdIndicatori already contains. It never
                    ' clears the rows collection, so every call adds a complete set of rows after
                    ' any rows already present.
                    Call caricaDati()
                    grdDati.Visibility = Visibility.Visible
                End If
            End If


        End If

    End Sub

    Private Sub grdIndicatori_Loaded(sender As Object, e As RoutedEventArgs) Handles grdIndicatori.Loaded
        ' Sets only the first column-header row to a fixed height of 30 device-independent units.
        ' This runs once the grid is loaded into the visual tree, when the header rows are
        ' available.
        grdIndicatori.ColumnHeaders.Rows(0).Height = 30
    End Sub
    ''' <summary>
    ''' Prevent manual rows selection
    ''' </summary>
    Private Sub grdIndicatori_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdIndicatori.SelectionChanging
        ' The cast succeeds because the FlexGrid selection event arguments derive from
        ' CancelEventArgs. Cancel is set unconditionally, so no selection range is accepted,
        ' whatever input produced it.
        CType(e, CancelEventArgs).Cancel = True
    End Sub

    ''' <summary>
    ''' Builds every row in one pass from three sources. xmlEdi and its EP node give the project
    ''' values in column 2. xmlServ, taken from Requisiti_Minimi, gives limits, verification
    ''' outcomes and the energy class. xmlEdifOttim, the matching node of the reference building,
    ''' gives comparison values. Column 3 receives only the keywords verde, giallo or rosso, or an
    ''' empty string. If the Edificio id or its EP node is missing, no rows are added, but the
    ''' cleanup and the cell factory at the end still run.
    ''' </summary>
    Private Sub caricaDati()
        Dim xmlEdi As Chilkat.Xml
        Dim xmlImp As Chilkat.Xml
        Dim xmlTemp As Chilkat.Xml
        Dim xmlSuc As Chilkat.Xml
        Dim xmlCurr As Chilkat.Xml
        Dim xmlServ As Chilkat.Xml
        Dim xmlReq As Chilkat.Xml
        Dim xmlCombSuc As Chilkat.Xml
        Dim xmlVent As Chilkat.Xml
        Dim xmlEdifOttim As Chilkat.Xml 'Alias VE_Ottim
        Dim sValue As String
        Dim sLev1 As String
        ' When this is True, the table omits every comparison-only and verification row guarded by
        ' Not bExtendedTable, and columns 3 and 4 are hidden at the end. The user then sees only
        ' labels, units and project values.
        Dim bExtendedTable As Boolean
        Dim livSic As Integer

        ' Requirements come from xmlResPEr, a different results root from the one held in
        ' xmlRisultati. The pointer is taken once here and narrowed later, to a zone or to the
        ' building, when xmlServ is set.
        xmlReq = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")

        ' Exact match on the id attribute among the direct Edificio children of the Edifici node.
        ' If guidEdif matches no child, everything down to the cleanup block is skipped and the
        ' grid stays empty.
        xmlEdi = xmlRisultati.GetChildWithAttr("Edificio", "id", guidEdif)
        If Not xmlEdi Is Nothing Then

            ' EP is the parent of every project-side value shown below. The general data rows read
            ' from it directly, and the service sections read from the Edificio or Zona node found
            ' beneath it.
            xmlImp = XMLPointerToPath(xmlEdi, "EP")
            If Not xmlImp Is Nothing Then


                livSic = CInt(LoadNum(XMLValueFromPath(xmlImp, "Calcolo_Prestazione_Energetica|Codice")))
                bExtendedTable = False
                ' Only a scope code that LoadNum turns into exactly 99 switches to the extended
                ' layout. Any other value keeps the full table, including limits, reference values
                ' and verifications.
                If LoadNum(XMLValueFromPath(xmlImp, "Ambito_Intervento|Codice")) = 99 Then
                    bExtendedTable = True
                End If

                'COMPONENTE ::: GENERALITA'
                Dim objGroupRow As New C1.WPF.FlexGrid.GroupRow
                ' Each row is added to the grid before its cells are filled, and every row below
                ' follows the same order. Level 0 marks a coloured section header. Indicator rows
                ' use level 1, and the renewable-coverage breakdown uses levels 2 and 3.
                grdIndicatori.Rows.Add(objGroupRow)
                objGroupRow.Background = Brushes.Black
                objGroupRow.Foreground = Brushes.White
                objGroupRow.Level = 0
                ' Cells are addressed by index: 0 label, 1 unit, 2 project value, 3 colour
                ' keyword, 4 limit or reference value. Header rows set the other four cells to
                ' empty strings.
                objGroupRow.Item(0) = "Dati generali"
                objGroupRow.Item(1) = ""
                objGroupRow.Item(2) = ""
                objGroupRow.Item(3) = ""
                objGroupRow.Item(4) = ""
                'AMBITO INTERVENTO
                xmlTemp = xmlImp.FindChild("Ambito_Intervento")
                ' Each general-data row is added only when its node exists under EP. A missing
                ' node shortens the section without leaving a placeholder row.
                If Not xmlTemp Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Ambito di intervento"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = XMLValueFromPath(xmlTemp, "Descrizione")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""
                End If

                'PROCEDURA
                xmlTemp = xmlImp.FindChild("Calcolo_Prestazione_Energetica")
                If Not xmlTemp Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Procedura"
                    objGroupRow.Item(1) = ""
                    ' Description and reference are joined into one cell. For example, a
                    ' Descrizione of ABC and a Riferimento of 7 produce the text "ABC - (Anno:
                    ' 7)".
                    objGroupRow.Item(2) = XMLValueFromPath(xmlTemp, "Descrizione") & " - " & "(Anno: " & XMLValueFromPath(xmlTemp, "Riferimento") & ")"
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""
                End If

                'ZONA CLIMATICA
                xmlTemp = xmlImp.FindChild("Zona_Climatica")
                If Not xmlTemp Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Zona climatica"
                    objGroupRow.Item(1) = ""
                    ' The climatic zone is shown exactly as stored in the node content, with no
                    ' parsing or numeric formatting.
                    objGroupRow.Item(2) = xmlTemp.Content
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""
                End If

                'GRADI GIORNO
                xmlTemp = xmlImp.FindChild("Gradi_Giorno")
                If Not xmlTemp Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Gradi giorno"
                    objGroupRow.Item(1) = ""
                    ' Degree days are also copied as raw text. Their display therefore follows the
                    ' XML content rather than the N02 and N03 formats used for most numbers below.
                    objGroupRow.Item(2) = xmlTemp.Content
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""
                End If

                If Not xmlImp Is Nothing Then
                    If guidZona <> "" Then
                        ' From here on, xmlTemp is the level node: either a Zona with a matching
                        ' guid found by a search beneath EP, or the first Edificio child of EP.
                        ' Every service section below takes its component node from xmlTemp.
                        xmlTemp = xmlImp.SearchForAttribute(xmlImp, "Zona", "guid", guidZona)
                        ' sLev1 records which level was chosen and later decides the
                        ' level-specific rows. Season durations and subsystem efficiencies appear
                        ' only for Edificio, and thousandth shares appear only for Zona.
                        sLev1 = "Zona"
                    Else
                        xmlTemp = xmlImp.FindChild("Edificio")
                        sLev1 = "Edificio"
                    End If

                End If

                'MODIFICA 18.03.2019
                'imposto la lettura di durate di stagione la codice il più possibile in comune
                'per il riscaldamento:
                'se "Edificio" le durate le leggo dal file delle verifiche ottimizzate
                'se "Zona" le durate le leggo dal file verifiche in move-in

                Dim xmlEdifRif As Chilkat.Xml 'Alias Move-In


                'in ogni caso gli edifici di rif. utili per i "Limiti" degli indicatori ci sono,
                'solo con un nodo Zona a livello di Edificio alias move-in
                xmlEdifRif = xmlResPEr.FindChild("Edificio_Riferimento")
                ' Takes the first Edificio under Edifici of the reference set and then its EP
                ' node. If any segment is missing, xmlEdifOttim is Nothing and the narrowing below
                ' is skipped. xmlEdifRif stays at Edificio_Riferimento and is later used for the
                ' season dates.
                xmlEdifOttim = XMLPointerToPath(xmlEdifRif, "Edifici|Edificio|EP")

                ' The reference pointer is narrowed only when it was found, which keeps the zone
                ' search from running on Nothing.
                If Not xmlEdifOttim Is Nothing Then
                    'se devo cercare il nodo "Zona", visto che gestiamo solo una componente per volta posso aggiornare xmlEdifOttim
                    If guidZona <> "" Then
                        ' The reference node is searched the same way as the project node. As a
                        ' result, the project value and the reference value in one row come from
                        ' the same level, zone or building.
                        xmlEdifOttim = xmlEdifOttim.SearchForAttribute(xmlEdifOttim, "Zona", "guid", guidZona)
                    Else
                        xmlEdifOttim = xmlEdifOttim.FindChild("Edificio")
                    End If

                End If

                If guidZona <> "" Then
                    ' xmlServ is narrowed to the same level as the project side: a Zona with the
                    ' matching guid when a zone is shown. Limits, verification texts, H'T, Asol,
                    ' YIE and the energy class are all read from this node.
                    If xmlReq IsNot Nothing Then xmlServ = xmlReq.SearchForAttribute(xmlReq, "Zona", "guid", guidZona)
                Else
                    ' At building level, the requirements node used is the Edificio child of
                    ' Requisiti_Minimi.
                    xmlServ = XMLPointerToPath(xmlReq, "Edificio")
                End If


                'VOLUME LORDO
                If Not xmlTemp Is Nothing Then
                    ' The volume row, like most numeric rows below, passes through LoadNum and is
                    ' formatted with N02. N02 uses the current culture's separators, so 1234.5
                    ' shows as 1,234.50 in an English culture and as 1.234,50 in an Italian one.
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Volume lordo"
                    objGroupRow.Item(1) = "[m³]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlTemp.GetChildContent("Volume_Lordo"))).ToString("N02")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""
                End If

                'COMPONENTE ::: RISCALDAMENTO
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Riscaldamento")
                ' xmlSuc is reused for each service section in turn: heating, cooling, hot water,
                ' ventilation, lighting, transport and global. Before each check it is reassigned
                ' from the level node with FindChild, which yields Nothing when the child is
                ' absent.
                If Not xmlSuc Is Nothing Then

                    'riscaldamento
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    ' The heating header is added whenever the Riscaldamento node exists, even if
                    ' the service is not marked as included. Only section headers and the orange
                    ' renewable sub-header receive explicit brushes.
                    objGroupRow.Background = Brushes.Red
                    objGroupRow.Foreground = Brushes.White
                    objGroupRow.Level = 0
                    objGroupRow.Item(0) = "Riscaldamento"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'DURATA STAGIONE
                    If sLev1 = "Edificio" Then

                        'riga UNI TS
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        ' The two heating season rows exist only at building level. Each shows
                        ' "start - end" in column 2 from the project building's Durata_Stagione
                        ' and the corresponding dates from the reference side in column 4.
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Durata stagione (UNI/TS 11300-1:2014 )"
                        objGroupRow.Item(1) = ""
                        ' This first row reads from the Calcolo sub-node under
                        ' Durata_Stagione|Riscaldamento. The second row reads Data_Inizio and
                        ' Data_Fine directly under Riscaldamento. With a start of A and an end of
                        ' B, the cell reads "A - B".
                        sValue = XMLValueFromPath(xmlEdi, "Durata_Stagione|Riscaldamento|Calcolo|Data_Inizio") & " - "
                        sValue = sValue & XMLValueFromPath(xmlEdi, "Durata_Stagione|Riscaldamento|Calcolo|Data_Fine")
                        objGroupRow.Item(2) = sValue
                        objGroupRow.Item(3) = ""

                        'leggo l'edificio automaticamente visto che per questa verifica non posso guardare le Zone
                        xmlCurr = XMLPointerToPath(xmlEdifRif, "Edifici|Edificio")
                        ' xmlCurr is a scratch pointer set here to the first Edificio under the
                        ' reference Edifici node. It is reassigned before each later use,
                        ' including the cooling season row and the consumption section.
                        sValue = XMLValueFromPath(xmlCurr, "Durata_Stagione|Riscaldamento|Calcolo|Data_Inizio") & " - "
                        sValue = sValue & XMLValueFromPath(xmlCurr, "Durata_Stagione|Riscaldamento|Calcolo|Data_Fine")
                        objGroupRow.Item(4) = sValue

                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Durata stagione (D.P.R. 412/1993)"
                        objGroupRow.Item(1) = ""
                        sValue = XMLValueFromPath(xmlEdi, "Durata_Stagione|Riscaldamento|Data_Inizio") & " - "
                        sValue = sValue & XMLValueFromPath(xmlEdi, "Durata_Stagione|Riscaldamento|Data_Fine")
                        objGroupRow.Item(2) = sValue
                        objGroupRow.Item(3) = ""

                        'tornando al DPR il sValue che leggo dal VE_SIC non può che essere lo stesso dello file VE_move-in:
                        sValue = XMLValueFromPath(xmlEdifOttim, "Durata_Stagione|Riscaldamento|Data_Inizio") & " - "
                        ' Unlike the row above, this row's reference dates come from xmlEdifOttim,
                        ' the narrowed reference node, rather than from the first reference
                        ' Edificio held in xmlCurr.
                        sValue = sValue & XMLValueFromPath(xmlEdifOttim, "Durata_Stagione|Riscaldamento|Data_Fine")
                        objGroupRow.Item(4) = sValue
                        'END MODIFICA 18.03.2019
                    End If

                    'SUPERFICIE DISPERDENTE
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Superficie disperdente"
                    objGroupRow.Item(1) = "[m²]"
                    ' Envelope geometry rows read from the heating node and sit outside its
                    ' Incluso check. They therefore appear whenever the Riscaldamento node exists.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Superficie_Disperdente"))).ToString("N02")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'SUPERFICIE UTILE
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Superficie utile"
                    objGroupRow.Item(1) = "[m²]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Suh"))).ToString("N02")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'rapporto S/V
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Rapporto S/V"
                    objGroupRow.Item(1) = "[1/m]"
                    ' Ratios use three decimals where areas use two. For example, 0.4567 is
                    ' displayed as 0.457.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Rapporto_SV"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'RAPPORTO SUPERFICIE TRASPARENTE / SUPERFICIE UTILE
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Rapporto Superficie trasparente / Superficie utile"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Rapporto_Strasparente_Su"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    ' At zone level, the heating section lists the thousandth share. The cooling,
                    ' hot water, ventilation, lighting and transport sections each repeat the same
                    ' test against their own node.
                    If sLev1 = "Zona" Then
                        'QUOTA MILL
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Quota millesimale"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""
                    End If

                    'TABELLA

                    'FABBISOGNO DI ENERGIA TERMICA PER IL RISCALDAMENTO
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia termica per il riscaldamento"
                    objGroupRow.Item(1) = "[kWh]"
                    ' The heating need is also outside the Incluso gate. Its comparison cell is
                    ' left empty.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Qhi"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'EPiinvol
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    ' Labels keep tags such as sub and symbol as part of the string. The grid
                    ' stores them unchanged, and how they are drawn is left to the cell factory
                    ' assigned at the end of the method.
                    objGroupRow.Item(0) = "EP<sub>H,nd</sub>"
                    objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Epiinvol"))).ToString("N03")
                    objGroupRow.Item(3) = ""


                    ' Column 4 here holds the envelope limit taken from the requirements node, not
                    ' a value from the reference building.
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Riscaldamento|Ep_invol|Limite"))).ToString("N03")

                    ' Comparison-only rows like this one leave the project cell empty and fill
                    ' only column 4. In the extended layout, this row is dropped together with the
                    ' other rows under the same guard.
                    If Not bExtendedTable Then

                        'EPiinvollimite 2019-2021 (NUOVO)
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>H,nd,limite(2019/21)</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = ""
                        objGroupRow.Item(3) = ""

                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Riscaldamento|Ep_invol|Limite_2019"))).ToString("N03")

                    End If

                    'QUALITA PRESTAZIONALE (nuovo)
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Qualità involucro"
                    objGroupRow.Item(1) = ""
                    ' The outcome text is shown unchanged in column 2 and mapped to a keyword in
                    ' column 3: Alta gives verde, Media gives giallo and Bassa gives rosso. Any
                    ' other text, including an empty one, leaves column 3 blank. The Case matching
                    ' ignores letter case.
                    objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Riscaldamento|Ep_invol|Qualita_Prestazionale")
                    sValue = XMLValueFromPath(xmlServ, "Riscaldamento|Ep_invol|Qualita_Prestazionale")
                    Select Case sValue
                        Case "Alta"
                            objGroupRow.Item(3) = "verde"
                        Case "Media"
                            objGroupRow.Item(3) = "giallo"
                        Case "Bassa"
                            objGroupRow.Item(3) = "rosso"
                        Case Else
                            objGroupRow.Item(3) = ""
                    End Select

                    objGroupRow.Item(4) = ""


                    ' Heating energy and efficiency rows require the Incluso child to read True.
                    ' Otherwise the heating section ends after the envelope quality row.
                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then


                        ' Ventilazione is a sibling of Riscaldamento under the level node, so it
                        ' is fetched from xmlTemp. The row that includes ventilation needs both
                        ' the node and its own Incluso flag.
                        xmlVent = xmlTemp.FindChild("Ventilazione")

                        If Not xmlVent Is Nothing AndAlso XMLValueFromPath(xmlVent, "Incluso") = "True" Then
                            'CONSUMO ENERGIA ELETTRICA RISCALDAMENTO IN PRESENZA DI VMC
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Fabbisogno di energia termica per il riscaldamento in presenza di VMC"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Qh_eff"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            ' The reference value comes from the reference building's
                            ' Riscaldamento|Qh_eff, read at the same level as the project value.
                            objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|Qh_eff"))).ToString("N03")
                        End If

                        'QPN risc ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per il riscaldamento"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' Primary energy rows pair the project value in kWh with the reference
                        ' building's value for the same tag. Both are shown with three decimals.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|QPnren"))).ToString("N03")

                        'QPy
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria  rinnovabile per il riscaldamento"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|QPren"))).ToString("N03")

                        'superficie utile 
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile del volume riscaldato"
                        objGroupRow.Item(1) = "[m²]"
                        ' This row reads the Superficie_Utile tag, whereas the earlier useful-area
                        ' row read Suh. They are separate children of the heating node.
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Superficie_Utile"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'EPy
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>H,nren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The non-renewable index is compared with the requirement limit from
                        ' xmlServ. The renewable row that follows compares with the reference
                        ' building instead.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Riscaldamento|EP|Limite"))).ToString("N03")

                        'EPy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>H,ren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|EPren"))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>H,tot</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        ' The total is computed by adding the renewable and non-renewable values
                        ' rather than read from the XML. With EPren 12.5 and EP 40.25, the cell
                        ' shows 52.750. Column 4 adds the reference building's EPren to the
                        ' requirement's non-renewable limit.
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|EPren"))) + LoadNum(XMLValueFromPath(xmlServ, "Riscaldamento|EP|Limite"))).ToString("N03")

                        ' Emission, regulation and distribution efficiencies are shown only at
                        ' building level and have no comparison value.
                        If sLev1 = "Edificio" Then
                            'ETAe
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Rendimento del sottosistema di emissione, <symbol>h</symbol><sub>e</sub>"
                            objGroupRow.Item(1) = ""
                            ' Efficiencies use four decimals, so 0.93456 is displayed as 0.9346.
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etae"))).ToString("N04")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""


                            'ETAc
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Rendimento del sottosistema di regolazione, <symbol>h</symbol><sub>rg</sub>"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etac"))).ToString("N04")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            'ETAd
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Rendimento del sottosistema di distribuzione, <symbol>h</symbol><sub>d</sub>"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etad"))).ToString("N04")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            ' In this building-only group, this is the only row with a comparison
                            ' value. It reads Etad from the reference building, formats it with
                            ' three decimals, and leaves the project cell empty.
                            If Not bExtendedTable Then
                                'Etad edificio di riferimento
                                objGroupRow = New C1.WPF.FlexGrid.GroupRow
                                grdIndicatori.Rows.Add(objGroupRow)
                                objGroupRow.Level = 1
                                objGroupRow.Item(0) = "Efficienza dei sottosistemi di utilizzazione, <symbol>h</symbol><sub>u</sub>"
                                objGroupRow.Item(1) = ""
                                objGroupRow.Item(2) = ""
                                objGroupRow.Item(3) = ""

                                objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|Etad"))).ToString("N03")

                            End If
                        End If

                        'ETAgms
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Efficienza media stagionale dell'impianto di riscaldamento, <symbol>h</symbol><sub>H</sub>"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etagms"))).ToString("N04")
                        objGroupRow.Item(3) = ""
                        ' The seasonal efficiency is compared with the reference building's
                        ' Etagms, shown with four decimals on both sides.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Riscaldamento|Etagms"))).ToString("N04")


                        If Not bExtendedTable Then
                            'verifica Etagms 
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Verifica efficienza media stagionale"
                            objGroupRow.Item(1) = ""

                            ' The verification text goes into column 2 and the colour into column
                            ' 3. Empty text gives no colour, Positiva gives verde, and any other
                            ' non-empty text gives rosso. The cooling and hot water seasonal
                            ' checks follow the same rule.
                            objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Riscaldamento|Etagms|Verifica")
                            sValue = XMLValueFromPath(xmlServ, "Riscaldamento|Etagms|Verifica")

                            If sValue <> "" Then
                                If sValue = "Positiva" Then
                                    objGroupRow.Item(3) = "verde"
                                Else
                                    objGroupRow.Item(3) = "rosso"
                                End If
                            Else
                                objGroupRow.Item(3) = ""
                            End If

                            objGroupRow.Item(4) = ""

                        End If

                        'solo per Zona

                        If Not xmlTemp.FindChild("Potenza_Termica_Utile") Is Nothing Then

                            'Pn
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            ' Presence is tested on the level node, xmlTemp, but the value is read
                            ' from the heating node. The row is therefore added whenever the level
                            ' node has a Potenza_Termica_Utile child.
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Potenza utile nominale del generatore, P<sub>n</sub>"
                            objGroupRow.Item(1) = "[kW]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Potenza_Termica_Utile"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                        End If

                        'QR solo con FER
                        If Not xmlSuc.FindChild("QR") Is Nothing Then

                            ' Heating renewable coverage appears only when the heating node has a
                            ' QR child. The cooling section, by contrast, always adds its coverage
                            ' row and falls back to zero.
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Copertura FER"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QR"))).ToString("N04")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                        End If

                    End If

                    'COMPONENTE ::: RAFFRESCAMENTO
                End If
                ' The cooling section starts only after the whole heating block. xmlSuc now holds
                ' the Raffrescamento child, or Nothing if the level node has none.
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Raffrescamento")
                If Not xmlSuc Is Nothing Then

                    'raffrescamento
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Background = Brushes.Blue
                    objGroupRow.Foreground = Brushes.White
                    objGroupRow.Level = 0
                    objGroupRow.Item(0) = "Raffrescamento"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'DURATA STAGIONE
                    If sLev1 = "Edificio" Then

                        ' Cooling has a single season row. Its dates are read directly under
                        ' Durata_Stagione|Raffrescamento, with no Calcolo sub-node, from the
                        ' project building and from the first reference Edificio.
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Durata stagione (UNI/TS 11300-1:2014 )"
                        objGroupRow.Item(1) = ""
                        sValue = XMLValueFromPath(xmlEdi, "Durata_Stagione|Raffrescamento|Data_Inizio") & " - "
                        sValue = sValue & XMLValueFromPath(xmlEdi, "Durata_Stagione|Raffrescamento|Data_Fine")
                        objGroupRow.Item(2) = sValue
                        objGroupRow.Item(3) = ""

                        xmlCurr = XMLPointerToPath(xmlEdifRif, "Edifici|Edificio")
                        sValue = XMLValueFromPath(xmlCurr, "Durata_Stagione|Raffrescamento|Data_Inizio") & " - "
                        sValue = sValue & XMLValueFromPath(xmlCurr, "Durata_Stagione|Raffrescamento|Data_Fine")
                        objGroupRow.Item(4) = sValue

                    End If

                    ' This first thousandth-share row in the cooling section is outside the
                    ' Incluso check.
                    If sLev1 = "Zona" Then
                        'QUOTA MILL
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Quota millesimale"
                        objGroupRow.Item(1) = "[%]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""
                    End If

                    'FABBISOGNO DI ENERGIA TERMICA PER IL RAFFRESCAMENTO
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia termica per il raffrescamento"
                    objGroupRow.Item(1) = "[kWh]"
                    ' Like the heating need, the cooling need is not gated by Incluso. It is
                    ' compared with the reference building's Qc.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Qc"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|Qc"))).ToString("N03")

                    'superficie utile
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Superficie utile"
                    objGroupRow.Item(1) = "[m²]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Suc"))).ToString("N02")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'EPeinvol
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "EP<sub>C,nd</sub>"
                    objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Epeinvol"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    ' The cooling envelope index is compared with the cooling envelope limit from
                    ' xmlServ.
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Raffrescamento|Ep_invol|Limite"))).ToString("N03")

                    If Not bExtendedTable Then

                        'verifica EPeinvol 
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Verifica"
                        ' In this row, column 1, normally the unit, holds the cooling node's
                        ' Verifica_EPi text. The colour follows a three-way rule: Positiva gives
                        ' verde, Negativa gives rosso, and anything else leaves the cell blank.
                        objGroupRow.Item(1) = xmlSuc.GetChildContent("Verifica_EPi")

                        objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Raffrescamento|Ep_invol|Verifica")
                        sValue = XMLValueFromPath(xmlServ, "Raffrescamento|Ep_invol|Verifica")
                        Select Case sValue
                            Case "Positiva"
                                objGroupRow.Item(3) = "verde"
                            Case "Negativa"
                                objGroupRow.Item(3) = "rosso"
                            Case Else
                                objGroupRow.Item(3) = ""
                        End Select
                        objGroupRow.Item(4) = ""

                    End If

                    'aggiungo Asol, YIE e livello prestazionale involucro
                    'questi dati verranno utilizzati per la simulazione dell'UTA da parte della squadra che lavora sul Locale

                    'aggiungo asol ed yie
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "A<sub>sol,est</sub>/A<sub>sup,utile</sub>"
                    objGroupRow.Item(1) = ""
                    ' Asol and YIE are read from the global envelope check in the requirements
                    ' node, not from the cooling node, and have no comparison value. Asol uses
                    ' four decimals and YIE uses two.
                    objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_Prestazione_Est_Involucro|Asol"))).ToString("N04")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""


                    'yie
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "YIE"
                    objGroupRow.Item(1) = "[W/m²K]"
                    objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_Prestazione_Est_Involucro|YIE"))).ToString("N02")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""


                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Qualità involucro"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = mFunctionXml.XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_Prestazione_Est_Involucro|Verifica")
                    sValue = mFunctionXml.XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_Prestazione_Est_Involucro|Verifica")
                    ' The keyword mapping matches the heating envelope quality row: Alta gives
                    ' verde, Media gives giallo, Bassa gives rosso, and anything else leaves the
                    ' cell blank.
                    Select Case sValue
                        Case "Alta"
                            objGroupRow.Item(3) = "verde"
                        Case "Media"
                            objGroupRow.Item(3) = "giallo"
                        Case "Bassa"
                            objGroupRow.Item(3) = "rosso"
                        Case Else
                            objGroupRow.Item(3) = ""
                    End Select
                    objGroupRow.Item(4) = ""


                    ' The remaining cooling rows, from the thousandth share through renewable
                    ' coverage, require the cooling node's Incluso child to read True.
                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then

                        If sLev1 = "Zona" Then
                            'QUOTA MILL
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Quota millesimale"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""
                        End If

                        ' xmlVent is fetched again from the level node because the heating lookup
                        ' runs only when heating exists and is included. Reusing the earlier value
                        ' could leave it unset.
                        xmlVent = xmlTemp.FindChild("Ventilazione")

                        If Not xmlVent Is Nothing AndAlso XMLValueFromPath(xmlVent, "Incluso") = "True" Then
                            'qc eff
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Fabbisogno di energia termica per il raffrescamento in presenza di VMC"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Qc_Eff"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|Qc_Eff"))).ToString("N03")

                        End If

                        'QPnren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per il raffrescamento"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|QPnren"))).ToString("N03")

                        'QPy
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria rinnovabile per il raffrescamento"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|QPren"))).ToString("N03")

                        'superficie utile 
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile del volume climatizzato"
                        objGroupRow.Item(1) = "[m²]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Su"))).ToString("N02")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'EPy
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>C,nren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' Unlike the other limit cells, this one holds the raw text from the
                        ' requirements node. It does not pass through LoadNum and is not
                        ' reformatted to three decimals.
                        objGroupRow.Item(4) = CStr(XMLValueFromPath(xmlServ, "Raffrescamento|EP|Limite"))


                        'EPy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>C,ren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|EPren"))))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>C,tot</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The cooling total mirrors the heating total: project EPren plus EP in
                        ' column 2, and reference EPren plus the cooling non-renewable limit in
                        ' column 4. With 3.1 and 10, column 4 shows 13.100.
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|EPren"))) + LoadNum(CStr(XMLValueFromPath(xmlServ, "Raffrescamento|EP|Limite")))).ToString("N03")

                        'ETAgms
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Efficienza media stagionale dell'impianto di raffrescamento, <symbol>h</symbol><sub>C</sub>"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etagms"))).ToString("N04")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Raffrescamento|Etagms"))).ToString("N04")

                        If Not bExtendedTable Then

                            'verifica Etagms 
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Verifica efficienza media stagionale"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Raffrescamento|Etagms|Verifica")
                            sValue = XMLValueFromPath(xmlServ, "Raffrescamento|Etagms|Verifica")
                            If sValue <> "" Then
                                If sValue = "Positiva" Then
                                    objGroupRow.Item(3) = "verde"
                                Else
                                    objGroupRow.Item(3) = "rosso"
                                End If
                            Else
                                objGroupRow.Item(3) = ""

                            End If

                            objGroupRow.Item(4) = ""

                        End If

                        'QR
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Copertura FER"
                        objGroupRow.Item(1) = "[%]"
                        ' The coverage row is added even when QR is absent. In that case it shows
                        ' zero formatted with four decimals, using the current culture's decimal
                        ' separator.
                        If Not xmlSuc.FindChild("QR") Is Nothing Then
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QR"))).ToString("N04")
                        Else
                            objGroupRow.Item(2) = CInt(0).ToString("N04")
                        End If

                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                    End If
                End If

                'COMPONENTE ::: ACQUA CALDA SANITARIA
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Acqua_Calda_Sanitaria")
                ' The hot water header depends only on the node existing. All of the section's
                ' indicator rows require Incluso to read True.
                If Not xmlSuc Is Nothing Then

                    'Acs
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Background = Brushes.Brown
                    objGroupRow.Foreground = Brushes.White
                    objGroupRow.Level = 0
                    objGroupRow.Item(0) = "Acqua calda sanitaria"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""


                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then

                        'superficie utile
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile"
                        objGroupRow.Item(1) = "[m²]"
                        ' Hot water area is read from the Su tag, the same tag the ventilation,
                        ' lighting and transport sections read.
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Su"))).ToString("N02")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        If sLev1 = "Zona" Then
                            'QUOTA MILL
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Quota millesimale"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""
                        End If


                        'QpW
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia termica per acqua calda sanitaria"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpW"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|QpW"))).ToString("N03")


                        'QPnren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per la produzione di acqua calda sanitaria"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|QPnren"))).ToString("N03")

                        'QPren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria rinnovabile per la produzione di acqua calda sanitaria"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|QPren"))).ToString("N03")

                        'Epnen
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<Sub>W,nren</Sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' As in the other services, only the non-renewable index is compared with
                        ' a requirement limit. The renewable and need rows use the reference
                        ' building's values.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Acqua_Calda_Sanitaria|EP|Limite"))).ToString("N03")

                        'Epy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<Sub>W,ren</Sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|EPren"))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<Sub>W,tot</Sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The total is reference EPren plus the hot water non-renewable limit. For
                        ' example, 2.5 and 20 give 22.500.
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|EPren"))) + LoadNum(CStr(XMLValueFromPath(xmlServ, "Acqua_Calda_Sanitaria|EP|Limite")))).ToString("N03")

                        'efficienza media stagionale 
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Efficienza media stagionale dell'impianto di produzione dell'acqua calda sanitaria, <symbol>h</symbol><sub>W</sub>"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Etagacs"))).ToString("N04")
                        objGroupRow.Item(3) = ""
                        ' The hot water seasonal efficiency uses the Etagacs tag on both the
                        ' project and reference sides.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Acqua_Calda_Sanitaria|Etagacs"))).ToString("N04")

                        If Not bExtendedTable Then

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Verifica efficienza media stagionale"
                            objGroupRow.Item(1) = ""
                            ' The verification text is read from Acqua_Calda_Sanitaria|Etagms
                            ' under xmlServ. The colour rule is the empty, Positiva or other rule
                            ' used for the other seasonal checks.
                            objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Acqua_Calda_Sanitaria|Etagms|Verifica")
                            sValue = XMLValueFromPath(xmlServ, "Acqua_Calda_Sanitaria|Etagms|Verifica")
                            If sValue <> "" Then
                                If sValue = "Positiva" Then
                                    objGroupRow.Item(3) = "verde"
                                Else
                                    objGroupRow.Item(3) = "rosso"
                                End If
                            Else
                                objGroupRow.Item(3) = ""

                            End If

                            objGroupRow.Item(4) = ""

                        End If

                        'QR
                        If xmlSuc.HasChildWithTag("QR") Then

                            ' HasChildWithTag only tests whether QR is present. The value is then
                            ' read and shown with three decimals, whereas heating and cooling
                            ' coverage use four.
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Copertura FER"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QR"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                        End If

                    End If

                    'COMPONENTE ::: VENTILAZIONE
                End If
                ' At building level, xmlTemp is set again to the Edificio child of EP, the same
                ' node chosen earlier. At zone level, the Zona found by guid is kept.
                If guidZona = "" Then xmlTemp = xmlImp.FindChild("Edificio")
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Ventilazione")
                ' From here on, the ventilation, lighting and transport sections add even their
                ' coloured header only when Incluso is True. Heating, cooling and hot water
                ' headers depend only on the node existing.
                If Not xmlSuc Is Nothing Then

                    'CONSUMO ELETTRICO VENTILAZIONE
                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then

                        'ventilazione
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Background = Brushes.LightBlue
                        objGroupRow.Foreground = Brushes.White
                        objGroupRow.Level = 0
                        objGroupRow.Item(0) = "Ventilazione"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = ""
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        If sLev1 = "Zona" Then

                            'QUOTA MILL
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Quota millesimale"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""
                        End If

                        'QPnren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per la ventilazione"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Ventilazione|QPnren"))).ToString("N03")

                        'Qren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria rinnovabile per la ventilazione"
                        objGroupRow.Item(1) = "[kWh]"
                        ' The renewable ventilation row reads the Qren tag on both sides, whereas
                        ' the other services read QPren.
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Qren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Ventilazione|Qren"))).ToString("N03")

                        'superficie utile
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile"
                        objGroupRow.Item(1) = "[m²]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Su"))).ToString("N02")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'Epnen
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>V,nren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The ventilation non-renewable index is compared with the ventilation
                        ' limit from the requirements node.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Ventilazione|EP|Limite"))).ToString("N03")


                        'Epy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>V,ren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Ventilazione|EPren"))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>V,tot</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The ventilation total is computed in the same way as the other
                        ' per-service totals, with both parts shown at three decimals.
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Ventilazione|EPren"))) + LoadNum(CStr(XMLValueFromPath(xmlServ, "Ventilazione|EP|Limite")))).ToString("N03")

                    End If

                    'COMPONENTE ::: ILLUMINAZIONE
                End If
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Illuminazione")
                If Not xmlSuc Is Nothing Then

                    ' The lighting section, including its header, requires the Illuminazione
                    ' node's Incluso child to read True.
                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then

                        'illuminazione
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Background = Brushes.Black
                        objGroupRow.Foreground = Brushes.White
                        objGroupRow.Level = 0
                        objGroupRow.Item(0) = "Illuminazione"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = ""
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'QPnren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per l'illuminazione"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Illuminazione|QPnren"))).ToString("N03")

                        'QPren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria rinnovabile per l'illuminazione"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Illuminazione|QPren"))).ToString("N03")

                        If sLev1 = "Zona" Then

                            'QUOTA MILL
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Quota millesimale"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""
                        End If

                        'superficie utile
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile"
                        objGroupRow.Item(1) = "[m²]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Su"))).ToString("N02")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'Epnen
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>L,nren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The lighting non-renewable index is compared with the lighting limit
                        ' from xmlServ. The renewable rows compare with the reference building.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Illuminazione|EP|Limite"))).ToString("N03")


                        'Epy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>L,ren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Illuminazione|EPren"))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>L,tot</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The lighting total in column 4 is reference EPren plus the lighting
                        ' limit.
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Illuminazione|EPren"))) + LoadNum(CStr(XMLValueFromPath(xmlServ, "Illuminazione|EP|Limite")))).ToString("N03")

                    End If

                    'srv trasporto
                End If
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Trasporto")
                If Not xmlSuc Is Nothing Then

                    ' The transport section, including its header, appears only when the Trasporto
                    ' node exists and its Incluso child reads True.
                    If XMLValueFromPath(xmlSuc, "Incluso") = "True" Then

                        'trasporto
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Background = Brushes.Brown
                        objGroupRow.Foreground = Brushes.White
                        objGroupRow.Level = 0
                        objGroupRow.Item(0) = "Trasporto"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = ""
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'QPnren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria non rinnovabile per il trasporto"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPnren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Trasporto|QPnren"))).ToString("N03")

                        'QPren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Fabbisogno di energia primaria rinnovabile per il trasporto"
                        objGroupRow.Item(1) = "[kWh]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Trasporto|QPren"))).ToString("N03")

                        If sLev1 = "Zona" Then
                            'QUOTA MILL
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Quota millesimale"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Quota_Millesimale"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""
                        End If


                        'superficie utile
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Superficie calpestabile"
                        objGroupRow.Item(1) = "[m²]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Su"))).ToString("N02")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""

                        'Epnen
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>T,nren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EP"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' The transport non-renewable index is compared with the transport limit
                        ' from the requirements node.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Trasporto|EP|Limite"))).ToString("N03")

                        'Epy ren
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>T,ren</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPren"))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Trasporto|EPren"))).ToString("N03")

                        'Eptot
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>G,tot</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = (LoadNum(CStr(xmlSuc.GetChildContent("EPren"))) + LoadNum(CStr(xmlSuc.GetChildContent("EP")))).ToString("N03")
                        objGroupRow.Item(3) = ""
                        ' Column 4 is reference EPren plus the transport limit, computed like the
                        ' other service totals.
                        objGroupRow.Item(4) = (LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Trasporto|EPren"))) + LoadNum(CStr(XMLValueFromPath(xmlServ, "Trasporto|EP|Limite")))).ToString("N03")

                    End If

                End If

                'COMPONENTE ::: GLOBALE

                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Globale")
                ' The global section reads project values from the level node's Globale child. The
                ' limit, verification, energy class, H'T and Asol values come from xmlServ.
                If Not xmlSuc Is Nothing Then

                    'globale
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Background = Brushes.Gray
                    objGroupRow.Foreground = Brushes.White
                    objGroupRow.Level = 0
                    objGroupRow.Item(0) = "Globale"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'EP nren
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "EP<sub>gl,nren</sub>"
                    objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPgl"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    ' The global non-renewable index is compared with the global limit from the
                    ' requirements node.
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|EP|Limite"))).ToString("N03")

                    If Not bExtendedTable Then

                        'EPrif 
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "EP<sub>gl,nren,rif,standard(2019/2021)</sub>"
                        objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                        objGroupRow.Item(2) = ""
                        objGroupRow.Item(3) = ""
                        ' The standard reference value comes from Globale|EpRif under xmlServ,
                        ' with an empty project cell.
                        objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|EpRif"))).ToString("N03")

                    End If

                    If Not bExtendedTable Then

                        'Verifica globale
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Verifica"
                        objGroupRow.Item(1) = ""
                        ' The global check uses a two-way rule. Only Positiva gives verde, and
                        ' everything else, including an empty value, gives rosso.
                        objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Globale|EP|Verifica")
                        If XMLValueFromPath(xmlServ, "Globale|EP|Verifica") = "Positiva" Then
                            objGroupRow.Item(3) = "verde"
                        Else
                            objGroupRow.Item(3) = "rosso"
                        End If

                        objGroupRow.Item(4) = ""

                    End If

                    'classe
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Classe energetica"
                    objGroupRow.Item(1) = ""
                    ' The energy class is copied as text from the requirements node and gets no
                    ' colour keyword.
                    objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Globale|Classe")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'EP ren
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "EP<sub>gl,ren</sub>"
                    objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPglren"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    ' The global renewable index is compared with the reference building's
                    ' EPglren.
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|EPglren"))).ToString("N03")

                    'EP tot
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "EP<sub>gl,tot</sub>"
                    objGroupRow.Item(1) = "[kWh/(m²·anno)]"
                    ' The global total is read from the EPglTot tag rather than summed, unlike the
                    ' per-service totals above.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("EPglTot"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|EPglTot"))).ToString("N03")

                    'COEFF GLOBALE H'T
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Coefficiente medio globale di scambio termico H'<sub>T</sub>"
                    objGroupRow.Item(1) = ""
                    ' Both the H'T value and its limit come from xmlServ and are shown with two
                    ' decimals. The unit cell is left blank.
                    objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|VerificaH1T|Valore"))).ToString("N02")
                    objGroupRow.Item(3) = ""

                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|VerificaH1T|Limite"))).ToString("N02")

                    If Not bExtendedTable Then
                        'verifica h1t globale
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Verifica H'<sub>T</sub>"
                        objGroupRow.Item(1) = ""
                        ' The H'T verification uses the same two-way rule as the global check, so
                        ' an empty outcome shows as rosso.
                        objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|VerificaH1T|Verifica")
                        If XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|VerificaH1T|Verifica") = "Positiva" Then
                            objGroupRow.Item(3) = "verde"
                        Else
                            objGroupRow.Item(3) = "rosso"
                        End If

                        objGroupRow.Item(4) = ""

                    End If

                    'aggiungo asol ed yie
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Rapporto tra l'area solare equivalente estiva e la superficie utile, A<sub>sol,est</sub>/A<sub>sup,utile</sub>"
                    objGroupRow.Item(1) = ""
                    ' Asol is shown as a value and its limit, both from xmlServ and both with four
                    ' decimals.
                    objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_ASolEst|Valore"))).ToString("N04")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_ASolEst|Limite"))).ToString("N04")


                    If Not bExtendedTable Then
                        'verifica asol est
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Verifica A<sub>sol,est</sub>/A<sub>sup,utile</sub>"
                        objGroupRow.Item(1) = ""
                        objGroupRow.Item(2) = XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_ASolEst|Verifica")
                        ' Two-way colour rule again: only Positiva gives verde.
                        If XMLValueFromPath(xmlServ, "Globale|Altre_Verifiche|Verifica_ASolEst|Verifica") = "Positiva" Then
                            objGroupRow.Item(3) = "verde"
                        Else
                            objGroupRow.Item(3) = "rosso"

                        End If

                        objGroupRow.Item(4) = ""

                    End If

                    'emissioni di CO2
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Emissioni di CO<sub>2</sub>"
                    objGroupRow.Item(1) = "[kgCO²/(m²·anno)]"
                    ' CO2 emissions have no comparison value.
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("CO2eq"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""


                    'quota rinnovabile nei consumi globali
                    If xmlSuc.HasChildWithTag("QR") Then
                        ' Global renewable coverage is added only when the Globale node has a QR
                        ' child.
                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 1
                        objGroupRow.Item(0) = "Copertura FER"
                        objGroupRow.Item(1) = "[%]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QR"))).ToString("N04")
                        objGroupRow.Item(3) = ""
                        objGroupRow.Item(4) = ""
                    End If

                    'OutputProjectPRO dentro in globale
                    If common.regularPROVersion Then

                        ' The renewable-coverage breakdown appears only when
                        ' common.regularPROVersion is True. xmlSuc now points at FER under the
                        ' level node, not under Globale. This overwrites the Globale pointer,
                        ' which is why the consumption section fetches Globale again.
                        xmlSuc = XMLPointerToPath(xmlTemp, "FER")

                        If Not xmlSuc Is Nothing Then

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            ' This sub-header sits at level 1 with an orange background. The
                            ' per-service totals below are level 2, and the hot water and global
                            ' detail rows are level 3.
                            objGroupRow.Background = Brushes.Orange
                            objGroupRow.Foreground = Brushes.White
                            objGroupRow.Level = 1
                            objGroupRow.Item(0) = "Copertura da fonti rinnovabili"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = ""
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria rinnovabile totale (riscaldamento), Q<sub>p,ren,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            ' Per-service renewable and total primary energy values are shown in
                            ' kWh with three decimals and no comparison column.
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpHren"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria totale (riscaldamento), Q<sub>p,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpHtot"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria rinnovabile totale (acs), Q<sub>p,ren,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpWren"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria totale (acs), Q<sub>p,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpWtot"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria rinnovabile totale (raffrescamento), Q<sub>p,ren,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpCren"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Energia primaria totale (raffrescamento), Q<sub>p,tot</sub>"
                            objGroupRow.Item(1) = "[kWh]"
                            objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("QpCtot"))).ToString("N03")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""


                            'ACS

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Acqua calda sanitaria"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = ""
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Quota di energia rinnovabile"
                            objGroupRow.Item(1) = "[%]"
                            ' Coverage percentages in this block use two decimals. The value and
                            ' its legal threshold are separate rows rather than columns 2 and 4 of
                            ' one row.
                            objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlSuc, "Copertura_ACS|QR"))).ToString("N02")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""


                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Quota limite di legge"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlSuc, "Copertura_ACS|QR_limite"))).ToString("N02")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Verifica"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = XMLValueFromPath(xmlSuc, "Copertura_ACS|Verifica_QR")

                            ' The hot water coverage check uses a three-way rule: Positiva gives
                            ' verde, Negativa gives rosso, and anything else leaves the cell
                            ' blank.
                            If XMLValueFromPath(xmlSuc, "Copertura_ACS|Verifica_QR") = "Positiva" Then
                                objGroupRow.Item(3) = "verde"
                            ElseIf XMLValueFromPath(xmlSuc, "Copertura_ACS|Verifica_QR") = "Negativa" Then
                                objGroupRow.Item(3) = "rosso"
                            Else
                                objGroupRow.Item(3) = ""
                            End If

                            objGroupRow.Item(4) = ""

                            'GLOBALE
                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 2
                            objGroupRow.Item(0) = "Globale"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = ""
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Quota di energia rinnovabile"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlSuc, "Copertura_Globale|QR"))).ToString("N02")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Quota limite di legge"
                            objGroupRow.Item(1) = "[%]"
                            objGroupRow.Item(2) = LoadNum(CStr(XMLValueFromPath(xmlSuc, "Copertura_Globale|QR_limite"))).ToString("N02")
                            objGroupRow.Item(3) = ""
                            objGroupRow.Item(4) = ""

                            objGroupRow = New C1.WPF.FlexGrid.GroupRow
                            grdIndicatori.Rows.Add(objGroupRow)
                            objGroupRow.Level = 3
                            objGroupRow.Item(0) = "Verifica"
                            objGroupRow.Item(1) = ""
                            objGroupRow.Item(2) = XMLValueFromPath(xmlSuc, "Copertura_Globale|Verifica_QR")

                            ' The global coverage check is two-way, so any text other than
                            ' Positiva, including an empty one, gives rosso.
                            If XMLValueFromPath(xmlSuc, "Copertura_Globale|Verifica_QR") = "Positiva" Then
                                objGroupRow.Item(3) = "verde"
                            Else
                                objGroupRow.Item(3) = "rosso"
                            End If

                            objGroupRow.Item(4) = ""

                        End If

                    End If


                End If
                'emissioni elec
                If Not xmlTemp Is Nothing Then xmlSuc = xmlTemp.FindChild("Globale") Else xmlSuc = Nothing
                'COMPONENTE ::: CONSUMI
                If Not xmlSuc Is Nothing Then
                ' From here, every read uses xmlSuc as the Globale node. xmlCurr only tests
                ' whether each consumption tag exists and then walks the fuel lists.
                objGroupRow = New C1.WPF.FlexGrid.GroupRow
                ' The Consumi header is always added once the Globale node exists, whichever services
                ' are included.
                grdIndicatori.Rows.Add(objGroupRow)
                objGroupRow.Background = Brushes.Green
                objGroupRow.Foreground = Brushes.White
                objGroupRow.Level = 0
                objGroupRow.Item(0) = "Consumi"
                objGroupRow.Item(1) = ""
                objGroupRow.Item(2) = ""
                objGroupRow.Item(3) = ""
                objGroupRow.Item(4) = ""

                'riscaldamento

                objGroupRow = New C1.WPF.FlexGrid.GroupRow
                grdIndicatori.Rows.Add(objGroupRow)
                objGroupRow.Level = 1
                objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per ausiliari riscaldamento"
                objGroupRow.Item(1) = "[kWhe]"
                ' Heating auxiliary electricity is added with no presence check and no reference
                ' value. The cooling, hot water, ventilation, lighting and transport electricity
                ' rows that follow appear only when their tag exists, and they take column 4 from
                ' the reference building's Globale node.
                objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_Riscaldamento"))).ToString("N03")
                objGroupRow.Item(3) = ""
                objGroupRow.Item(4) = ""

                'raffrescamento
                xmlCurr = xmlSuc.FindChild("Consumo_Energia_Elettrica_Raffrescamento")
                ' Each optional consumption row tests for its tag with FindChild, then reads the
                ' value again through GetChildContent on the Globale node.
                If Not xmlCurr Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per ausiliari raffrescamento"
                    objGroupRow.Item(1) = "[kWhe]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_Raffrescamento"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|Consumo_Energia_Elettrica_Raffrescamento"))).ToString("N03")

                End If

                'acs
                xmlCurr = xmlSuc.FindChild("Consumo_Energia_Elettrica_ACS")
                If Not xmlCurr Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per ausiliari acs"
                    objGroupRow.Item(1) = "[kWhe]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_ACS"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|Consumo_Energia_Elettrica_ACS"))).ToString("N03")

                End If


                'VENTILAZIONE
                xmlCurr = xmlSuc.FindChild("Consumo_Energia_Elettrica_Ventilazione")
                If Not xmlCurr Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per ventilazione"
                    objGroupRow.Item(1) = "[kWhe]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_Ventilazione"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|Consumo_Energia_Elettrica_Ventilazione"))).ToString("N03")

                End If

                'ILLUMINAZIONE
                xmlCurr = xmlSuc.FindChild("Consumo_Energia_Elettrica_Illuminazione")
                If Not xmlCurr Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per illuminazione"
                    objGroupRow.Item(1) = "[kWhe]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_Illuminazione"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|Consumo_Energia_Elettrica_Illuminazione"))).ToString("N03")

                End If

                'TRASPORTO
                xmlCurr = xmlSuc.FindChild("Consumo_Energia_Elettrica_Trasporto")
                If Not xmlCurr Is Nothing Then
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Fabbisogno di energia elettrica da rete per trasporto"
                    objGroupRow.Item(1) = "[kWhe]"
                    objGroupRow.Item(2) = LoadNum(CStr(xmlSuc.GetChildContent("Consumo_Energia_Elettrica_Trasporto"))).ToString("N03")
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = LoadNum(CStr(XMLValueFromPath(xmlEdifOttim, "Globale|Consumo_Energia_Elettrica_Trasporto"))).ToString("N03")

                End If

                'COMBUSTIBILI RISCALDAMENTO
                xmlCurr = xmlSuc.FindChild("Consumo_Combustibile_Riscaldamento")

                ' A fuel list is shown only when it has at least one child. The NumChildren test
                ' also ensures that FirstChild2 has an entry to move to.
                If Not xmlCurr Is Nothing AndAlso xmlCurr.NumChildren > 0 Then
                    'titolo sottogruppo combustibili
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Riscaldamento (Vettore energetico)"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'nodi singoli combustibili
                    xmlCurr.FirstChild2()
                    ' FirstChild2 has moved xmlCurr itself onto the first fuel entry instead of
                    ' returning a new object. Inside the loop, xmlCurr is therefore the current
                    ' fuel node, not the list.
                    Do Until xmlCurr Is Nothing

                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 2
                        ' Each fuel gets one level-2 row with its description, its unit in
                        ' brackets (a unit of kg becomes [kg]), and its consumption at three
                        ' decimals.
                        objGroupRow.Item(0) = xmlCurr.GetChildContent("Combustibile_Descrizione")
                        objGroupRow.Item(1) = "[" & xmlCurr.GetChildContent("Combustibile_Unita_Misura") & "]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlCurr.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                        objGroupRow.Item(3) = ""

                        'recupero il combustibile corrispondente dell'edificio di riferimento
                        xmlCombSuc = XMLPointerToPath(xmlEdifOttim, "Globale|Consumo_Combustibile_Riscaldamento")

                        ' The reference list is fetched again for every fuel because the inner
                        ' loop moves xmlCombSuc forward to its siblings. Without this fetch, the
                        ' next search would start part-way through the list or at Nothing.
                        If Not xmlCombSuc Is Nothing AndAlso xmlCombSuc.NumChildren > 0 Then
                            xmlCombSuc.FirstChild2()
                            Do Until xmlCombSuc Is Nothing
                                ' Fuels are paired by the content of Combustibile_id192. The first
                                ' match fills column 4 and ends the search. If there is no match,
                                ' column 4 stays empty for that fuel.
                                If xmlCombSuc.GetChildContent("Combustibile_id192") = xmlCurr.GetChildContent("Combustibile_id192") Then
                                    objGroupRow.Item(4) = LoadNum(CStr(xmlCombSuc.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                                    Exit Do
                                End If
                                ' NextSibling returns a separate object for the following entry,
                                ' or Nothing after the last one, which ends the inner loop.
                                xmlCombSuc = xmlCombSuc.NextSibling
                            Loop
                        End If

                        ' NextSibling2 advances xmlCurr in place and returns False at the last
                        ' entry. Setting xmlCurr to Nothing is what ends the Do Until loop.
                        If xmlCurr.NextSibling2 = False Then xmlCurr = Nothing

                    Loop

                End If

                ' Cooling fuels follow the same pattern: a level-1 title, one level-2 row per
                ' fuel, and a reference match by Combustibile_id192 from the reference building's
                ' Globale|Consumo_Combustibile_Raffrescamento.
                xmlCurr = xmlSuc.FindChild("Consumo_Combustibile_Raffrescamento")
                'COMBUSTIBILI raffrescamento
                If Not xmlCurr Is Nothing AndAlso xmlCurr.NumChildren > 0 Then
                    'titolo sottogruppo combustibili
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Raffrescamento (Vettore energetico)"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'nodi singoli combustibili
                    xmlCurr.FirstChild2()
                    Do Until xmlCurr Is Nothing

                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 2
                        objGroupRow.Item(0) = xmlCurr.GetChildContent("Combustibile_Descrizione")
                        objGroupRow.Item(1) = "[" & xmlCurr.GetChildContent("Combustibile_Unita_Misura") & "]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlCurr.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                        objGroupRow.Item(3) = ""

                        'recupero il combustibile corrispondente dell'edificio di riferimento
                        xmlCombSuc = XMLPointerToPath(xmlEdifOttim, "Globale|Consumo_Combustibile_Raffrescamento")

                        If Not xmlCombSuc Is Nothing AndAlso xmlCombSuc.NumChildren > 0 Then
                            xmlCombSuc.FirstChild2()
                            Do Until xmlCombSuc Is Nothing
                                ' Matching runs against a freshly fetched reference list for each
                                ' cooling fuel. The first equal id fills column 4.
                                If xmlCombSuc.GetChildContent("Combustibile_id192") = xmlCurr.GetChildContent("Combustibile_id192") Then
                                    objGroupRow.Item(4) = LoadNum(CStr(xmlCombSuc.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                                    Exit Do
                                End If
                                xmlCombSuc = xmlCombSuc.NextSibling
                            Loop
                        End If

                        ' xmlCurr is advanced in place, and setting it to Nothing at the last
                        ' cooling fuel ends the loop.
                        If xmlCurr.NextSibling2 = False Then xmlCurr = Nothing

                    Loop

                End If

                'ACS
                xmlCurr = xmlSuc.FindChild("Consumo_Combustibile_ACS")

                'COMBUSTIBILI ACS
                If Not xmlCurr Is Nothing AndAlso xmlCurr.NumChildren > 0 Then
                    'titolo sottogruppo combustibili
                    objGroupRow = New C1.WPF.FlexGrid.GroupRow
                    grdIndicatori.Rows.Add(objGroupRow)
                    objGroupRow.Level = 1
                    objGroupRow.Item(0) = "Acqua calda sanitaria (Vettore energetico)"
                    objGroupRow.Item(1) = ""
                    objGroupRow.Item(2) = ""
                    objGroupRow.Item(3) = ""
                    objGroupRow.Item(4) = ""

                    'nodi singoli combustibili
                    xmlCurr.FirstChild2()
                    Do Until xmlCurr Is Nothing

                        objGroupRow = New C1.WPF.FlexGrid.GroupRow
                        grdIndicatori.Rows.Add(objGroupRow)
                        objGroupRow.Level = 2
                        objGroupRow.Item(0) = xmlCurr.GetChildContent("Combustibile_Descrizione")
                        objGroupRow.Item(1) = "[" & xmlCurr.GetChildContent("Combustibile_Unita_Misura") & "]"
                        objGroupRow.Item(2) = LoadNum(CStr(xmlCurr.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                        objGroupRow.Item(3) = ""

                        'recupero il combustibile corrispondente dell'edificio di riferimento
                        xmlCombSuc = XMLPointerToPath(xmlEdifOttim, "Globale|Consumo_Combustibile_ACS")

                        ' The hot water fuel list reuses the same walk. The reference list is
                        ' re-read per fuel, and an unmatched fuel leaves column 4 empty.
                        If Not xmlCombSuc Is Nothing AndAlso xmlCombSuc.NumChildren > 0 Then
                            xmlCombSuc.FirstChild2()
                            Do Until xmlCombSuc Is Nothing
                                If xmlCombSuc.GetChildContent("Combustibile_id192") = xmlCurr.GetChildContent("Combustibile_id192") Then
                                    objGroupRow.Item(4) = LoadNum(CStr(xmlCombSuc.GetChildContent("Combustibile_Consumo"))).ToString("N03")
                                    Exit Do
                                End If
                                xmlCombSuc = xmlCombSuc.NextSibling
                            Loop
                        End If

                        ' The hot water fuel loop ends the same way, when NextSibling2 reports no
                        ' further entry.
                        If xmlCurr.NextSibling2 = False Then xmlCurr = Nothing

                    Loop

                End If

                End If


            End If

        End If

        ' These references are released on every path, including when the building or its EP node
        ' was not found.
        xmlCurr = Nothing
        xmlSuc = Nothing
        xmlTemp = Nothing
        xmlImp = Nothing
        xmlServ = Nothing
        xmlEdifOttim = Nothing
        xmlVent = Nothing
        xmlCombSuc = Nothing
        xmlEdi = Nothing

        'Imposto il nuovo cell-fact
        Dim factory As TreeVerifCellFactory = New TreeVerifCellFactory

        ' The cell factory is installed after the rows exist, and also when no rows were added.
        grdIndicatori.CellFactory = factory
        ' Columns 3 and 4 are hidden in the extended layout. bExtendedTable stays False when the
        ' EP node was not reached, so both columns remain visible in that case.
        grdIndicatori.Columns(3).Visible = Not bExtendedTable
        grdIndicatori.Columns(4).Visible = Not bExtendedTable


    End Sub

    ''' <summary>
    ''' Exports grdIndicatori, with whatever rows caricaDati has built, to a PDF file the user
    ''' picks. Nothing is written if the dialog is cancelled.
    ''' </summary>
    Public Sub Stampa()


        Dim dlg As New Microsoft.Win32.SaveFileDialog
        ' The suggested name has no extension, and the single filter offers PDF files only.
        dlg.FileName = "Risultati Indicatori" ' Default file name
        dlg.Filter = "PDF files (*.pdf)|*.pdf"
        Dim res = dlg.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and Value is True only when the user confirmed a
        ' file name.
        If res.Value Then

            ' The wait cursor covers both rendering and saving. It is reset only after the Try
            ' block.
            Mouse.OverrideCursor = Cursors.Wait
            Dim pdf As New C1.WPF.Pdf.C1PdfDocument()
            ' Landscape orientation and page-width scaling fit the five grid columns across the
            ' page.
            pdf.Landscape = True
            pdf.Compression = C1.WPF.Pdf.CompressionLevel.NoCompression

            Dim pdfOpts As New PdfExportOptions()
            pdfOpts.Margin = New Thickness(16)
            ' The 16-unit margin applies on every side, and the grid is then scaled to the
            ' remaining page width.
            pdfOpts.ScaleMode = ScaleMode.PageWidth
            pdfOpts.DocumentTitle = "Indicatori"
            ' The grid is rendered into the in-memory document before the file is opened. Only
            ' opening and saving are inside the Try block.
            GridExport.RenderGrid(pdf, grdIndicatori, pdfOpts)

            'Save the file
            Dim stream As Stream = Nothing
            Try
                ' OpenFile opens the path chosen in the dialog for writing, creating the file or
                ' overwriting an existing one.
                stream = dlg.OpenFile()
                If Not stream Is Nothing Then
                    pdf.Save(stream)
                End If

            Catch ex As Exception
                ' Any failure while opening or writing is shown in a message box with the
                ' exception text and is not rethrown.
                MessageBox.Show("Problema sul file. Errore originale: " & ex.Message)

            Finally
                ' The stream is closed in Finally, so the file handle is released whether saving
                ' succeeded or failed.
                If Not stream Is Nothing Then
                    stream.Close()
                End If
            End Try
            ' Clearing the override returns the cursor to whatever each control sets.
            Mouse.OverrideCursor = Nothing

        End If


    End Sub

End Class
