' Lists every archive energy vector in a grid and lets the user toggle which ones are copied into
' the project XML. On load, caricaDati builds a classification lookup from the archive's "Base"
' entries and collects the project's ids in DictGuid. It then makes one cVettori row per archive
' entry and marks the row included when its id is already in the project. IncludiPrj flips the
' current row, keeping DictGuid, the row colours, the grid selection and the project tree in step.
' OrdinaDati rebinds the grid and applies the sort chosen with btnSort. Option Compare Text makes
' every = string test below case-insensitive, so "er.00" matches "ER.00".
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucVettoriPrj
    Dim Cl192 As New Classificazione192
    Dim cvettoriA As New ObservableCollection(Of cVettori)
    Dim unavolta As Boolean = False
    Dim xmlVettoriinclusi As Chilkat.Xml
    ''' <summary>
    ''' Keyed by the project entry's "id" text, not by its guid attribute, and mapped to its
    ''' description.
    ''' </summary>
    Dim DictGuid As New Dictionary(Of String, String)
    ''' <summary>
    ''' Names the cVettori property used as the sort key; it is either "Codice" or "Includi".
    ''' </summary>
    Private sortDesc As String = "Codice"

    ''' <summary>
    ''' Hex colours parsed by BrushConverter, used both for ColorBak and for the row background.
    ''' </summary>
    Const colorIncluso As String = "#F0F8FF"
    Const colorEscluso As String = "#FFFFFF"

    Private Sub ucVettoriPrj_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlVettoriEnergeticiArchivio IsNot Nothing Then
            caricaDati()
        End If
    End Sub

    Private Sub btnSort_Click(sender As Object, e As RoutedEventArgs) Handles btnSort.Click
        ' The tooltip always announces the other sort mode, the one the next click will switch to.
        If sortDesc = "Codice" Then
            sortDesc = "Includi"
            btnSort.ToolTip = "Ordina per Codice"
        Else
            sortDesc = "Codice"
            btnSort.ToolTip = "Ordina per Inclusione"
        End If
        OrdinaDati()
    End Sub
    Private Sub btnIncludi_Click(sender As Object, e As RoutedEventArgs)
        IncludiPrj()
    End Sub

    Private Sub caricaDati()

        Dim vettoriPrj As New cVettori
        Dim xmlVettori As Chilkat.Xml
        Dim vpStr As String

        '-------------------------------------------------
        xmlVettori = XMLPointerToPath(xmlVettoriEnergeticiArchivio, "Vettore_Energetico")
        vpStr = RecuperaCodiceRegione()
        Do Until xmlVettori Is Nothing
            '----------------------------------
            If xmlVettori.FindChild("Archivio").Content = "Base" Then
                Dim itemId As Integer = mGlobalFunctions.LoadNum(xmlVettori.FindChild("id192").Content)
                ' The first Base entry for each id192 wins, and later duplicates are skipped,
                ' which keeps Add from throwing on a repeated key.
                If Cl192.Classe192.ContainsKey(itemId) = False Then
                    Cl192.Classe192.Add(itemId, xmlVettori.FindChild("Descrizione").Content)
                    Cl192.image192.Add(itemId, xmlVettori.GetAttrValue("Image"))
                End If

            End If
            xmlVettori = xmlVettori.NextSibling
        Loop
        '-------------------------------------------------
        xmlVettori = XMLPointerToPath(xmlVettoriEnergeticiProgetto, "Vettore_Energetico")
        DictGuid.Clear()
        Do Until xmlVettori Is Nothing
            ' Assigning through the indexer means a repeated id overwrites the earlier description
            ' instead of throwing.
            DictGuid(XMLValueFromPath(xmlVettori, "id")) = XMLValueFromPath(xmlVettori, "Descrizione")
            xmlVettori = xmlVettori.NextSibling
        Loop
        '-------------------------------------------------
        cvettoriA = New ObservableCollection(Of cVettori)
        grdVettoriA.ItemsSource = Nothing
        '-------------------------------------------------
        xmlVettori = XMLPointerToPath(xmlVettoriEnergeticiArchivio, "Vettore_Energetico")
        Do Until xmlVettori Is Nothing
            Dim cod As String = xmlVettori.FindChild("id").Content
            ' A row counts as included when some project entry has the same id as this archive
            ' entry.
            Dim Includi As Boolean = IIf(DictGuid.ContainsKey(cod), True, False)
            Dim disabilita As Boolean = False
            Dim vpIntID As String = XMLValueFromPath(xmlVettori, "id")
            ' For region code "08" the rows with ids ER.00 and ER.01 are shown but not enabled;
            ' for every other region, ids "0" and "1" are disabled instead.
            If vpStr = "08" Then
                If vpIntID = "ER.00" Or vpIntID = "ER.01" Then
                    disabilita = True
                End If
            Else
                If vpIntID = "0" Or vpIntID = "1" Then
                    disabilita = True
                End If
            End If
            ' Classe192 is indexed directly, so each archive entry's id192 must appear on at least
            ' one Base entry, or Dictionary throws KeyNotFoundException. The numbers are formatted
            ' with N0x, so an FECO2 of 0.2 becomes "0.200" in the current culture.
            cvettoriA.Add(New cVettori() With {
                          .VGuid = xmlVettori.GetAttrValue("guid"),
                          .Classificazione = Cl192.Classe192(LoadNum(XMLValueFromPath(xmlVettori, "id192"))),
                          .Co2eq = LoadNum(XMLValueFromPath(xmlVettori, "FECO2")).ToString("N03"),
                          .Codice = XMLValueFromPath(xmlVettori, "id"),
                          .Descrizione = XMLValueFromPath(xmlVettori, "Descrizione"),
                          .Enel = XMLValueFromPath(xmlVettori, "Elettrico"),
                          .fpnren = LoadNum(XMLValueFromPath(xmlVettori, "FPNREN")).ToString("N02"),
                          .fpren = LoadNum(XMLValueFromPath(xmlVettori, "FPREN")).ToString("N02"),
                          .PCinf = LoadNum(XMLValueFromPath(xmlVettori, "PC_I")).ToString("N04"),
                          .Includi = Includi,
                          .Abilitato = Not disabilita,
                          .IsSelected = IIf(Includi, True, False),
                          .ColorBak = IIf(Includi, colorIncluso, colorEscluso),
                          .UMisura = XMLValueFromPath(xmlVettori, "UM")
                          })
            xmlVettori = xmlVettori.NextSibling
        Loop
        '----
        grdVettoriA.ItemsSource = cvettoriA

        OrdinaDati()

    End Sub
    Private Sub IncludiPrj()
        '-----------------------------------------------------------------------------
        Dim vettoriPrj As New cVettori
        If Me.grdVettoriA.CurrentItem IsNot Nothing Then

            Dim row As DataGridRow = grdVettoriA.ItemContainerGenerator.ContainerFromItem(grdVettoriA.CurrentItem)
            vettoriPrj = CType(grdVettoriA.CurrentItem, cVettori)
            ' Each branch updates the model, the selection, DictGuid, the project XML and the
            ' visible row background together, so the toggle stays symmetric.
            If vettoriPrj.Includi = True Then
                vettoriPrj.Includi = False
                vettoriPrj.IsSelected = False
                vettoriPrj.ColorBak = colorEscluso
                grdVettoriA.SelectedItems.Remove(vettoriPrj)

                DictGuid.Remove(vettoriPrj.Codice)
                RimuoviVettorePrj(vettoriPrj.VGuid)
                ' The row background is set directly, besides ColorBak, so the colour changes
                ' before the rebind in OrdinaDati.
                row.Background = New BrushConverter().ConvertFromString(colorEscluso)
            Else
                vettoriPrj.Includi = True
                vettoriPrj.IsSelected = True
                vettoriPrj.ColorBak = colorIncluso
                grdVettoriA.SelectedItems.Add(vettoriPrj)
                '--
                DictGuid.Add(vettoriPrj.Codice, vettoriPrj.Descrizione)
                AggiungiVettorePrj(vettoriPrj.VGuid)
                row.Background = New BrushConverter().ConvertFromString(colorIncluso)
            End If
            '--- resetta dataview
            OrdinaDati()

        End If
    End Sub
    Private Sub RimuoviVettorePrj(ByVal sguid As String)

        Dim xmlProp As Chilkat.Xml

        ' Only the first Vettore_Energetico carrying this guid attribute is removed; if none is
        ' found, nothing happens.
        xmlProp = xmlVettoriEnergeticiProgetto.SearchForAttribute(xmlVettoriEnergeticiProgetto, "Vettore_Energetico", "guid", sguid)
        If xmlProp IsNot Nothing Then
            xmlProp.RemoveFromTree()
        End If
    End Sub
    ''' <summary>
    ''' Setting ItemsSource to Nothing and back forces the grid to rebuild its rows from cvettoriA.
    ''' SortDescriptions are then replaced, never added to. Sorting Includi in descending order puts
    ''' included rows (True) first.
    ''' </summary>
    Private Sub OrdinaDati()
        If grdVettoriA.ItemsSource Is Nothing Then
        Else
            grdVettoriA.ItemsSource = Nothing
            grdVettoriA.ItemsSource = cvettoriA
            grdVettoriA.Items.SortDescriptions.Clear()
            If sortDesc = "Codice" Then
                grdVettoriA.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Codice", System.ComponentModel.ListSortDirection.Ascending))
            Else
                grdVettoriA.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Includi", System.ComponentModel.ListSortDirection.Descending))
            End If
        End If
    End Sub
    Private Sub AggiungiVettorePrj(ByVal sguid As String)
        Dim xmlProp As Chilkat.Xml
        Dim newProp As Chilkat.Xml
        xmlProp = xmlVettoriEnergeticiArchivio.SearchForAttribute(xmlVettoriEnergeticiArchivio, "Vettore_Energetico", "guid", sguid)
        If xmlProp IsNot Nothing Then
            newProp = New Chilkat.Xml
            ' The node is copied by serialising it and loading the text into a new object, so the
            ' archive tree keeps its original and the project gets an independent copy.
            newProp.LoadXml(xmlProp.GetXml)
            xmlVettoriEnergeticiProgetto.AddChildTree(newProp)
        End If
    End Sub
    ''' <summary>
    ''' Shifts each character to the next code, wrapping z→a, Z→A and 9→0, and maps @→_ and .→-. For
    ''' example, "az9" becomes "ba0". On empty text the loop never runs and the function returns
    ''' Nothing.
    ''' </summary>
    Private Function Cripta(ByVal testo As String) As String
        Dim ss, crip As Long
        For ss = 1 To Len(testo)
            If Asc(Mid(testo, ss, 1)) = 122 Then
                crip = 97
            ElseIf Asc(Mid(testo, ss, 1)) = 90 Then
                crip = 65
            ElseIf Asc(Mid(testo, ss, 1)) = 64 Then
                crip = 95
            ElseIf Asc(Mid(testo, ss, 1)) = 46 Then
                crip = 45
            ElseIf Asc(Mid(testo, ss, 1)) = 57 Then
                crip = 48
            Else
                crip = Asc(Mid(testo, ss, 1)) + 1
            End If
            ' Concatenating onto the initially Nothing return value yields just the new character
            ' on the first pass.
            Cripta = Cripta & Chr(crip)
        Next
    End Function
End Class
