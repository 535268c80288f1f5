' Shows the project's building, and for tipo 1 and 2 in the pro version its classified zones, in a
' tree, and hosts a child editor chosen by tipo (APE, AQE or APECN) for the selected node. It also
' manages the building photo, which is stored inside the project XML. A tree selection fills
' guidSelect, descrSelect, elementSel and tipoTvwEdifici, then rebuilds the child editor. That
' editor is kept in uc1, and the print, copy, export, save, restore, delete and help commands are
' forwarded to it. tipo must be set before the Loaded event, because inizializza reads it to pick
' the editor and caricaEdifici reads it to decide whether zones are listed. Option Compare Text
' makes every string comparison here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Chilkat
Imports C1.C1Excel
Imports System.Xml
Imports System.Data.OleDb
Imports MahApps.Metro.Controls
Imports System.Windows.Media.Animation
Imports System.Collections.ObjectModel
Imports Fluent
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports System.ComponentModel

Public Class ucMainElaborati
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Late-bound reference to the current child editor, so Stampa, CopiaDa, EsportaXml, Salva,
    ''' Ripristina, Azzera and Guida are resolved by name at run time on whichever editor type is
    ''' loaded.
    ''' </summary>
    Dim uc1 As Object
    Dim elencoEdifici As New Collection(Of EdificioFabbricato)()

    ''' <summary>
    ''' 1 selects the APE editor, 2 the AQE editor and 3 the APECN editor; any other value leaves
    ''' figlioSel empty, so no editor is ever created.
    ''' </summary>
    Public tipo As Integer

    Enum tipoSelTvw
        nullo = 0
        edificio = 1
        zona = 2
    End Enum
    Dim tipoTvwEdifici As tipoSelTvw = tipoSelTvw.nullo

    Dim elementSel As Object
    Dim guidSelect As String = ""
    Dim descrSelect As String = ""
    Dim figlioSel As String = ""

    Private Sub ucMainElaborati_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        inizializza()
        caricaFotoEdificio()
    End Sub

    Private Sub tvwEdifici_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEdifici.SelectedItemChanged
        If e.NewValue IsNot Nothing Then
            elementSel = Nothing
            guidSelect = ""
            descrSelect = ""

            ' Dispatches on the selected item's ToString text compared with namespace-qualified
            ' type names; items of any other type reset the selection kind to nullo without
            ' clearing the editor.
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato"
                    elementSel = CType(tvwEdifici.SelectedItem, EdificioFabbricato)
                    guidSelect = elementSel.sGuid
                    descrSelect = elementSel.Nome
                    tipoTvwEdifici = tipoSelTvw.edificio
                    caricaUcFiglio(figlioSel)
                Case "IXDEZA.ZonaFabbricato"
                    If tipo <> 3 Then
                        elementSel = CType(tvwEdifici.SelectedItem, ZonaFabbricato)
                        guidSelect = elementSel.sGuid
                        descrSelect = elementSel.Nome
                        tipoTvwEdifici = tipoSelTvw.zona
                        caricaUcFiglio(figlioSel)
                    Else
                        ' For tipo 3 a zone selection is redirected to the first root item, which
                        ' is the single building added by caricaEdifici.
                        elementSel = CType(tvwEdifici.Items.GetItemAt(0), EdificioFabbricato)
                        guidSelect = elementSel.sGuid
                        descrSelect = elementSel.Nome
                        tipoTvwEdifici = tipoSelTvw.edificio
                        caricaUcFiglio(figlioSel)
                    End If
                Case Else
                    tipoTvwEdifici = tipoSelTvw.nullo
            End Select
        End If
    End Sub

    Private Sub btnAggFoto_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAggFoto.Click
        Dim fd As New Microsoft.Win32.OpenFileDialog()
        Dim filename As String = ""
        fd.DefaultExt = ".jpg"
        fd.Filter = "JPEG (*.jpg; *.jpeg)|*.jpg;*.jpeg"
        fd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        fd.CheckFileExists = True
        fd.CheckPathExists = True

        ' ShowDialog returns a nullable Boolean, and a cancelled dialog gives Nothing, which the
        ' If treats as not True.
        Dim result? As Boolean = fd.ShowDialog()
        If result = True Then
            filename = fd.FileName
            ' The chosen path is both read for display and recorded as the original file name, and
            ' passing True writes the image into the project XML.
            Call caricaFotoEdificioDaFile(filename, True, filename)
        End If
    End Sub

    Private Sub btnElimFoto_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnElimFoto.Click
        If MsgBox("Si desidera eliminare la foto associata all'Edificio?", vbQuestion + vbYesNo, "IXDEZA") = vbYes Then
            ' Detaching the node removes the photo from the project, and clearing the reference
            ' makes the next added photo create a fresh fotoEdificio node.
            If Not xmlImmagineEdificio Is Nothing Then
                xmlImmagineEdificio.RemoveFromTree()
                xmlImmagineEdificio = Nothing
            End If
            caricaNoFoto()
        End If
    End Sub

    Sub inizializza()
        Select Case tipo
            Case 1
                figlioSel = "APE"
            Case 2
                figlioSel = "AQE"
            Case 3
                figlioSel = "APECN"
        End Select

        ' Whatever the new object, the reference ends as Nothing, so caricaFotoEdificio starts
        ' with no photo node.
        xmlImmagineEdificio = New Chilkat.Xml
        xmlImmagineEdificio = Nothing

        caricaEdifici()
        tipoTvwEdifici = tipoSelTvw.edificio
    End Sub

    Private Sub caricaEdifici()
        ' Collection(Of T) raises no change notifications, so ItemsSource is detached here and
        ' reassigned after the list is rebuilt, forcing the tree to read it again.
        tvwEdifici.ItemsSource = Nothing
        ' At most one EdificioFabbricato is added, built from the single node this path lookup
        ' returns.
        Dim EdificiInStampa = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
        elencoEdifici.Clear()
        Dim ZoneFabbricato, Zona As Chilkat.Xml

        If EdificiInStampa IsNot Nothing Then
            Dim e As New EdificioFabbricato(EdificiInStampa.GetAttrValue("id"))
            e.sGuid = EdificiInStampa.GetAttrValue("guid")
            e.ColoreV = "Black"
            e.ImageV = "OfficeBuilding"
            e.IsExpanded = True
            e.IsSelected = True
            e.Zone.Clear()

            ' Zones are listed only in the pro version and never for tipo 3, whose editor works on
            ' the whole building.
            If regularPROVersion And Not tipo = 3 Then
                ZoneFabbricato = EdificiInStampa.FindChild("Zone")
                If ZoneFabbricato IsNot Nothing Then
                    Zona = ZoneFabbricato.FirstChild
                    Do While Zona IsNot Nothing
                        ' Only zones whose Classificazione reads "True" are listed; because of
                        ' Option Compare Text, a stored "true" also matches.
                        If XMLValueFromPath(Zona, "Dati_Generali|Classificazione") = "True" Then
                            Dim z As New ZonaFabbricato(Zona.GetAttrValue("id"))
                            z.sGuid = Zona.GetAttrValue("guid")
                            z.ImageV = "FloorPlan"
                            z.ColoreV = "Blue"
                            z.IsExpanded = False
                            z.Ambienti.Clear()
                            e.Zone.Add(z)
                        End If
                        Zona = Zona.NextSibling
                    Loop
                End If
            End If

            elencoEdifici.Add(e)
        End If

        tvwEdifici.ItemsSource = elencoEdifici
        Zona = Nothing
        EdificiInStampa = Nothing
    End Sub

    Private Sub caricaFotoEdificio()
        Dim xEdificio = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
        Dim xDatiGen, immagine As Chilkat.Xml
        If xEdificio IsNot Nothing Then
            xDatiGen = xEdificio.GetChildWithTag("Dati_Generali")
            If xDatiGen IsNot Nothing Then
                If Not xDatiGen.HasChildWithTag("fotoEdificio") Then
                    ' When the building's Dati_Generali has no photo, the project root's
                    ' Dati_Generali is searched instead.
                    xDatiGen = xmlProgetto.GetChildWithTag("Dati_Generali")
                End If
                xmlImmagineEdificio = xDatiGen.FindChild("fotoEdificio")
                If Not xmlImmagineEdificio Is Nothing Then
                    immagine = XMLPointerToPath(xmlImmagineEdificio, "immagine")
                    If immagine IsNot Nothing Then
                        ' The temporary name is given a .jpg ending so that the extension check in
                        ' caricaFotoEdificioDaFile accepts it. Both temporary files are removed.
                        Dim f As String = IO.Path.GetTempFileName()
                        IO.File.Delete(f)
                        f = f.Replace(".tmp", ".jpg")
                        If immagine.SaveBinaryContent(f, False, False, "") Then
                            ' The stored image is passed back through the same loader, so it is
                            ' checked again and the fotoEdificio node is rebuilt with the same
                            ' three children, keeping the original path from its file child for
                            ' the label.
                            caricaFotoEdificioDaFile(f, True, XMLValueFromPath(xmlImmagineEdificio, "file"))
                        End If
                        IO.File.Delete(f)
                    Else
                        xmlImmagineEdificio = Nothing
                        caricaNoFoto()
                    End If
                Else
                    xmlImmagineEdificio = Nothing
                    caricaNoFoto()
                End If
            Else
                xmlImmagineEdificio = Nothing
                caricaNoFoto()
            End If
        Else
            xmlImmagineEdificio = Nothing
            caricaNoFoto()
        End If
        xEdificio = Nothing
        immagine = Nothing
        xDatiGen = Nothing
    End Sub

    Private Sub caricaNoFoto()
        Dim imageConverter As New System.Windows.Media.ImageSourceConverter()
        ' Pack URI to the placeholder image embedded in the IXDEZA assembly's resources.
        Dim resFile As String = "pack://application:,,,/IXDEZA;component/Resources/no-photo-grey.jpg"
        labFile.Content = ""
        labFile.ToolTip = ""
        imgEdificio.Source = Nothing
        imgEdificio.Source = imageConverter.ConvertFromString(resFile)
    End Sub

    Private Sub caricaFotoEdificioDaFile(sFileName As String, bLoadXML As Boolean, sFileNameForXML As String)
        ucMsg.CancellaMessaggi()
        ' The check uses only the extension, lower-cased, so "FOTO.JPEG" passes and "foto.png" is
        ' rejected before any read.
        If (Not sFileName.ToLower.EndsWith(".jpg")) And (Not sFileName.ToLower.EndsWith(".jpeg")) Then
            ucMsg.NuovoMessaggio(0, "Immagine non valida. Il formato dell'immagine deve essere .JPG!")
            Exit Sub
        End If

        ' Read from the bytes, so the file is not held open and a temporary copy can be deleted.
        Dim bitmapImg = System.Windows.Media.Imaging.BitmapFrame.Create(New IO.MemoryStream(IO.File.ReadAllBytes(sFileName)), System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)
        ' Either dimension over 512 rejects the image; a 600 x 400 picture fails on width, and
        ' nothing is shown or stored.
        If bitmapImg.PixelWidth > 512 Or bitmapImg.PixelHeight > 512 Then
            ucMsg.NuovoMessaggio(0, "Immagine non valida. La dimensione massima prevista é di 512 x 512 pixels!")
            Exit Sub
        End If

        Dim imageConverter As New System.Windows.Media.ImageSourceConverter()
        ' Keeps the text after the last backslash, so "C:\Foto\casa.jpg" gives "casa.jpg"; with no
        ' backslash LastIndexOf is -1, and the whole string is kept.
        Dim sfname = sFileNameForXML.Substring(sFileNameForXML.LastIndexOf("\") + 1, sFileNameForXML.Length - (sFileNameForXML.LastIndexOf("\") + 1))
        labFile.Content = sfname
        labFile.ToolTip = sFileNameForXML

        imgEdificio.Source = Nothing
        imgEdificio.Source = imageConverter.ConvertFrom(IO.File.ReadAllBytes(sFileName))

        If bLoadXML Then
            ' With no existing photo node, one is created under the building's Dati_Generali; if
            ' that section is missing, the image just displayed is replaced by the placeholder and
            ' nothing is stored.
            If xmlImmagineEdificio Is Nothing Then
                Dim xDatiGen = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Dati_Generali")
                If xDatiGen Is Nothing Then
                    caricaNoFoto()
                    Exit Sub
                End If
                xmlImmagineEdificio = xDatiGen.NewChild("fotoEdificio", "")
            End If

            ' Clearing first leaves the node with exactly the three children below, whatever it
            ' held before.
            xmlImmagineEdificio.RemoveAllChildren()
            With xmlImmagineEdificio
                ' The file's bytes are stored as the content of the immagine child, which
                ' caricaFotoEdificio later writes back out with SaveBinaryContent.
                .NewChild("immagine", Nothing).SetBinaryContentFromFile(sFileName, False, False, False)
                .NewChild("formatoImmagine", "JPG")
                .NewChild("file", sFileNameForXML)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a new editor, replaces whatever the panel held and makes it the command
    ''' target in uc1; tipoElemento is 0 for a building and 1 for a zone, and it is left unset when
    ''' the selection kind is nullo.
    ''' </summary>
    Sub caricaUcFiglio(tipoFiglio As String)
        figlioSel = tipoFiglio
        Select Case tipoFiglio
            Case "APE"
                Dim uc As New ucAPE
                If tipoTvwEdifici = tipoSelTvw.edificio Then
                    uc.tipoElemento = 0
                ElseIf tipoTvwEdifici = tipoSelTvw.zona Then
                    uc.tipoElemento = 1
                End If

                uc.guidElemento = guidSelect
                uc.descrElemento = descrSelect

                panElab.Children.Clear()
                panElab.Children.Add(uc)

                uc1 = Nothing
                uc1 = uc
            Case "AQE"
                Dim uc As New ucAQE
                If tipoTvwEdifici = tipoSelTvw.edificio Then
                    uc.tipoElemento = 0
                ElseIf tipoTvwEdifici = tipoSelTvw.zona Then
                    uc.tipoElemento = 1
                End If

                uc.guidElemento = guidSelect
                uc.descrElemento = descrSelect

                panElab.Children.Clear()
                panElab.Children.Add(uc)
                uc1 = Nothing
                uc1 = uc
            Case "APECN"
                Dim uc As New ucAPEConv
                If tipoTvwEdifici = tipoSelTvw.edificio Then
                    uc.tipoElemento = 0
                ElseIf tipoTvwEdifici = tipoSelTvw.zona Then
                    uc.tipoElemento = 1
                End If

                uc.guidElemento = guidSelect
                uc.descrElemento = descrSelect

                panElab.Children.Clear()
                panElab.Children.Add(uc)
                uc1 = Nothing
                uc1 = uc
        End Select
    End Sub

    ''' <summary>
    ''' Every forwarding command below does nothing until a tree selection has loaded an editor.
    ''' </summary>
    Sub Stampa(ByVal tipo As Integer)
        If Not uc1 Is Nothing Then
            uc1.Stampa(tipo)
        End If
    End Sub

    Sub Copia()
        If Not uc1 Is Nothing Then
            uc1.CopiaDa()
        End If
    End Sub

    Sub Esporta(ByVal bHash As Boolean)
        If Not uc1 Is Nothing Then
            uc1.EsportaXml(bHash)
        End If
    End Sub

    ''' <summary>
    ''' The element kind, GUID and current name are handed to the editor; with selection kind nullo
    ''' nothing is saved.
    ''' </summary>
    Sub Salva()
        If Not uc1 Is Nothing Then
            If tipoTvwEdifici = tipoSelTvw.edificio Then
                uc1.Salva("Edificio", guidSelect, elementSel.Nome)
            ElseIf tipoTvwEdifici = tipoSelTvw.zona Then
                uc1.Salva("Zona", guidSelect, elementSel.Nome)
            End If
        End If
    End Sub

    Sub Ripristina()
        If Not uc1 Is Nothing Then
            uc1.Ripristina()
        End If
    End Sub

    Sub Elimina()
        ' After confirmation, the print node whose guid attribute equals the selection is removed
        ' from the XML tree matching tipo, and GuidCorrente is set to that GUID.
        If MsgBox("Attenzione!" & vbCrLf & "Questa operazione elimina l'elemento selezionato. Continuare?", vbQuestion + vbYesNo, "IXDEZA") = vbYes Then
            Dim n As Chilkat.Xml
            Dim n1 As Chilkat.Xml
            If elementSel IsNot Nothing Then
                n = Nothing
                If tipoTvwEdifici = tipoSelTvw.edificio Then
                    GuidCorrente = guidSelect
                    If tipo = 1 Then
                        n = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidSelect)
                        If n IsNot Nothing Then
                            n.RemoveFromTree()
                        End If
                    End If
                    If tipo = 2 Then
                        n1 = xmlAQEStampa.SearchForAttribute(xmlAQEStampa, "AQE_Stampa", "guid", guidSelect)
                        If n1 IsNot Nothing Then
                            n1.RemoveFromTree()
                        End If
                    End If
                    ' The APECN print node is only searched for a building, since zones are not
                    ' listed for tipo 3.
                    If tipo = 3 Then
                        n = xmlAPEConvStampa.SearchForAttribute(xmlAPEConvStampa, "ApeConvenzionale", "guid", guidSelect)
                        If n IsNot Nothing Then
                            n.RemoveFromTree()
                        End If
                    End If

                ElseIf tipoTvwEdifici = tipoSelTvw.zona Then
                    GuidCorrente = guidSelect
                    If tipo = 1 Then
                        n = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidSelect)
                        If n IsNot Nothing Then
                            n.RemoveFromTree()
                        End If
                    End If
                    If tipo = 2 Then
                        n1 = xmlAQEStampa.SearchForAttribute(xmlAQEStampa, "AQE_Stampa", "guid", guidSelect)
                        If n1 IsNot Nothing Then
                            n1.RemoveFromTree()
                        End If
                    End If
                End If
            End If

            ' The editor is reset even when no matching print node was found, so its shown data no
            ' longer reflects the removed element.
            If uc1 IsNot Nothing Then
                uc1.Azzera()
            End If
            n = Nothing
            n1 = Nothing
        End If
    End Sub

    Sub Guida()
        ' Help is forwarded only for tipo 3, the APECN editor.
        If tipo = 3 Then
            If Not uc1 Is Nothing Then
                uc1.Guida()
            End If
        End If
    End Sub

End Class
