' Edits the cooling distribution segments kept under a Raffrescamento/Distribuzione node of an XML
' element, showing air segments and water segments in two separate lists. On load it finds or
' creates those nodes, fills the combos, reads the existing segments and sets the button states.
' Selecting a segment in either list clears the other list, stores its guid in selectedGuid and
' loads its data into the detail tab. The add, duplicate and delete handlers change the in-memory
' list and the XML tree together, matched by guid. Option Compare Text makes string comparisons
' such as the Tag test case-insensitive.
Option Compare Text

Imports System.Windows

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set by the caller before the control loads; the Loaded handler may replace it with its
    ''' Raffrescamento child.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    Private listDistrAria As New List(Of cDistribuzioneC)
    Private listDistrAcqua As New List(Of cDistribuzioneC)
    ''' <summary>
    ''' Parent node of the segment elements; the duplicate handlers do nothing while it is Nothing.
    ''' </summary>
    Private xmlDistribuz As Chilkat.Xml
    ''' <summary>
    ''' Guid of the segment shown in the detail tab; an empty string means nothing is selected.
    ''' </summary>
    Private selectedGuid As String = ""

    ''' <summary>
    ''' True only while the Loaded handler runs its setup steps.
    ''' </summary>
    Dim bCarica As Boolean


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucRaffDistribuzione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Raffrescamento") Then
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If xmlElemento IsNot Nothing Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                    If xmlDistribuz Is Nothing Then
                        xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                    End If
                End If
            ElseIf xmlElemento.Tag <> "Raffrescamento" Then
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
                xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
            End If
        End If

        bCarica = True
        popolaCombo()
        resettaDati()
        ' provenienza is set before Inizializza, so the initialisation sees the value 3.
        ucAppA.provenienza = 3
        ucAppA.Inizializza()
        ' The detail tab stays hidden until a segment is selected.
        tabDati.Visibility = Visibility.Collapsed
        leggiDistribuzioni()

        pulsantiAria()
        pulsantiAcqua()
        bCarica = False
    End Sub

    Private Sub lstAria_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstAria.SelectionChanged
        ' UnselectAll on the other list raises that list's SelectionChanged with index -1, and
        ' this guard ignores it, so the two handlers do not re-trigger each other.
        If lstAria.SelectedIndex <> -1 Then
            lstAcqua.UnselectAll()
            Dim tmpcDist As cDistribuzioneC = TryCast(lstAria.SelectedItem, cDistribuzioneC)

            selectedGuid = ""
            If tmpcDist IsNot Nothing Then
                selectedGuid = tmpcDist.Guid
                If selectedGuid <> "" Then
                    resettaDati()
                    caricaDati()
                    tabDati.Visibility = Visibility.Visible
                End If
            Else
                resettaDati()
                tabDati.Visibility = Visibility.Collapsed
            End If
            pulsantiAria()
            pulsantiAcqua()
        End If
    End Sub

    Private Sub lstAcqua_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstAcqua.SelectionChanged
        If lstAcqua.SelectedIndex <> -1 Then
            lstAria.UnselectAll()
            Dim tmpcDist As cDistribuzioneC = TryCast(lstAcqua.SelectedItem, cDistribuzioneC)

            selectedGuid = ""
            If tmpcDist IsNot Nothing Then
                selectedGuid = tmpcDist.Guid
                If selectedGuid <> "" Then
                    resettaDati()
                    caricaDati()
                    tabDati.Visibility = Visibility.Visible
                End If
            Else
                resettaDati()
                tabDati.Visibility = Visibility.Collapsed
            End If
            pulsantiAria()
            pulsantiAcqua()
        End If
    End Sub

    '#########################################################################################
    'ARIA
    Private Sub btnAggiungiAria_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiAria.Click
        ' A new air segment gets a fresh guid and empty Metodo and Lunghezza; caricaDati and
        ' LayoutMetodoDiCalcolo run only after AggiungiAria.
        Dim newcDist As New cDistribuzioneC With {
               .Guid = common.getGUID,
               .Descrizione = "Nuovo tratto di distribuzione aria",
               .Distribuzione = "Aria trattata",
               .Metodo = "",
               .Lunghezza = ""
           }

        AggiungiAria(newcDist)
        caricaDati()
        LayoutMetodoDiCalcolo()
    End Sub

    Private Sub btnAggiungiAcqua_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiAcqua.Click
        Dim newcDist As New cDistribuzioneC With {
               .Guid = common.getGUID,
               .Descrizione = "Nuovo tratto di distribuzione acqua",
               .Distribuzione = "Acqua refrigerata",
               .Metodo = "",
               .Lunghezza = ""
           }

        AggiungiAcqua(newcDist)
        caricaDati()
        LayoutMetodoDiCalcolo()
        ' Unlike the air handler, this one also returns the detail tab to its first page.
        tabDati.SelectedIndex = 0
    End Sub


    Private Sub btnDuplicaAria_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplicaAria.Click
        Dim tmpcDist As cDistribuzioneC = TryCast(lstAria.SelectedItem, cDistribuzioneC)
        If tmpcDist IsNot Nothing And xmlDistribuz IsNot Nothing Then
            Dim newDist As New cDistribuzioneC
            ' The copy is made by serializing the selected node and loading the text into a new
            ' Xml object, so later edits to the copy do not touch the original node.
            Dim xmlTmp As Chilkat.Xml = getElementoSelezionato(tmpcDist.Guid)
            Dim xmlNewElem As New Chilkat.Xml

            If xmlTmp IsNot Nothing Then
                xmlNewElem.LoadXml(xmlTmp.GetXml)
                newDist = leggiXmlLst(xmlNewElem)
                ' The same new guid is written to both the object and the XML attribute, which
                ' keeps the copy matched to its own node by getElementoSelezionato.
                newDist.Guid = common.getGUID
                xmlNewElem.UpdateAttribute("guid", newDist.Guid)
                xmlDistribuz.AddChildTree(xmlNewElem)
                xmlNewElem = Nothing
                listDistrAria.Add(newDist)

                lstAria.Items.Refresh()
                ' The duplicate was appended at the end, so selecting the last index selects it.
                lstAria.SelectedIndex = lstAria.Items.Count - 1

                ' selectedGuid is set only after the selection change, so CaricaAria reads the
                ' duplicate.
                selectedGuid = newDist.Guid

                resettaDati()
                If selectedGuid <> "" Then
                    CaricaAria()
                    tabDati.Visibility = Visibility.Visible
                End If
            End If
            xmlTmp = Nothing
            xmlNewElem = Nothing
        End If
    End Sub

    Private Sub btnDuplicaAcqua_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplicaAcqua.Click
        Dim tmpcDist As cDistribuzioneC = TryCast(lstAcqua.SelectedItem, cDistribuzioneC)
        If tmpcDist IsNot Nothing And xmlDistribuz IsNot Nothing Then
            Dim newDist As New cDistribuzioneC
            Dim xmlTmp As Chilkat.Xml = getElementoSelezionato(tmpcDist.Guid)
            Dim xmlNewElem As New Chilkat.Xml

            If xmlTmp IsNot Nothing Then
                xmlNewElem.LoadXml(xmlTmp.GetXml)
                newDist = leggiXmlLst(xmlNewElem)
                newDist.Guid = common.getGUID
                xmlNewElem.UpdateAttribute("guid", newDist.Guid)
                xmlDistribuz.AddChildTree(xmlNewElem)
                xmlNewElem = Nothing
                listDistrAcqua.Add(newDist)

                lstAcqua.Items.Refresh()
                lstAcqua.SelectedIndex = lstAcqua.Items.Count - 1

                selectedGuid = newDist.Guid

                resettaDati()
                If selectedGuid <> "" Then
                    CaricaAcqua()
                    tabDati.Visibility = Visibility.Visible
                End If
            End If
            xmlTmp = Nothing
            xmlNewElem = Nothing
        End If
    End Sub


    Private Sub btnEliminaAria_Click(sender As Object, e As RoutedEventArgs) Handles btnEliminaAria.Click
        If lstAria.SelectedIndex <> -1 Then
            ' The list box index is used directly on listDistrAria, which assumes both hold the
            ' segments in the same order.
            Dim index As Integer = lstAria.Items.IndexOf(lstAria.SelectedItem)
            If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & listDistrAria(index).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                ' The node is looked up by guid before RemoveAt; after removal that index may
                ' point to a different segment or be out of range.
                Dim xmlRet As Chilkat.Xml = getElementoSelezionato(listDistrAria(index).Guid)

                listDistrAria.RemoveAt(index)

                If xmlRet IsNot Nothing Then
                    ' Detaches the segment's element from the Distribuzione node, so the saved XML
                    ' no longer contains it.
                    xmlRet.RemoveFromTree()
                    xmlRet = Nothing
                End If

                lstAria.Items.Refresh()
                ' Clearing the selection raises SelectionChanged with index -1, which the
                ' handler's guard ignores; the detail state is reset explicitly below.
                lstAria.SelectedIndex = -1
                selectedGuid = ""
                resettaDati()
                tabDati.Visibility = Visibility.Collapsed
                pulsantiAria()

                xmlRet = Nothing
            End If
        End If
    End Sub

End Class
