' Lets the user replace one project structure with another compatible one across the buildings in
' the project XML. On load the source list is filled with each Struttura id under Opachi, and
' selecting index 0 fires the selection handler. That handler describes the source, refills the
' target list with structures of the same component type (and a compatible giacitura for opaque
' and transparent ones), and rebuilds the building tree. Choosing a target only updates its
' description. Sostituisci rewrites each matching Codice_Struttura in the Edifici subtree and
' raises gChanged. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class frmSostituzioneStruttura
    ''' <summary>
    ''' Backing list of the tree; a plain Collection raises no change notifications, so
    ''' EvidenziaLocali detaches and reattaches it as ItemsSource to make the tree show the rebuilt
    ''' content.
    ''' </summary>
    Dim elencoEdifici As New Collection(Of EdificioFabbricato)

    Private Sub CaricaListaComponentiDiProgetto()
        'Carica la lista dei titoli dello stratigrafico caricati nel DB dei materiali
        Dim xmlTmp As Chilkat.Xml
        xmlTmp = XMLPointerToPath(xmlStrutturePRJ, "Opachi|Struttura")
        ' Walks the first Struttura and its following siblings; the extra NextSibling check ends
        ' the loop as soon as the last sibling has been added.
        Do Until xmlTmp Is Nothing
            Me.lstComponenti.Items.Add(xmlTmp.GetAttrValue("id"))
            If xmlTmp.NextSibling Is Nothing Then Exit Do
            xmlTmp = xmlTmp.NextSibling
        Loop
        ' Selecting the first entry raises lstComponenti_SelectionChanged, which fills the rest of
        ' the window.
        Me.lstComponenti.SelectedIndex = 0

    End Sub

    Private Sub lstComponenti_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstComponenti.SelectionChanged
        Dim xmlTmp As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
        Dim xmlG As Chilkat.Xml = xmlTmp.SearchForAttribute(xmlTmp, "Struttura", "id", Me.lstComponenti.SelectedValue)
        'Descrizione componente corrente
        Me.lblComponenti.Text = ComponiStringaDescrittiva(xmlG, "Componente sorgente")
        'Carica i componenti compatibili per la sostituzione
        Me.lstComponentiNew.Items.Clear()
        ' The target list was cleared just before, so switching source never leaves targets of the
        ' previous type; the source itself also passes the filter, and btnSostituisci ignores a
        ' target equal to the source.
        CaricaListaComponentiCompatibili(xmlG.GetAttrValue("Tipo_Di_Componente"), XMLValueFromPath(xmlG, "Dati_Componente|Giacitura|Codice"))
        ' When nothing is compatible no target gets selected, the target handler exits on a null
        ' value, and lblComponentiNew keeps the previous description.
        If Me.lstComponentiNew.Items.Count > 0 Then
            Me.lstComponentiNew.SelectedIndex = 0
        End If
        'Evidenzia i locali che usano attualmente la struttura
        EvidenziaLocali()

    End Sub

    ''' <summary>
    ''' Rebuilds the tree from each building under Edifici with its zones and their rooms; the nodes
    ''' do not depend on the selected structure, buildings and zones are expanded, and only the
    ''' first building is selected.
    ''' </summary>
    Private Sub EvidenziaLocali()
        Dim xmlTmp As Chilkat.Xml
        Dim xmlL, xmlA, xmlZ As Chilkat.Xml
        Dim edificioL As EdificioFabbricato
        Dim zonaL As ZonaFabbricato
        Dim ambienteL As AmbienteFabbricato
        Dim contCiclo As Integer = 0

        ' xmlImpianto is not a local of this method, so the node assigned here stays after it
        ' returns.
        xmlImpianto = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
        ' Clears the tree first, so it stays empty when the project has no buildings and the
        ' method exits early.
        Me.tvwAmbienti.ItemsSource = Nothing
        If xmlImpianto Is Nothing Then Exit Sub
        If xmlImpianto.NumChildren = 0 Then Exit Sub
        elencoEdifici.Clear()
        ' Accepts the path result either as the Edificio node itself or as a parent holding one.
        If xmlImpianto.Tag = "Edificio" Then
            xmlTmp = xmlImpianto
        Else
            xmlTmp = xmlImpianto.GetChildWithTag("Edificio")
        End If
        If xmlTmp Is Nothing Then Exit Sub

        Do Until xmlTmp Is Nothing
            'Carica EdificioFabbricato
            edificioL = New EdificioFabbricato(xmlTmp.GetAttrValue("id"))
            edificioL.sGuid = xmlTmp.GetAttrValue("guid")
            edificioL.ColoreV = "Black"
            edificioL.ImageV = "OfficeBuilding"
            edificioL.IsExpanded = True
            If contCiclo = 0 Then
                edificioL.IsSelected = True
            End If

            'Carica le zone
            edificioL.Zone.Clear()

            xmlZ = xmlTmp.GetChildWithTag("Zone")
            If Not xmlZ Is Nothing Then
                xmlL = xmlZ.FirstChild
                Do Until xmlL Is Nothing
                    zonaL = New ZonaFabbricato(xmlL.GetAttrValue("id"))
                    zonaL.sGuid = xmlL.GetAttrValue("guid")

                    zonaL.ImageV = "FloorPlan"
                    zonaL.ColoreV = "Blue"
                    zonaL.IsExpanded = True
                    'Carica gli ambienti della zona
                    zonaL.Ambienti.Clear()
                    edificioL.Zone.Add(zonaL)
                    ' xmlZ is reused for the Ambienti node; the zone loop advances through xmlL,
                    ' so losing the Zone pointer here does not affect it.
                    xmlZ = xmlL.GetChildWithTag("Ambienti")
                    If Not xmlZ Is Nothing Then
                        xmlA = xmlZ.FirstChild
                        Do Until xmlA Is Nothing
                            ambienteL = New AmbienteFabbricato(xmlA.GetAttrValue("id"))
                            ambienteL.sGuid = xmlA.GetAttrValue("guid")
                            ambienteL.ImageV = "SquareOutline"
                            ambienteL.ColoreV = "Orange"
                            zonaL.Ambienti.Add(ambienteL)
                            xmlA = xmlA.NextSibling
                        Loop
                    End If

                    xmlL = xmlL.NextSibling
                Loop
            End If

            'aggiunge l'edificio alla collezione
            Me.elencoEdifici.Add(edificioL)
            contCiclo += 1
            ' Each following sibling becomes a building, without checking its tag.
            xmlTmp = xmlTmp.NextSibling
        Loop
        'Carica gli edifici nell'albero
        Me.tvwAmbienti.ItemsSource = Me.elencoEdifici
        'Azzera i puntatori CHilkat
        xmlTmp = Nothing
        xmlL = Nothing
        xmlA = Nothing
        xmlZ = Nothing

    End Sub

    ''' <summary>
    ''' Adds the id of each Struttura whose Tipo_Di_Componente equals the source's; Ponte termico,
    ''' Pavimento and Cassonetto need nothing more, Opaco and Trasparente also need a compatible
    ''' giacitura, and any other type adds nothing.
    ''' </summary>
    Private Sub CaricaListaComponentiCompatibili(str_tipoComponente As String, giacituraOld As String)
        'Carica la lista dei componenti compatibili con il tipo e la giacitura indicati
        Dim xmlTmp As Chilkat.Xml
        Dim sn As Boolean
        Dim xCodGiacitura As Integer
        xmlTmp = XMLPointerToPath(xmlStrutturePRJ, "Opachi|Struttura")
        Do Until xmlTmp Is Nothing
            sn = False
            If xmlTmp.GetAttrValue("Tipo_Di_Componente") = str_tipoComponente Then
                'Condizioni differenziate per tipo di componente
                Select Case str_tipoComponente
                    Case "Opaco", "Trasparente"
                        xCodGiacitura = XMLValueFromPath(xmlTmp, "Dati_Componente|Giacitura|Codice")
                        ' giacituraOld is a string matched against numbers: codes 1, 2, 3, 7 and 8
                        ' need the same code, while 4, 5 and 6 accept any code from 4 to 6, so a
                        ' source with 5 lists candidates with 4, 5 or 6 but not 7; any other code
                        ' lists none.
                        Select Case giacituraOld
                            Case 1, 2, 3, 7, 8
                                If xCodGiacitura = giacituraOld Then
                                    sn = True
                                End If
                            Case 4, 5, 6
                                If xCodGiacitura > 3 And xCodGiacitura < 7 Then
                                    sn = True
                                End If
                        End Select

                    Case "Ponte termico"
                        sn = True
                    Case "Pavimento"
                        sn = True
                    Case "Cassonetto"
                        sn = True
                End Select

                If sn = True Then
                    Me.lstComponentiNew.Items.Add(xmlTmp.GetAttrValue("id"))
                End If
            End If
            If xmlTmp.NextSibling Is Nothing Then Exit Do
            xmlTmp = xmlTmp.NextSibling
        Loop

    End Sub

    Private Sub lstComponentiNew_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstComponentiNew.SelectionChanged
        If Me.lstComponentiNew.SelectedValue Is Nothing Then Exit Sub
        Dim xmlTmp As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
        Dim xmlG As Chilkat.Xml = xmlTmp.SearchForAttribute(xmlTmp, "Struttura", "id", Me.lstComponentiNew.SelectedValue)
        'Descrizione componente destinazione
        Me.lblComponentiNew.Text = ComponiStringaDescrittiva(xmlG, "Componente destinazione")

    End Sub

    ''' <summary>
    ''' Returns a XAML fragment as text: a blue header with S, then Descrizione, the component type
    ''' and, only for Opaco and Trasparente, the giacitura description; values are concatenated into
    ''' the markup as they are.
    ''' </summary>
    Private Function ComponiStringaDescrittiva(xn As Chilkat.Xml, S As String) As String
        Dim str_tmp As String = ""
        str_tmp = str_tmp & "<Grid Grid.Row='1' TextElement.FontSize='12'>"

        str_tmp = str_tmp & "<WrapPanel HorizontalAlignment='Center'>"

        str_tmp = str_tmp & "<Border BorderBrush='CORNFLOWERBLUE' BorderThickness='1' Margin='0'> "
        str_tmp = str_tmp & "<StackPanel Background='#f9f9f9'>"
        str_tmp = str_tmp & "<Border Background='CORNFLOWERBLUE'>"
        str_tmp = str_tmp & "<TextBlock Foreground='WHITE' FontWeight='Bold' Text='" & S & "'/>"
        str_tmp = str_tmp & "</Border>"
        str_tmp = str_tmp & "<StackPanel Width = '250' Margin='0'>"
        str_tmp = str_tmp & "<TextBlock >" & XMLValueFromPath(xn, "Descrizione") & "</TextBlock>"
        str_tmp = str_tmp & "<TextBlock ><Bold>Tipo di componente:</Bold> " & xn.GetAttrValue("Tipo_Di_Componente") & "</TextBlock>"

        If xn.GetAttrValue("Tipo_Di_Componente") = "Opaco" Or xn.GetAttrValue("Tipo_Di_Componente") = "Trasparente" Then
            str_tmp = str_tmp & "<TextBlock ><Bold>Giacitura:</Bold> " & XMLValueFromPath(xn, "Dati_Componente|Giacitura|Descrizione") & "</TextBlock>"
        End If
        str_tmp = str_tmp & "</StackPanel>"
        str_tmp = str_tmp & "</StackPanel>"
        str_tmp = str_tmp & "</Border>"
        str_tmp = str_tmp & "</WrapPanel>"

        str_tmp = str_tmp & "</Grid>"
        ComponiStringaDescrittiva = str_tmp

    End Function

