' Displays buildings and their zones from the XML tree in xmlEdifici in a tree view. For the
' selected node, it loads one plant-subsystem editor into gridScheda, and that editor works on the
' node's "Impianto" child. On load and on each selection, the control finds the node by guid,
' re-creates the editor named by the code kept in figlioSel, and raises events so the host can
' switch tabs, photovoltaic and primary-circuit options, and the title. Salva, Applica and Azzera
' forward to the current editor held in uc1. Option Compare Text makes every string comparison
' here case-insensitive, including the Select Case on type names, tags and editor codes.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
''' <summary>
''' Logica di interazione per ucMainImpianto.xaml
''' </summary>
Partial Public Class ucMainImpianto
    Inherits UserControl

    ''' <summary>
    ''' Kind of tree item currently selected; nullo covers any item that is neither a building nor a
    ''' zone.
    ''' </summary>
    Enum tipoSelTvw
        nullo
        edificio
        zona
    End Enum

    ''' <summary>
    ''' The tab events are raised after each building or zone selection, and the Si/No pairs report
    ''' whether photovoltaic and primary-circuit sections apply to the selected node.
    ''' </summary>
    Public Event gestTabsEdificio As EventHandler
    Public Event gestTabsZona As EventHandler
    Public Event circPrimarioRiscSi As EventHandler
    Public Event circPrimarioRiscNo As EventHandler
    Public Event circPrimarioRaffSi As EventHandler
    Public Event circPrimarioRaffNo As EventHandler
    Public Event fotovoltaicoSi As EventHandler
    Public Event fotovoltaicoNo As EventHandler
    ''' <summary>
    ''' Carries the breadcrumb title of the loaded editor, or only the section prefix when the grid
    ''' is emptied.
    ''' </summary>
    Public Event titolizza(titolo As String)

    ''' <summary>
    ''' Editor currently shown in gridScheda, or Nothing when the grid is empty. Because it is typed
    ''' Object, xmlElemento, Salva, Applica and Azzera are resolved on it at run time.
    ''' </summary>
    Public uc1 As Object

    ''' <summary>
    ''' Either an Edificio element itself or a parent whose first Edificio child starts the chain.
    ''' In both cases buildings are reached by walking NextSibling.
    ''' </summary>
    Public xmlEdifici As New chilkat.xml
    Private elencoEdifici As New Collections.ObjectModel.Collection(Of EdificioFabbricato)
    Private tipoTvwEdifici As tipoSelTvw = tipoSelTvw.nullo
    ''' <summary>
    ''' The bound tree item, typed Object so that sGuid is read the same way from both item classes.
    ''' </summary>
    Private elementSel As Object
    ''' <summary>
    ''' XML node of the selected building or zone; every editor is given its "Impianto" child.
    ''' </summary>
    Private xNodeSel As chilkat.Xml
    ''' <summary>
    ''' Code of the current editor. It is kept across selections so that picking another node
    ''' reopens the same kind of editor there.
    ''' </summary>
    Private figlioSel As String = ""

    ''' <summary>
    ''' figlioSel is set before the tree is filled, so the first selection opens the EMREH editor.
    ''' </summary>
    Private Sub ucMainImpianto_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        figlioSel = "EMREH"
        caricaEdifici()
        tipoTvwEdifici = tipoSelTvw.edificio
        RaiseEvent gestTabsEdificio(Me, e)

    End Sub

    ''' <summary>
    ''' The cases match full type names as returned by ToString on the bound item. Renaming either
    ''' item class or its namespace sends selections to Case Else.
    ''' </summary>
    Private Sub tvwImpiEdifici_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwImpiEdifici.SelectedItemChanged
        If Not e.NewValue Is Nothing Then
            'Impostazione informazioni dello Schema a sinistra
            elementSel = Nothing
            xNodeSel = Nothing
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato" 'Selezionato un Edificio
                    elementSel = DirectCast(tvwImpiEdifici.SelectedItem, EdificioFabbricato)
                    ' For a building, xmlImpianto is the building node itself, and xmlzona is the
                    ' first child of its Zone element, or Nothing when there is none.
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.edificio)
                    xmlImpianto = xNodeSel
                    xmlzona = getPrimoFiglioElem(elementSel.sGuid, tipoSelTvw.edificio)
                    ' Must run before the checks below, which may empty the grid again when the
                    ' editor just loaded no longer applies.
                    caricaUcFiglio(figlioSel)
                    RaiseEvent gestTabsEdificio(Me, e)
                    RaiseEvent fotovoltaicoSi(Me, e)
                    ' The primary circuit is offered only when getAccumuloPresente reports storage
                    ' for the heating/DHW section of the node's Impianto.
                    If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Riscaldamento_ACS") = True Then
                        RaiseEvent circPrimarioRiscSi(Me, e)
                    Else
                        'inserito per poter mostrare la relativa titolazione uc anche in assenza dell'uc Sistema
                        If figlioSel = "PRIMHW" Then
                            ' The primary-circuit editor was loaded at the line above. Clearing
                            ' uc1 as well as the grid makes a later Salva, Applica or Azzera do
                            ' nothing.
                            gridScheda.Children.Clear()
                            RaiseEvent titolizza("Impianto : Riscaldamento+ACS : ")
                            uc1 = Nothing
                        End If
                        'fine inserimento
                        RaiseEvent circPrimarioRiscNo(Me, e)
                    End If
                    If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Raffrescamento") = True Then
                        RaiseEvent circPrimarioRaffSi(Me, e)
                    Else
                        'inserito per poter mostrare la relativa titolazione uc anche in assenza dell'uc Sistema
                        If figlioSel = "PRIMC" Then
                            gridScheda.Children.Clear()
                            RaiseEvent titolizza("Impianto : Raffrescamento : ")
                            uc1 = Nothing
                        End If
                        'fine inserimento
                        RaiseEvent circPrimarioRaffNo(Me, e)
                    End If
                    tipoTvwEdifici = tipoSelTvw.edificio
                ' For a zone, the roles swap: xmlzona is the zone node and xmlImpianto is the
                ' building that contains it.
                Case "IXDEZA.ZonaFabbricato" 'Selezionata una Zona
                    elementSel = DirectCast(tvwImpiEdifici.SelectedItem, ZonaFabbricato)
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.zona)
                    xmlzona = xNodeSel
                    xmlImpianto = getPadreElemSelezionato(elementSel.sGuid, tipoSelTvw.zona)
                    caricaUcFiglio(figlioSel)
                    RaiseEvent gestTabsZona(Me, e)
                    RaiseEvent fotovoltaicoNo(Me, e)
                    ' Zones raise fotovoltaicoNo, so a photovoltaic editor is cleared here.
                    If figlioSel = "FOTOR" Then
                        gridScheda.Children.Clear()
                        RaiseEvent titolizza("Impianto : Rinnovabili : ")
                        uc1 = Nothing
                    End If
                    ' The same storage check as for buildings, applied to the zone's own Impianto
                    ' element.
                    If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Riscaldamento_ACS") = True Then
                        RaiseEvent circPrimarioRiscSi(Me, e)
                    Else
                        'inserito per poter mostrare la relativa titolazione uc anche in assenza dell'uc Sistema
                        If figlioSel = "PRIMHW" Then
                            gridScheda.Children.Clear()
                            RaiseEvent titolizza("Impianto : Riscaldamento+ACS : ")
                            uc1 = Nothing
                        End If
                        'fine inserimento
                        RaiseEvent circPrimarioRiscNo(Me, e)
                    End If
                    If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Raffrescamento") = True Then
                        RaiseEvent circPrimarioRaffSi(Me, e)
                    Else
                        'inserito per poter mostrare la relativa titolazione uc anche in assenza dell'uc Sistema
                        If figlioSel = "PRIMC" Then
                            gridScheda.Children.Clear()
                            RaiseEvent titolizza("Impianto : Raffrescamento : ")
                            uc1 = Nothing
                        End If
                        'fine inserimento
                        RaiseEvent circPrimarioRaffNo(Me, e)
                    End If
                    tipoTvwEdifici = tipoSelTvw.zona
                Case Else
                    ' Any other item type leaves xNodeSel at Nothing, so caricaUcFiglio loads no
                    ' editor until a building or zone is selected.
                    tipoTvwEdifici = tipoSelTvw.nullo
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Re-evaluates the primary circuit only while a storage editor (ACCUHW or ACCUC) is current,
    ''' since storage edits decide whether the circuit applies. It is called from the ACCUHW
    ''' editor's CheckCircPrimario event and after every Salva.
    ''' </summary>
    Private Sub controllaCircPrimario()
        If figlioSel = "ACCUHW" Then
            If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Riscaldamento_ACS") = True Then
                RaiseEvent circPrimarioRiscSi(Me, New EventArgs)
            Else
                RaiseEvent circPrimarioRiscNo(Me, New EventArgs)
            End If
        End If
        If figlioSel = "ACCUC" Then
            If getAccumuloPresente(xNodeSel.GetChildWithTag("Impianto"), "Raffrescamento") = True Then
                RaiseEvent circPrimarioRaffSi(Me, New EventArgs)
            Else
                RaiseEvent circPrimarioRaffNo(Me, New EventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds elencoEdifici from xmlEdifici. Because Collection(Of T) sends no change
    ''' notifications, the tree is detached first and reattached after refilling so it reads the new
    ''' contents.
    ''' </summary>
    Public Sub caricaEdifici()
        tvwImpiEdifici.ItemsSource = Nothing
        Dim xEdifici As chilkat.Xml = Nothing
        Dim xZone As chilkat.Xml = Nothing
        Dim xz As chilkat.Xml = Nothing
        Dim elem As EdificioFabbricato
        Dim zona As ZonaFabbricato
        Dim i As Integer = 0

        If Not xmlEdifici Is Nothing Then
            ' When the XML has no children, the tree stays empty (ItemsSource is already Nothing)
            ' and elencoEdifici keeps its old items.
            If xmlEdifici.NumChildren > 0 Then
                elencoEdifici.Clear()
                If xmlEdifici.Tag = "Edificio" Then
                    xEdifici = xmlEdifici
                Else
                    xEdifici = xmlEdifici.GetChildWithTag("Edificio")
                End If
                If Not xEdifici Is Nothing Then
                    ' Walks every following sibling, whatever its tag, starting from the first
                    ' Edificio.
                    While Not xEdifici Is Nothing
                        ' A building whose guid is "1000" is left out of the tree but still
                        ' counted by i. If that is the first sibling, i is already 1 at the next
                        ' building, so no item starts selected.
                        If xEdifici.GetAttrValue("guid") <> "1000" Then
                            elem = New EdificioFabbricato(xEdifici.GetAttrValue("id"))
                            elem.sGuid = xEdifici.GetAttrValue("guid")
                            elem.ColoreV = "Black"
                            elem.ImageV = "OfficeBuilding"
                            elem.IsExpanded = True
                            If i = 0 Then elem.IsSelected = True
                            elem.Zone.Clear()
                            ' Every child of the building's Zone element becomes a zone item,
                            ' whatever its tag. Zones start collapsed with an empty Ambienti list.
                            xZone = xEdifici.GetChildWithTag("Zone")
                            If Not xZone Is Nothing Then
                                xz = xZone.FirstChild
                                While Not xz Is Nothing
                                    zona = New ZonaFabbricato(xz.GetAttrValue("id"))
                                    zona.sGuid = xz.GetAttrValue("guid")
                                    zona.ImageV = "FloorPlan"
                                    zona.ColoreV = "Blue"
                                    zona.IsExpanded = False
                                    zona.Ambienti.Clear()
                                    elem.Zone.Add(zona)
                                    xz = xz.NextSibling
                                End While
                            End If
                            elencoEdifici.Add(elem)
                        End If
                        i += 1
                        xEdifici = xEdifici.NextSibling
                    End While
                    ' Reattached only when a building chain was found; otherwise the tree stays
                    ' empty.
                    tvwImpiEdifici.ItemsSource = elencoEdifici
                End If
            End If
        End If
        xEdifici = Nothing
        xZone = Nothing
        xz = Nothing
    End Sub

    ''' <summary>
    ''' Records the code even when no node is selected, so the next selection uses it. If
    ''' XMLPointerToPath finds no Impianto under the node, an empty one is created so each editor
    ''' below gets an element. Each case creates a fresh editor, gives it that Impianto element,
    ''' replaces the grid content, raises the title and keeps the editor in uc1. An unknown code
    ''' leaves the grid and uc1 as they were.
    ''' </summary>
    Sub caricaUcFiglio(tipoFiglio As String)
        figlioSel = tipoFiglio
        If Not xNodeSel Is Nothing Then
            If XMLPointerToPath(xNodeSel, "Impianto") Is Nothing Then
                xNodeSel.NewChild("Impianto", "")
            End If
            Select Case tipoFiglio
                Case "EMREH"
                    Dim uc As New ucRiscEmissione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    If Not tipoTvwEdifici = tipoSelTvw.edificio Then

                    End If
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Emissione/Regolazione (Risc)")
                    uc1 = Nothing
                    uc1 = uc
                Case "DSTRH"
                    Dim uc As New ucRiscDistribuzione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Distribuzione (Risc)")
                    uc1 = Nothing
                    uc1 = uc
                Case "EROGW"
                    Dim uc As New ucAcsErogazione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Erogazione (ACS)")
                    uc1 = Nothing
                    uc1 = uc
                Case "DSTRW"
                    Dim uc As New ucAcsDistribuzione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Distribuzione (ACS)")
                    uc1 = Nothing
                    uc1 = uc
                Case "ACCUHW"
                    Dim uc As New ucRiscAcsAccumulo
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    ' Subscribes storage edits in this editor to controllaCircPrimario, so the
                    ' primary-circuit options update without a save.
                    AddHandler uc.CheckCircPrimario, AddressOf controllaCircPrimario
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Accumulo")
                    uc1 = Nothing
                    uc1 = uc
                Case "PRIMHW"
                    Dim uc As New ucRiscAcsCircuitoPrimario
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Circuito primario")
                    uc1 = Nothing
                    uc1 = uc
                Case "GENRHW"
                    Dim uc As New ucRiscAcsGeneratore
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Riscaldamento+ACS : Generatore")
                    uc1 = Nothing
                    uc1 = uc
                Case "EMISC"
                    Dim uc As New ucRaffEmissione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Emissione")
                    uc1 = Nothing
                    uc1 = uc
                Case "REGOC"
                    Dim uc As New ucRaffRegolazione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Regolazione")
                    uc1 = Nothing
                    uc1 = uc
                Case "DSTRC"
                    Dim uc As New ucRaffDistribuzione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Distribuzione")
                    uc1 = Nothing
                    uc1 = uc
                Case "ACCUC"
                    Dim uc As New ucRaffAccumulo
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Accumulo")
                    uc1 = Nothing
                    uc1 = uc
                Case "PRIMC"
                    Dim uc As New ucRaffCircuitoPrimario
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Circuito primario")
                    uc1 = Nothing
                    uc1 = uc
                Case "GENRC"
                    Dim uc As New ucRaffGenerazione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Raffrescamento : Generatore")
                    uc1 = Nothing
                    uc1 = uc
                Case "FOTOR"
                    Dim uc As New ucRinnFotovoltaico
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Rinnovabili : Solare fotovoltaico")
                    uc1 = Nothing
                    uc1 = uc
                Case "TERMR"
                    Dim uc As New ucRinnTermico
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Rinnovabili : Solare termico")
                    uc1 = Nothing
                    uc1 = uc
                Case "DSTRV"
                    Dim uc As New ucAriaDistribuzione
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Ventilazione : Distribuzione aeraulica")
                    uc1 = Nothing
                    uc1 = uc
                Case "TRATV"
                    Dim uc As New ucAriaTrattamento
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Ventilazione : Trattamento aria")
                    uc1 = Nothing
                    uc1 = uc
                Case "PIATTAT"
                    Dim uc As New ucTrasporto
                    'nel file SintesiUsoEnergia e CCNN non è presente il tag Impianto per il figlio TRASPORTO/PIATTAFORME
                    uc.xmlElemento = xNodeSel.GetChildWithTag("Impianto")
                    If uc.xmlElemento Is Nothing Then
                        uc.xmlElemento = xNodeSel.NewChild("Impianto", "")
                    End If
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Impianto : Trasporto : Piattaforme")
                    uc1 = Nothing
                    uc1 = uc
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Linear search for the XML node with the given guid. For a building, the search walks the
    ''' sibling chain from the first Edificio. For a zone, it scans the Zone children of every
    ''' building. It returns Nothing when no guid matches or xmlEdifici is Nothing.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String, tipo As tipoSelTvw) As Chilkat.Xml
        getElementoSelezionato = Nothing
        Dim xEdifici As Chilkat.Xml = Nothing
        Dim xZona As Chilkat.Xml = Nothing
        Dim xZone As Chilkat.Xml = Nothing
        Select Case tipo
            Case tipoSelTvw.edificio
                If Not xmlEdifici Is Nothing Then
                    If xmlEdifici.Tag = "Edificio" Then
                        xEdifici = xmlEdifici
                    Else
                        xEdifici = xmlEdifici.GetChildWithTag("Edificio")
                    End If
                    If Not xEdifici Is Nothing Then
                        While Not xEdifici Is Nothing
                            If xEdifici.GetAttrValue("guid") = sGuid Then
                                getElementoSelezionato = xEdifici
                                Exit While
                            End If
                            xEdifici = xEdifici.NextSibling
                        End While
                    End If
                End If
            Case tipoSelTvw.zona
                If Not xmlEdifici Is Nothing Then
                    If xmlEdifici.Tag = "Edificio" Then
                        xEdifici = xmlEdifici
                    Else
                        xEdifici = xmlEdifici.GetChildWithTag("Edificio")
                    End If
                    If Not xEdifici Is Nothing Then
                        While Not xEdifici Is Nothing
                            xZone = xEdifici.GetChildWithTag("Zone")
                            If Not xZone Is Nothing Then
                                xZona = xZone.FirstChild
                                While Not xZona Is Nothing
                                    ' Exit While leaves only this inner loop, so the outer walk
                                    ' goes on through later buildings. If two zones share a guid,
                                    ' the last one found is returned.
                                    If xZona.GetAttrValue("guid") = sGuid Then
                                        getElementoSelezionato = xZona
                                        Exit While
                                    End If
                                    xZona = xZona.NextSibling
                                End While
                            End If
                            xEdifici = xEdifici.NextSibling
                        End While
                    End If
                End If
        End Select
        xEdifici = Nothing
        xZona = Nothing
        xZone = Nothing
    End Function
    ''' <summary>
    ''' Returns the building whose Zone element holds a child with the given guid, using the same
    ''' walk as getElementoSelezionato. For a building it returns Nothing.
    ''' </summary>
    Private Function getPadreElemSelezionato(sGuid As String, tipoFiglio As tipoSelTvw) As Chilkat.Xml
        getPadreElemSelezionato = Nothing
        Dim xEdifici As Chilkat.Xml = Nothing
        Dim xZona As Chilkat.Xml = Nothing
        Dim xZone As Chilkat.Xml = Nothing
        Select Case tipoFiglio
            Case tipoSelTvw.edificio
                Return Nothing
            Case tipoSelTvw.zona
                If Not xmlEdifici Is Nothing Then
                    If xmlEdifici.Tag = "Edificio" Then
                        xEdifici = xmlEdifici
                    Else
                        xEdifici = xmlEdifici.GetChildWithTag("Edificio")
                    End If
                    If Not xEdifici Is Nothing Then
                        While Not xEdifici Is Nothing
                            xZone = xEdifici.GetChildWithTag("Zone")
                            If Not xZone Is Nothing Then
                                xZona = xZone.FirstChild
                                While Not xZona Is Nothing
                                    ' As in the zone search above, only the inner loop ends here,
                                    ' so with duplicate zone guids the last containing building
                                    ' wins.
                                    If xZona.GetAttrValue("guid") = sGuid Then
                                        getPadreElemSelezionato = xEdifici
                                        Exit While
                                    End If
                                    xZona = xZona.NextSibling
                                End While
                            End If
                            xEdifici = xEdifici.NextSibling
                        End While
                    End If
                End If
        End Select
        xEdifici = Nothing
        xZona = Nothing
        xZone = Nothing
    End Function
    ''' <summary>
    ''' For a building guid, returns the first child of its Zone element. That is Nothing when the
    ''' building has no Zone element or the element is empty. The zona case returns Nothing.
    ''' </summary>
    Private Function getPrimoFiglioElem(sGuid As String, tipoElem As tipoSelTvw) As Chilkat.Xml
        getPrimoFiglioElem = Nothing
        Dim xEdifici As Chilkat.Xml = Nothing
        Dim xZone As Chilkat.Xml = Nothing
        Select Case tipoElem
            Case tipoSelTvw.edificio
                If Not xmlEdifici Is Nothing Then
                    If xmlEdifici.NumChildren > 0 Then
                        If xmlEdifici.Tag = "Edificio" Then
                            xEdifici = xmlEdifici
                        Else
                            xEdifici = xmlEdifici.GetChildWithTag("Edificio")
                        End If
                        If Not xEdifici Is Nothing Then
                            While Not xEdifici Is Nothing
                                If xEdifici.GetAttrValue("guid") = sGuid Then
                                    xZone = xEdifici.GetChildWithTag("Zone")
                                    If Not xZone Is Nothing Then getPrimoFiglioElem = xZone.FirstChild
                                    ' Here the single loop ends at the first building with a
                                    ' matching guid, unlike the zone searches.
                                    Exit While
                                End If
                                xEdifici = xEdifici.NextSibling
                            End While
                        End If
                    End If
                End If
            Case tipoSelTvw.zona

        End Select
        xEdifici = Nothing
        xZone = Nothing
    End Function
    ''' <summary>
    ''' Before saving, the editor is pointed again at the current node's Impianto element, which is
    ''' created if it is missing. Afterwards the primary circuit is re-checked because the saved
    ''' storage data may have changed. Any exception, including a failed run-time member lookup on
    ''' uc1, is shown in a message box and goes no further.
    ''' </summary>
    Sub Salva()
        Try
            If Not uc1 Is Nothing Then
                Dim appo As Chilkat.Xml = Nothing
                appo = xNodeSel.GetChildWithTag("Impianto")
                If appo Is Nothing Then
                    appo = xNodeSel.NewChild("Impianto", "")
                End If
                uc1.xmlElemento = appo
                uc1.Salva()
                controllaCircPrimario()
                appo = Nothing
            End If
        Catch ex As Exception
            MsgBox("Errore nel salvataggio dati: " & ex.Message & ". Contattare l'assistenza!")
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to the current editor. With no editor this does nothing, and there is no exception
    ''' handling here, unlike Salva.
    ''' </summary>
    Sub Applica()
        If Not uc1 Is Nothing Then
            uc1.Applica()
        End If
    End Sub
    ''' <summary>
    ''' Forwards to the current editor's Azzera when one is loaded. Errors reach the caller.
    ''' </summary>
    Sub Azzera()
        If Not uc1 Is Nothing Then
            uc1.Azzera()
        End If
    End Sub

End Class
