' Holds the command routines of the APE form: copy-from, print, regional XML export, save, restore
' and reset, plus Delete-key handlers that clear combo boxes. Salva validates through Applica,
' finds or creates the APE_Stampa node whose guid attribute matches the current element, empties
' it and has GeneraXMLApe refill it. Stampa and EsportaXml work only after a successful Salva,
' then look that node up again into xmlAPEZona. Ripristina reads the same node back into the form,
' so all routines share xmlAPEStampa, guidElemento, descrElemento and tipoElemento. Option Compare
' Text makes the string equality tests here case-insensitive.
Option Compare Text

#Region " Imports "

Imports Microsoft.VisualBasic.CompilerServices
Imports System.Windows.Input

#End Region

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

#Region " Metodi "

    ''' <summary>
    ''' mostra Wnd copia 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowDropDownCopia()
        ' SearchForTag starts from the beginning of the tree, so this finds the first APE_Stampa
        ' node. The dialog opens only when such a node exists and has at least one child, meaning
        ' there is saved data to copy from.
        Dim xmlStampa As Chilkat.Xml = xmlAPEStampa.SearchForTag(Nothing, "APE_Stampa")
        If (Not xmlStampa Is Nothing AndAlso xmlStampa.NumChildren <> 0) Then
            ' The node is only an existence check, so its reference is dropped before the dialog
            ' opens.
            xmlStampa = Nothing
            Dim pippo As New wndCopiaElaborato
            With pippo
                .tipoOrigine = 0 '  proveniente da copia da APE
                .EGuidCorrente = guidElemento
                .EDescrCorrente = descrElemento  ' Descrizione del mio edificio
                'se ha aperto faccio la griglia
                If (.ShowDialog()) Then
                    Ripristina()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Gestione del pulsante copia da 
    ''' </summary>
    ''' <remarks></remarks>
    Sub CopiaDa()
        ' RiordinaXmlAPE runs first, so the existence check in ShowDropDownCopia sees the tree as
        ' it stands after that call.
        RiordinaXmlAPE()
        ShowDropDownCopia()

    End Sub

    ''' <summary>
    ''' idex picks the print kind: 0 sets cosaStampo to 1 and 1 sets it to 3. Any other value leaves
    ''' cosaStampo as it was but still opens the prints.
    ''' </summary>
    Sub Stampa(ByVal idex As Integer)
        Dim elem As String = ""
        ' A tipoElemento other than 0 or 1 leaves elem empty, and the empty string is passed to
        ' Salva as the section.
        If tipoElemento = 0 Then
            elem = "Edificio"
        ElseIf tipoElemento = 1 Then
            elem = "Zona"
        End If
        ' Printing is skipped when validation fails, because Salva then returns False.
        If Salva(elem, guidElemento, descrElemento) Then
            ' Salva has just created or rewritten the node with this guid, so the lookup finds it
            ' and xmlAPEZona points at fresh data.
            xmlAPEZona = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidElemento)
            Select Case idex
                Case 0
                    common.cosaStampo = 1
                Case 1
                    common.cosaStampo = 3
            End Select
            common.apriStampe()
        End If
    End Sub

    ''' <summary>
    ''' HASH is passed unchanged to salvaXMLRegionale. This routine only decides which node gets
    ''' exported, after the same save step that Stampa uses.
    ''' </summary>
    Sub EsportaXml(ByVal HASH As Boolean)
        Dim elem As String = ""
        If tipoElemento = 0 Then
            elem = "Edificio"
        ElseIf tipoElemento = 1 Then
            elem = "Zona"
        End If
        If Salva(elem, guidElemento, descrElemento) Then
            xmlAPEZona = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidElemento)
            salvaXMLRegionale(xmlAPEZona, guidElemento, HASH)
            ' The Combinato value is read back from the exported node. Under Option Compare Text,
            ' "true" or "TRUE" also sets the flag, and any other text, including empty, clears it.
            chkCombinatoER = XMLValueFromPath(xmlAPEZona, "Dati_Aggiuntivi|Combinato") = "True"
        End If
    End Sub
    ''' <summary>
    ''' E' la routine di conversione della stringa (usata nei TextBox)
    ''' in formato UTF-8 
    ''' </summary>
    Public Shared Function ConvertToUtf8(ByVal str As String) As String
        ' The string is encoded and then decoded without a byte-order mark. Valid text comes back
        ' unchanged, but the default replacement fallback turns an unpaired surrogate into U+FFFD.
        Dim encoding As New System.Text.UTF8Encoding(False)
        Dim encodedBytes = encoding.GetBytes(str)
        Return encoding.GetString(encodedBytes)
    End Function
    ''' <summary>
    '''  Utility per la conversione di stringhe UTF8 in bytes secondo
    '''  la tecnica BOM.
    ''' </summary>
    ''' <param name="str">Stringa da convertire</param>
    ''' <returns>Vettore di bytes</returns>
    Private Function Utf8StringToBytes(ByVal str As String) As Byte()
        ' The array holds only the encoded characters, since GetBytes never emits a preamble. For
        ' example, "à" gives the two bytes C3 A0.
        Dim encoding As New System.Text.UTF8Encoding(False)
        Dim encodedBytes = encoding.GetBytes(str)
        Return encodedBytes
    End Function


    ''' <summary>
    ''' Salvataggio dell'APE/Stampante
    ''' </summary>
    ''' <remarks></remarks>
    Function Salva(ByVal sezione As String, ByVal EGuid As String, ByVal descr As String) As Boolean
        ' The result stays False unless validation passes, and nothing is written to the tree in
        ' that case.
        Salva = False
        If Applica() Then
            ' Nodes are keyed by their guid attribute, so each element has at most one node that
            ' this routine rewrites.
            Dim formXML As Chilkat.Xml = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", EGuid)
            If formXML Is Nothing Then
                ' On a first save, a new APE_Stampa child is appended under the root and tagged
                ' with the guid and description.
                formXML = xmlAPEStampa.NewChild("APE_Stampa", "") 'nno lo trova posiziono la struttura su ape_stampa
                formXML.AddAttribute("guid", EGuid)
                formXML.AddAttribute("Descrizione", descr)
            Else 'caso nuovo se non esiste va aggiunto pcoi si scrive dentro
                ' Clearing the children first lets GeneraXMLApe write a fresh copy instead of
                ' adding a second set beside the old one. The description is refreshed in case it
                ' was renamed.
                formXML.RemoveAllChildren()
                formXML.UpdateAttribute("guid", EGuid)
                formXML.UpdateAttribute("Descrizione", descr)
            End If
            GeneraXMLApe(False, EGuid, sezione, formXML)

            Salva = True
        End If
    End Function

    ''' <summary>
    ''' The sense is inverted: a False result from ValidateForm means the form is valid, and only
    ''' then does Applica return True.
    ''' </summary>
    Function Applica() As Boolean
        Applica = False
        If Not ValidateForm() Then
            Applica = True
        End If
    End Function

    ''' <summary>
    ''' ripristino dell'APE
    ''' </summary>
    ''' <remarks></remarks>
    Sub Ripristina()
        Dim sezione As String = ""
        ' The saved node for the current element is looked up again. Whether it exists decides
        ' between reading it back and resetting the form.
        xmlAPE = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidElemento)
        GuidCorrente = guidElemento
        If tipoElemento = 0 Then
            sezione = "Edificio"
        ElseIf tipoElemento = 1 Then
            sezione = "Zona"
        End If

        If Not xmlAPE Is Nothing Then
            ' The form data sits under the ape2015 child, so xmlAPE is moved there before LeggiApe
            ' runs.
            xmlAPE = XMLPointerToPath(xmlAPE, "ape2015")
            LeggiApe()
            ' Aggiorna runs on both branches with the building node taken from xmlResP, so
            ' calculated results refresh whether or not saved data was found.
            Aggiorna(sezione, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        Else
            resettaDati()
            Aggiorna(sezione, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        End If

    End Sub

    ''' <summary>
    ''' Azzera
    ''' </summary>
    ''' <remarks></remarks>
    Sub Azzera()
        ' Unlike Ripristina, this only resets the data and does not call Aggiorna.
        resettaDati()
    End Sub

#End Region

#Region "Gestione Eventi"

    ''' <summary>
    ''' Each handler below lets Delete clear the selection: SelectedIndex -1 leaves the combo box
    ''' with no item chosen. Other keys are left to the default handling.
    ''' </summary>
    Private Sub cmbTipoImp1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp1.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp1.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp10_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp10.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp10.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp11_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp11.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp11.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp12_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp12.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp12.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp2.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp2.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp3.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp3.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp4.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp4.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp5.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp5.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp6.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp6.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp7.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp7.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp8.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp8.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbTipoImp9_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbTipoImp9.KeyDown
        If e.Key = Key.Delete Then
            cmbTipoImp9.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' The cmbRen combo boxes use the same Delete-to-clear rule as the cmbTipoImp ones above.
    ''' </summary>
    Private Sub cmbRen1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen1.KeyDown
        If e.Key = Key.Delete Then
            cmbRen1.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbRen2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen2.KeyDown
        If e.Key = Key.Delete Then
            cmbRen2.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbRen3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen3.KeyDown
        If e.Key = Key.Delete Then
            cmbRen3.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbRen4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen4.KeyDown
        If e.Key = Key.Delete Then
            cmbRen4.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbRen5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen5.KeyDown
        If e.Key = Key.Delete Then
            cmbRen5.SelectedIndex = -1
        End If
    End Sub

    Private Sub cmbRen6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cmbRen6.KeyDown
        If e.Key = Key.Delete Then
            cmbRen6.SelectedIndex = -1
        End If
    End Sub

#End Region

End Class
