' Drives a WPF panel for energy carriers: it loads an archive XML file into a classification
' lookup and a grid, then turns each project Vettore_Energetico node into a DettaglioVettore under
' one VettoriPrj root shown in the tree. A guid attribute links each tree item to its XML node, so
' selecting an item finds the node by that attribute to fill the form, and adding or duplicating
' creates a node and a tree item sharing a new guid. Every handler works through the shared
' xmlVettoriEnergeticiProgetto, which Loaded sets from xmlProgetto, so Loaded must run before any
' button or selection handler.
Option Compare Text
Imports Chilkat
Imports Microsoft.Win32
Imports System.Xml
Imports System.Windows
Imports System.Collections.ObjectModel


Public Class ucVettori
    ''' <summary>
    ''' Root node of the project tree; the same instance is kept across reloads, which is why Loaded
    ''' clears its detail collection before refilling it.
    ''' </summary>
    Dim Vettoriprj1 As New VettoriPrj("Vettori energetici")
    Dim VettoriA As New VettoriPrj("Archivio vettori energetici")
    ''' <summary>
    ''' Lookup keyed by id192, holding a description and an image name, filled only from archive
    ''' entries marked Base.
    ''' </summary>
    Dim Cl192 As New Classificazione192


    Private Sub ucVettori_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim x As New cVettori
        Dim xnode As Xml
        Dim guid As String
        Dim i As Integer
        xmlVettoriEnergeticiArchivio.LoadXmlFile(tablesPath & "Vettori_Energetici.xml")

        Dim xnV As Xml
        xnV = XMLPointerToPath(xmlVettoriEnergeticiArchivio, "Vettore_Energetico")

        ' Only Base entries feed the lookup, and only the first entry for each id192 is kept;
        ' later duplicates are skipped by the ContainsKey check. With Option Compare Text, "base"
        ' also matches.
        While Not xnV Is Nothing
            If xnV.FindChild("Archivio").Content = "Base" Then
                Dim t As Integer
                t = LoadNum(xnV.FindChild("id192").Content)
                If Not Cl192.Classe192.ContainsKey(t) Then
                    Cl192.Classe192.Add(t, xnV.FindChild("Descrizione").Content)
                    Cl192.image192.Add(t, xnV.GetAttrValue("Image"))
                End If
            End If
            xnV = xnV.NextSibling
        End While
        ' Loaded runs again each time the control re-enters the visual tree, so the combo and the
        ' tree are emptied and refilled from the data.
        cboClassificazione.Items.Clear()
        ' Classe192 is read at keys 0 to Count-1, so a combo position equals an id192. Form
        ' selection and saving rely on this: ids 0, 1, 2 give three items, and picking the third
        ' stands for id192 2.
        For i = 0 To Cl192.Classe192.Count - 1 'aggiungi classificazione a vettori
            cboClassificazione.Items.Add(Cl192.Classe192(i))
        Next
        'VETTORI PRODOTTI
        'cerca tutti i vettori di archivio e caricali nella prima parte
        Dim VetArc = New ObservableCollection(Of cVettori)

        grdVettoriA.ItemsSource = Nothing

        xnode = XMLPointerToPath(xmlVettoriEnergeticiArchivio, "Vettore_Energetico")

        While Not xnode Is Nothing
            guid = XMLValueFromPath(xnode, "id")
            ' Every archive entry is listed, whatever its Archivio value; its classification text
            ' comes from Cl192 by the entry's id192.
            VetArc.Add(New cVettori With {.Classificazione = Cl192.Classe192(LoadNum(XMLValueFromPath(xnode, "id192"))),
                                       .Co2eq = XMLValueFromPath(xnode, "FECO2"),
                                       .Codice = XMLValueFromPath(xnode, "id"),
                                       .Descrizione = XMLValueFromPath(xnode, "Descrizione"),
                                       .Enel = XMLValueFromPath(xnode, "Elettrico"),
                                       .fpnren = XMLValueFromPath(xnode, "FPNREN"),
                                       .fpren = XMLValueFromPath(xnode, "FPREN"),
                                       .PCinf = XMLValueFromPath(xnode, "PC_I"),
                                       .UMisura = XMLValueFromPath(xnode, "UM")
                                       })
            xnode = xnode.NextSibling
        End While
        grdVettoriA.ItemsSource = VetArc

        'VETTORI PRODOTTI
        Vettoriprj1.DescrizioneV = "Vettori energetici di progetto"
        Vettoriprj1.ImageV = "Blur"

        'vettori progetto
        xmlVettoriEnergeticiProgetto = XMLPointerToPath(xmlProgetto, "Vettori_Energetici")
        Vettoriprj1.DettaglioVettore1.Clear()
        ' Each project node yields one tree item; the node is also updated in place with guid and
        ' Image attributes, so these persist with the project XML.
        xnode = xmlVettoriEnergeticiProgetto.FindChild("Vettore_Energetico")
        While Not xnode Is Nothing

            Dim det1 = New DettaglioVettore
            det1.DescrizioneV = XMLValueFromPath(xnode, "Descrizione")

            ' A node without a guid gets a new one, written back so the tree item and the node
            ' stay linked for the selection lookup.
            If xnode.GetAttrValue("guid") = "" Then
                guid = getGUID()
            Else
                guid = xnode.GetAttrValue("guid")
            End If
            det1.GuidV = guid
            xnode.AddAttribute("guid", guid)
            Dim img As String
            ' Only a missing Image attribute is filled, from the image of the node's id192
            ' classification; an existing value, even an empty one, is kept.
            If xnode.GetAttrValue("Image") Is Nothing Then
                img = Cl192.image192(LoadNum(XMLValueFromPath(xnode, "id192")))
                xnode.AddAttribute("Image", img)
            Else
                img = xnode.GetAttrValue("Image")
            End If

            det1.ImageV = img

            det1.ColoreV = "#FFDC4747"
            Vettoriprj1.DettaglioVettore1.Add(det1)

            xnode = xnode.NextSibling
        End While


        'VETTORI PRODOTTI Selezionato
        Vettoriprj1.IsSelected = True
        Vettoriprj1.IsExpanded = True
        Dim x_prj As New Collection(Of VettoriPrj) From {
            Vettoriprj1
        }

        ' The tree binds to an anonymous object exposing the root both alone and inside a one-item
        ' collection.
        tvwVettoriPrj.DataContext = New With {.firstcollection = Vettoriprj1, .Collections = x_prj}

    End Sub

    Private Sub tvwVettoriPrj_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwVettoriPrj.SelectedItemChanged
        ' Compares the item's ToString text with the qualified type name, so only detail items,
        ' not the VettoriPrj root, fill the form.
        If e.NewValue.ToString = "IXDEZA.DettaglioVettore" Then
            Dim guid As String = CType(tvwVettoriPrj.SelectedItem, DettaglioVettore).GuidV
            Dim xnV As Xml
            xnV = xmlVettoriEnergeticiProgetto.SearchForAttribute(xmlVettoriEnergeticiProgetto, "Vettore_Energetico", "guid", guid)
            If Not xnV Is Nothing Then
                txtdescrizione.Text = XMLValueFromPath(xnV, "Descrizione")
                If Not xnV.FindChild("id192") Is Nothing Then
                    ' The stored id192 becomes the combo index directly, matching how the combo
                    ' was filled in Loaded.
                    cboClassificazione.SelectedIndex = LoadNum(XMLValueFromPath(xnV, "id192"))
                    cboStato.Text = XMLValueFromPath(xnV, "Stato")
                    txtco2eq.Text = LoadNum(XMLValueFromPath(xnV, "FECO2"))
                    txtcodice.Text = XMLValueFromPath(xnV, "id")
                    ' Under Option Compare Text the check ignores case, so "true" also ticks the
                    ' box.
                    chkenel.IsChecked = IIf(XMLValueFromPath(xnV, "Elettrico") = "True", True, False)
                    txtfpnren.Text = LoadNum(XMLValueFromPath(xnV, "FPNREN"))
                    txtfpren.Text = LoadNum(XMLValueFromPath(xnV, "FPREN"))
                    txtpci.Text = LoadNum(XMLValueFromPath(xnV, "PC_I"))
                    cboUm.Text = XMLValueFromPath(xnV, "UM")
                Else
                    ' A node with no id192 child has only a description, for example one just
                    ' created by AggiungiVettore, so the other fields are emptied.
                    ResetDatiVettroe()
                End If
            End If
        End If
    End Sub

    Private Sub grdVettoriA_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles grdVettoriA.Loaded
        grdVettoriA.ColumnHeaders.Rows(0).Height = 45
    End Sub

    ''' <summary>
    ''' Clears every field except the description, which the selection handler has already set from
    ''' the node.
    ''' </summary>
    Private Sub ResetDatiVettroe()
        txtcodice.Text = ""
        cboClassificazione.SelectedIndex = -1
        cboStato.SelectedIndex = -1
        cboUm.SelectedIndex = -1
        chkenel.IsChecked = False
        txtfpnren.Text = Nothing
        txtfpren.Text = Nothing
        txtpci.Text = Nothing
        txtco2eq.Text = Nothing
    End Sub
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        Dim xnO As Xml
        xnO = xmlVettoriEnergeticiProgetto.NewChild("Vettore_Energetico", "")
        AggiungiVettore(xnO, "Nuovo vettore energetico")
    End Sub
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        ' Does nothing when the root or no item is selected.
        Dim sel As DettaglioVettore = TryCast(tvwVettoriPrj.SelectedItem, DettaglioVettore)
        If sel Is Nothing Then Exit Sub
        Dim guid As String = sel.GuidV
        Dim xnO As Xml
        xnO = xmlVettoriEnergeticiProgetto.NewChild("Vettore_Energetico", "")
        ' The new node gets a fresh guid and a Descrizione child with "Copia di" prepended; no
        ' other child values are copied from the source node.
        AggiungiVettore(xnO, "Copia di " & sel.DescrizioneV)


    End Sub

    ''' <summary>
    ''' Appends one child per form field to the given node. Archivio is written as Utente, so
    ''' Loaded's first pass never takes a classification from it. id192 is the combo index, which is
    ''' -1 after ResetDatiVettroe.
    ''' </summary>
    Private Sub SalvaVettore(ByVal xnO As Xml)
        xnO.NewChild("id", txtcodice.Text)
        xnO.NewChild("Descrizione", txtdescrizione.Text)
        xnO.NewChild("Archivio", "Utente")
        xnO.NewChild("FPNREN", ReplaceComma(txtfpnren.Text))
        xnO.NewChild("FPREN", ReplaceComma(txtfpren.Text))
        xnO.NewChild("FECO2", ReplaceComma(txtco2eq.Text))
        xnO.NewChild("UM", ReplaceComma(cboUm.Text))
        xnO.NewChild("PC_I", ReplaceComma(txtpci.Text))
        xnO.NewChild("Elettrico", IIf(chkenel.IsChecked.Value, "True", "False"))
        xnO.NewChild("Stato", ReplaceComma(cboStato.Text))
        xnO.NewChild("id192", ReplaceComma(cboClassificazione.SelectedIndex))
    End Sub

    ''' <summary>
    ''' The guid set first is read straight back, so the node and the new DettaglioVettore share it.
    ''' An empty Image attribute makes the next Loaded keep it rather than look one up by id192.
    ''' Adding to the ObservableCollection shows the item in the tree without rebinding.
    ''' </summary>
    Private Sub AggiungiVettore(ByVal xnO As Xml, ByVal descr As String)
        Dim guid As String
        xnO.AddAttribute("guid", getGUID())
        xnO.NewChild("Descrizione", descr)
        Dim det1 As New DettaglioVettore
        det1.DescrizioneV = descr
        If xnO.GetAttrValue("guid") = "" Then
            guid = getGUID()
        Else
            guid = xnO.GetAttrValue("guid")
        End If
        det1.GuidV = guid
        xnO.AddAttribute("guid", guid)
        xnO.AddAttribute("Image", "")
        Dim img As String
        det1.ImageV = img
        det1.ColoreV = "#FFDC4747"
        det1.IsExpanded = True
        Vettoriprj1.DettaglioVettore1.Add(det1)
        Vettoriprj1.IsSelected = True
        Vettoriprj1.IsExpanded = True

    End Sub

End Class
''' <summary>
''' Root item of the project tree. Its DettaglioVettore1 collection holds one entry per project
''' node, and the IsExpanded and IsSelected flags are set from code to open and select the root.
''' </summary>
Public Class VettoriPrj
    Public Property Nome As String
    Public Property DescrizioneV As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public classe192() As String
    Public Property DettaglioVettore1 As ObservableCollection(Of DettaglioVettore)
    Public Property IsExpanded As Boolean
    Public Property IsSelected As Boolean
    ''' <summary>
    ''' Creates the collection at construction, so Clear and Add in the panel never meet Nothing.
    ''' </summary>
    Public Sub New(ByVal name As String)
        Nome = name
        DettaglioVettore1 = New ObservableCollection(Of DettaglioVettore)
    End Sub
End Class
