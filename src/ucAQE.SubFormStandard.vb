' Saves, restores, copies and prints the form's AQE data, keeping one AQE_Stampa node per element
' guid under mFunctionXml.xmlAQEStampa. Salva runs only when Applica returns True and rebuilds
' that node through GeneraXMLAqe. Ripristina reads the node back with LeggiAqe, or resets the
' fields when no node exists. Stampa saves first, then points xmlAQEZona at the saved node before
' opening printing. CopiaDa reorders the XML, then offers the copy dialog, and a confirmed copy
' triggers Ripristina.
Imports Chilkat
Imports System.Windows.Forms

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

#Region "SubForm Standard"
    Private Sub ShowDropDownCopia()
        ' guid corrente
        ' apre la maschera di selezione del (guid) dal quale copiare
        Dim xElabs As Chilkat.Xml
        ' Only the first AQE_Stampa node is fetched, and the dialog opens only when that node has
        ' children; otherwise the method returns without showing anything.
        xElabs = mFunctionXml.xmlAQEStampa.SearchForTag(Nothing, "AQE_Stampa")
        If xElabs IsNot Nothing Then
            'almeno uno esiste
            If xElabs.NumChildren <> 0 Then
                xElabs = Nothing
                Dim si As New wndCopiaElaborato
                si.tipoOrigine = 1 ' AQE
                si.EGuidCorrente = guidElemento
                si.EDescrCorrente = descrElemento
                ' A True result means the copy was confirmed, so the form reloads the current
                ' guid's data from the XML.
                If si.ShowDialog Then
                    Ripristina()
                End If
            End If
        End If
    End Sub

    Public Sub CopiaDa()
        ' Riordino
        mFunctionXml.RiordinaXmlAQE()
        ' richiama finestra di copia da
        ' se torna "Ok" allora lancia "ripristina"
        ShowDropDownCopia()
    End Sub

    Public Sub Stampa(idex As Integer)
        Dim nome As String = ""
        ' tipoElemento 0 gives Edificio and 1 gives Zona; any other value leaves the section name
        ' empty.
        If tipoElemento = 0 Then
            nome = "Edificio"
        Else
            If tipoElemento = 1 Then
                nome = "Zona"
            End If
        End If
        If Salva(nome, guidElemento, descrElemento) Then
            ' This runs only after a successful save, so the lookup finds the node Salva just
            ' wrote, including one newly created for a new guid.
            mFunctionXml.xmlAQEZona = mFunctionXml.xmlAQEStampa.SearchForAttribute(mFunctionXml.xmlAQEStampa, "AQE_Stampa", "guid", guidElemento)
            ' Only idex 0 sets cosaStampo; other values keep its previous value.
            Select Case idex
                Case 0
                    common.cosaStampo = 2
            End Select
            common.apriStampe()

        End If
    End Sub

    Public Function Salva(sezione As String, EGuid As String, descr As String) As Boolean
        Salva = False
        If Applica() Then
            ' cerco se esiste il nodo con attributo Guid
            Dim nodoC As Xml = mFunctionXml.xmlAQEStampa.SearchForAttribute(mFunctionXml.xmlAQEStampa, "AQE_Stampa", "guid", EGuid)
            If nodoC Is Nothing Then
                nodoC = mFunctionXml.xmlAQEStampa.NewChild("AQE_Stampa", "")
                nodoC.AddAttribute("guid", EGuid)
                nodoC.AddAttribute("Descrizione", descr)
            Else
                ' se presente lo rimuovo e poi ricreo tutto da capo 
                nodoC.RemoveAllChildren()
                ' An existing node keeps its place but loses all its children, so its content
                ' comes only from the GeneraXMLAqe call below.
                nodoC.UpdateAttribute("guid", EGuid)
                nodoC.UpdateAttribute("Descrizione", descr)
            End If
            GeneraXMLAqe(False, EGuid, sezione, nodoC)
            Salva = True
        End If
    End Function
    Public Function Applica() As Boolean
        Applica = False
        If Not ValidateForm() Then
            Applica = True
        End If
    End Function
    Public Sub Ripristina()
        Dim sezioneA As String = ""
        ' cerco se esiste il nodo AQE_Stampa con attributo Guid
        xmlAQE = mFunctionXml.xmlAQEStampa.SearchForAttribute(mFunctionXml.xmlAQEStampa, "AQE_Stampa", "guid", guidElemento)
        mAltro.GuidCorrente = guidElemento
        If tipoElemento = 0 Then
            sezioneA = "Edificio"
        Else
            If tipoElemento = 1 Then
                sezioneA = "Zona"
            End If
        End If

        If Not xmlAQE Is Nothing Then
            ' The pointer moves to the aqe2015 child, which LeggiAqe reads from.
            xmlAQE = mFunctionXml.XMLPointerToPath(xmlAQE, "aqe2015")
            ' carica dati
            ' Letto dal nodo aqe2015
            LeggiAqe()
            ' lettura dei dati della Zona
            Aggiorna(sezioneA, mFunctionXml.XMLPointerToPath(mFunctionXml.xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        Else
            ' No saved node: the fields are reset, yet Aggiorna still loads the Edificio data from
            ' xmlResP for this guid.
            resettaDati()
            Aggiorna(sezioneA, mFunctionXml.XMLPointerToPath(mFunctionXml.xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        End If
    End Sub
    Public Sub Azzera()
        ' resett variabili
        resettaDati()
    End Sub
#End Region


End Class
