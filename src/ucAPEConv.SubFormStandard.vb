' Saves, restores, prints and exports the conventional APE data of the current element, stored as
' an ApeConvenzionale node keyed by guid inside the shared xmlAPEConvStampa document. Stampa and
' EsportaXml both call Salva first, then re-read the saved node into xmlAPEConv before printing or
' writing it out. Salva proceeds only when Applica passes. Ripristina reads the node back into the
' form, or resets the form when no node exists.
Option Compare Text

Imports IXDEZA.mFunctionXml
Imports Chilkat
Imports C1.WPF.FlexGrid
Imports XamlWriterIXDEZA = System.Windows.Markup.XamlWriter
Imports Xceed.Wpf.Toolkit
Imports MahApps.Metro.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Threading
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl


    Public Sub Stampa(ByVal idex As Integer)

        ' The section name stays empty unless the element is an Edificio.
        Dim sez As String = ""
        If tipoElemento = eTipoElemento.Edificio Then
            sez = "Edificio"
        End If

        If Salva(sez, guidElemento, descrElemento) Then
            xmlAPEConv = xmlAPEConvStampa.SearchForAttribute(xmlAPEConvStampa, "ApeConvenzionale", "guid", guidElemento)

            ' Only idex 0 sets cosaStampo; any other value leaves it unchanged before apriStampe
            ' runs.
            Select Case idex
                Case 0
                    cosaStampo = tipo_Stampa.STAMPA_APE_CONV
            End Select
            apriStampe()
        End If
    End Sub

    Public Sub EsportaXml(ByVal HASH As Boolean)

        Dim sez As String = ""
        If tipoElemento = eTipoElemento.Edificio Then
            sez = "Edificio"
        End If

        If Salva(sez, guidElemento, descrElemento) Then
            xmlAPEConv = xmlAPEConvStampa.SearchForAttribute(xmlAPEConvStampa, "ApeConvenzionale", "guid", guidElemento)

            salvaXMLConvenzionale(xmlAPEConv, guidElemento)
            ' Option Compare Text makes this comparison case-insensitive, so "true" also sets the
            ' flag.
            chkCombinatoER = XMLValueFromPath(xmlAPEZona, "Dati_Aggiuntivi|Combinato") = "True"
        End If
    End Sub
    Public Function Salva(ByVal sezione As String, ByVal EGuid As String, ByVal descr As String) As Boolean
        Dim ritorno As Boolean = False

        If Applica() Then
            lblVolume.Text = lblVRisc.Text
            ' S/V ratio rounded to four decimals, e.g. Sd 250 and volume 1000 give 0.25; the
            ' volume label is copied from lblVRisc just before.
            lblSV.Text = Math.Round((LoadNum(ReplaceComma(lblSd.Text)) / LoadNum(ReplaceComma(lblVolume.Text))), 4)


            '#Sezione 1.1
            Dim xmlEdificio As Chilkat.Xml = xmlAPEConvStampa.SearchForAttribute(xmlAPEConvStampa, "ApeConvenzionale", "guid", EGuid)

            ' A missing node is created; an existing one is emptied so GeneraXMLApe writes fresh
            ' content instead of adding to the old children.
            If xmlEdificio Is Nothing Then
                xmlEdificio = xmlAPEConvStampa.NewChild("ApeConvenzionale", "")
                xmlEdificio.AddAttribute("guid", EGuid)
                xmlEdificio.AddAttribute("Descrizione", descr)
            Else
                xmlEdificio.RemoveAllChildren()
                xmlEdificio.UpdateAttribute("guid", EGuid)
                xmlEdificio.UpdateAttribute("Descrizione", descr)
            End If
            GeneraXMLApe(False, EGuid, sezione, xmlEdificio)
            ritorno = True

        End If

        Return ritorno
    End Function
    Public Function Applica() As Boolean
        Dim ritorno As Boolean = False

        ' Applica returns True only when ValidateForm returns False.
        If ValidateForm() = False Then
            ritorno = True
        End If

        Return ritorno
    End Function
    Public Sub Ripristina()
        Dim sez As String = ""
        xmlAPE = xmlAPEConvStampa.SearchForAttribute(xmlAPEConvStampa, "ApeConvenzionale", "guid", guidElemento)
        mAltro.GuidCorrente = guidElemento
        If tipoElemento = eTipoElemento.Edificio Then
            sez = "Edificio"
        End If

        If Not xmlAPE Is Nothing Then
            ' LeggiApe is called with xmlAPE moved to the node's ape2015 child.
            xmlAPE = XMLPointerToPath(xmlAPE, "ape2015")
            LeggiApe()
            Aggiorna(sez, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        Else
            resettaDati()
            Aggiorna(sez, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        End If

    End Sub
    Public Sub Azzera()
        resettaDati()
    End Sub
    Public Sub Guida()
        Dim percorso As String = My.Application.Info.DirectoryPath & "\db\MCApeConv.pdf"

        ' The help PDF opens only when it exists in the db folder under the application directory.
        If IO.File.Exists(percorso) Then
            Process.Start(percorso)
        End If
    End Sub
    Private Sub grdRiscaldamento_FocusableChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles grdRiscaldamento.FocusableChanged
        ' The grid is rebound to lstRiscaldamento each time its Focusable value changes.
        grdRiscaldamento.ItemsSource = lstRiscaldamento
    End Sub
End Class
