' A WPF dialog that copies one print-configuration element onto another inside a shared XML
' document. Before showing it, the caller sets tipoOrigine, EGuidCorrente and EDescrCorrente.
' Loaded then picks the document and tag, PopolaOrigini lists the candidate elements, and a
' selection stores the chosen guid. OK copies the chosen element's content into the current
' element, or appends a renamed copy when no current element exists. Option Compare Text makes the
' string comparisons case-insensitive, guid checks included.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports mdlDefinizioni
Imports Chilkat
Imports mdlCommon
Imports System.Runtime.InteropServices
Imports MahApps.Metro.Controls.Dialogs
Imports System.Collections.ObjectModel

Public Class datiOrigineElab
    Public Property guid As String
    Public Property descrizione As String
    Public Property immagine As String
End Class
Public Class wndCopiaElaborato
    ''' <summary>
    ''' Only 0 (xmlAPEStampa, "APE_Stampa") and 1 (xmlAQEStampa, "AQE_Stampa") assign a source; 2
    ''' and any other value leave xmlOrig and tagOrig unset.
    ''' </summary>
    Public tipoOrigine As Integer = -1
    Public EGuidCorrente As String
    Public EDescrCorrente As String
    Private origini As New ObservableCollection(Of datiOrigineElab)
    Private xmlOrig As Xml
    Private tagOrig As String
    Private guidSel As String

    Private Sub wndCopiaElaborato_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.DialogResult = False
        End If
    End Sub
    Private Sub wndCopiaElaborato_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Select Case tipoOrigine
            Case 0
                xmlOrig = xmlAPEStampa
                tagOrig = "APE_Stampa"
            Case 1
                xmlOrig = xmlAQEStampa
                tagOrig = "AQE_Stampa"
            Case 2

        End Select
        PopolaOrigini()
    End Sub
    Private Sub lstOrigine_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstOrigine.SelectionChanged
        ' Cleared first, so an empty selection disables btnOk_Click's copy.
        guidSel = ""
        If Not lstOrigine.SelectedItem Is Nothing Then
            Dim dOrig = TryCast(lstOrigine.SelectedItem, datiOrigineElab)
            guidSel = dOrig.guid
        End If
    End Sub
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        If Not guidSel = "" Then
            OkCopiaDa(guidSel)
            ' The dialog also returns True when the selected guid is the current one, although
            ' OkCopiaDa then changes nothing.
            Me.DialogResult = True
        End If
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.DialogResult = False
    End Sub

    Private Sub PopolaOrigini()
        origini = New ObservableCollection(Of datiOrigineElab)

        ' SearchForTag returns the first element with the tag. The loop then walks NextSibling
        ' from it, so every following sibling is listed whatever its tag. NumChildren serves as a
        ' Boolean: a first match with zero children lists nothing.
        Dim xAPE = xmlOrig.SearchForTag(Nothing, tagOrig)

        If Not xAPE Is Nothing Then
            If xAPE.NumChildren Then
                Dim cnt As Integer = 0
                Do Until xAPE Is Nothing
                    Dim dOrig As New datiOrigineElab

                    dOrig.guid = xAPE.GetAttrValue("guid")
                    dOrig.descrizione = xAPE.GetAttrValue("Descrizione")
                    ' The first listed element gets the "OfficeBuilding" image and each later one
                    ' gets "FloorPlan".
                    If cnt = 0 Then
                        dOrig.immagine = "OfficeBuilding"
                    Else
                        dOrig.immagine = "FloorPlan"
                    End If

                    origini.Add(dOrig)

                    cnt += 1
                    xAPE = xAPE.NextSibling
                Loop
                lstOrigine.ItemsSource = origini

                xAPE = Nothing
            End If
        End If
    End Sub
    Private Sub OkCopiaDa(ByVal sguid As String)
        Dim xNew As New Xml

        If Not EGuidCorrente = sguid Then
            Dim xAPEorig, xAPASele As Xml

            xAPEorig = xmlOrig.SearchForAttribute(xmlOrig, tagOrig, "guid", EGuidCorrente)
            xAPASele = xmlOrig.SearchForAttribute(xmlOrig, tagOrig, "guid", sguid)

            ' If the current element exists, its children are replaced by copies of the selected
            ' element's children, and its own attributes stay unchanged.
            If Not xAPEorig Is Nothing Then
                xAPEorig.RemoveAllChildren()
                XMLCopyChildTree(xAPASele, xAPEorig)
            Else
                ' Otherwise a full copy of the selected element gets the current guid and
                ' description, and is appended under the selected element's parent.
                xNew.LoadXml(xAPASele.GetXml)
                xNew.UpdateAttribute("guid", EGuidCorrente)
                xNew.UpdateAttribute("Descrizione", EDescrCorrente)
                xAPASele.GetParent.AddChildTree(xNew)
            End If

        End If
    End Sub

End Class