#Region "Controlli Form"

    Private Sub frmSostituzioneStruttura_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        CaricaListaComponentiDiProgetto()
    End Sub

    ''' <summary>
    ''' Every element of the buildings built on the source structure (Codice_Struttura) takes the
    ''' code of the selected target; Allinea dati or the calculation then reads the target's data.
    ''' </summary>
    Private Sub btnSostituisci_Click(sender As Object, e As RoutedEventArgs) Handles btnSostituisci.Click
        Dim sOld As String = Me.lstComponenti.SelectedValue
        Dim sNew As String = Me.lstComponentiNew.SelectedValue
        Dim nSostituiti As Integer = 0
        ' A list without selection gives Nothing, which VB treats as equal to an empty string, so
        ' the handler also exits when either list has no selection; replacing a structure with
        ' itself is skipped.
        If sOld = "" Or sNew = "" Or sOld = sNew Then Exit Sub
        Dim xmlE As Chilkat.Xml = XMLPointerToPath(xmlProgetto, "Edifici")
        Dim xmlC As Chilkat.Xml = xmlE.SearchForContent(xmlE, "Codice_Struttura", sOld)
        Do Until xmlC Is Nothing
            xmlC.Content = sNew
            nSostituiti += 1
            ' Each search resumes after the node just rewritten, so every Codice_Struttura holding
            ' sOld in Edifici is visited once; with three such nodes the loop runs three times and
            ' the message reports 3.
            xmlC = xmlE.SearchForContent(xmlC, "Codice_Struttura", sOld)
        Loop
        ' gChanged is raised only when something was rewritten, so a search with no match leaves
        ' the project unmarked.
        If nSostituiti > 0 Then gChanged = True
        MsgBox("Elementi sostituiti: " & nSostituiti, MsgBoxStyle.Information)
    End Sub

    Private Sub btnChiudi_Click(sender As Object, e As RoutedEventArgs) Handles btnChiudi.Click
        Me.Close()
    End Sub
#End Region

End Class
