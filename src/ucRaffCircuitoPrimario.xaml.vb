' Edits the primary-circuit data of a cooling section kept in a Chilkat XML tree. On load, the
' control locates or creates the Raffrescamento node under the element it was given. It then fills
' the connection combo from the global array, clears the fields, initialises the embedded WPO and
' Appendix A controls, and copies stored values into them. Salva validates through Applica and,
' only when validation passes, rebuilds the Circuito_Primario node, handing the Appendix A and
' pump sections to the child controls. The connection combo's index controls both whether the
' Appendix A tab is shown and whether that section is read and written.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Chilkat

Public Class ucRaffCircuitoPrimario

    ''' <summary>
    ''' Set by the caller before Loaded, then moved down to the Raffrescamento node, so a later save
    ''' creates Circuito_Primario beneath that node.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Cached Circuito_Primario node; it stays Nothing until loading finds one or the first save
    ''' creates it.
    ''' </summary>
    Private xmlCircPrimari As Chilkat.Xml

#Region "Procedure Private"

    Private Sub ucRaffCircuitoPrimario_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'Gestione Archivio '''''''''''''''''''''''''''''''''
        If Not xmlElemento Is Nothing Then
            If xmlElemento.HasChildWithTag("Raffrescamento") = True Then
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If Not xmlElemento Is Nothing Then
                    ' Can be Nothing when no Circuito_Primario exists yet; caricaDati then loads
                    ' nothing and the first save creates the node.
                    xmlCircPrimari = xmlElemento.GetChildWithTag("Circuito_Primario")
                End If

            ElseIf xmlElemento.Tag <> "Raffrescamento" Then 'Altrimenti ne creo uno nuovo
                ' The new Raffrescamento node has no Circuito_Primario child;
                ' SalvaXMLCircuitoPrimario adds it on the first save.
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
            End If
        End If
        '''''''''''''''''''''''''''''''''''''''''''''''''''''

        ' -> Popolo le combo
        popolaCombo()
        'Pulisco tutto
        resettaDati()

        'Inizializzo controlli utente
        ucWpo.Inizializza()
        'Provenienza = 2 -> Circuito primario
        ucAppA.provenienza = 2
        ' caricaDati runs after resettaDati so that stored values overwrite the defaults just set.
        ucAppA.Inizializza()

        '--> CARICAMENTO 
        caricaDati()

    End Sub

    Private Sub cboDistanzaSerbGenCP_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDistanzaSerbGenCP.SelectionChanged
        Dim iSerbGen As Integer = cboDistanzaSerbGenCP.SelectedIndex

        ' No selection and index 0, the first connection option, both hide Appendix A; any later
        ' option shows it. This matches the SelectedIndex > 0 tests used when loading, validating
        ' and saving.
        If iSerbGen = -1 OrElse iSerbGen = 0 Then
            tabAppA.Visibility = Visibility.Collapsed
        Else
            tabAppA.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub popolaCombo()
        Dim i As Integer

        cboDistanzaSerbGenCP.Items.Clear()

        ' Combo positions equal array positions, which the 1-based Codice written to XML depends
        ' on.
        For i = 0 To UBound(gArrayCPDistanzaSerbatoioGen)
            cboDistanzaSerbGenCP.Items.Add(gArrayCPDistanzaSerbatoioGen(i))
        Next
    End Sub

    Private Sub resettaDati()

        txtDescrizione.Text = ""
        ' Setting the index raises SelectionChanged; the tab is still collapsed explicitly below,
        ' so it ends hidden whatever the selection.
        cboDistanzaSerbGenCP.SelectedIndex = IIf(cboDistanzaSerbGenCP.Items.Count > 0, 0, -1)
        ucWpo.AzzeraWpo()
        ' For the primary circuit the pumps are forced on and the checkbox is locked.
        ucWpo.chkPompe.IsChecked = True
        ucWpo.chkPompe.IsEnabled = False
        ucAppA.provenienza = 2
        ucAppA.AzzeraAppendiceA()
        tabAppA.Visibility = Visibility.Collapsed

    End Sub

    Private Sub caricaDati()
        Dim xmlTemp As Chilkat.Xml
        Dim xmlAusiliari As Chilkat.Xml

        If Not xmlCircPrimari Is Nothing Then

            'Descrizione
            txtDescrizione.Text = xmlCircPrimari.GetChildContent("Descrizione")

            'Collegamento Circ. Prim.
            xmlTemp = xmlCircPrimari.GetChildWithTag("Collegamento_Serbatoio_Generatore")
            If Not xmlTemp Is Nothing Then
                ' Codice is stored 1-based, so a stored 3 selects index 2.
                cboDistanzaSerbGenCP.SelectedIndex = LoadNum(xmlTemp.GetChildContent("Codice")) - 1
            End If

            ' Appendix A is read only for options after the first, the same condition under which
            ' it is saved.
            If cboDistanzaSerbGenCP.SelectedIndex > 0 Then

                ' -> Cerco la parte riservata solo ad Appendice A
                ucAppA.leggiDati(xmlCircPrimari)

            End If

            'Cerco la sezione Ausiliari ...
            xmlAusiliari = xmlCircPrimari.GetChildWithTag("Ausiliari")
            'WPO
            If Not xmlAusiliari Is Nothing Then

                xmlAusiliari = xmlAusiliari.GetChildWithTag("Ad_Acqua")
                If Not xmlAusiliari Is Nothing Then

                    ' The presence flag is set only when the Ad_Acqua node exists; otherwise it is
                    ' left as it was.
                    ucWpo.TpWpo.bPresenti = True

                    xmlTemp = xmlAusiliari.GetChildWithTag("Tipo_Funzionamento")
                    If Not xmlTemp Is Nothing Then
                        ' Both codes are 1-based in the file and become 0-based indexes here.
                        ucWpo.TpWpo.tipoFunzionamento = LoadNum(xmlTemp.GetChildContent("Codice")) - 1
                    End If
                    xmlTemp = xmlAusiliari.GetChildWithTag("Origine_Dei_Dati")
                    If Not xmlTemp Is Nothing Then
                        ucWpo.TpWpo.origineDati = LoadNum(xmlTemp.GetChildContent("Codice")) - 1
                    End If
                    ucWpo.TpWpo.PortataH2O = LoadNum(xmlAusiliari.GetChildContent("Portata_Acqua"))
                    ucWpo.TpWpo.prevalenza = LoadNum(xmlAusiliari.GetChildContent("Prevalenza_Richiesta"))
                    ucWpo.TpWpo.Wpo = LoadNum(xmlAusiliari.GetChildContent("Potenza_Elettrica_Pompa"))


                    ' Runs only after every TpWpo value read from the file has been assigned.
                    ucWpo.AssegnaDatiWpo()

                End If

            End If

            xmlTemp = Nothing
            xmlAusiliari = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True when errors were found, not when the form passes.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        Dim bHasErrors As Boolean = False
        ucMsg.CancellaMessaggi()

        ' Highlights from an earlier run are cleared first, so only current errors stay marked.
        txtDescrizione.Background = Brushes.White
        cboDistanzaSerbGenCP.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDistanzaSerbGenCP.BorderThickness = New Thickness(1)

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bHasErrors = True
        End If

        'Collegamento
        If cboDistanzaSerbGenCP.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Collegamento!")
            cboDistanzaSerbGenCP.BorderBrush = Brushes.Salmon
            cboDistanzaSerbGenCP.BorderThickness = New Thickness(4)
            bHasErrors = True
        End If

        ' Child controls are checked only when this control's own fields pass. The WPO result
        ' replaces the flag, which is still False here, and the Appendix A result is Or-ed in so
        ' WPO errors are kept.
        If Not bHasErrors Then
            'Validate WPO
            bHasErrors = ucWpo.ValidateForm()
            'Validate Appendice A
            If cboDistanzaSerbGenCP.SelectedIndex > 0 And tabAppA.Visibility = Visibility.Visible Then bHasErrors = ucAppA.ValidateForm() Or bHasErrors
        End If

        Return bHasErrors

    End Function

    ''' <summary>
    ''' Requires a combo selection, since index -1 would write Codice 0 and read the array at -1;
    ''' Salva calls this only after validation has ruled that out.
    ''' </summary>
    Private Sub SalvaXMLCircuitoPrimario()

        ' Gestione struttura archivio
        If xmlCircPrimari Is Nothing AndAlso Not xmlElemento Is Nothing Then

            ' Handles an Impianto element that Loaded has not moved down to Raffrescamento: the
            ' node is found or created first.
            If xmlElemento.Tag = "Impianto" Then
                If xmlElemento.HasChildWithTag("Raffrescamento") = False Then
                    xmlElemento = xmlElemento.NewChild("Raffrescamento", "") ' Creo l'elemento Raffrescamento
                Else
                    xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento") ' prendo Raffrescamento
                End If

            End If 'Impianto


            If xmlElemento.HasChildWithTag("Circuito_Primario") = True Then
                xmlCircPrimari = xmlElemento.GetChildWithTag("Circuito_Primario")
            Else
                xmlCircPrimari = xmlElemento.NewChild("Circuito_Primario", "")
            End If
        End If


        'Cancello tutto e ricreo
        If Not xmlCircPrimari Is Nothing AndAlso xmlCircPrimari.NumChildren > 0 Then
            ' Old children are discarded and the node is rebuilt whole, so a section that no
            ' longer applies, such as Appendix A after the first option is chosen, disappears.
            xmlCircPrimari.RemoveAllChildren()
        End If

        xmlCircPrimari.NewChild("Descrizione", txtDescrizione.Text)

        Dim xmlTemp As Chilkat.Xml

        xmlTemp = xmlCircPrimari.NewChild("Collegamento_Serbatoio_Generatore", "")
        ' The inverse of caricaDati: index 2 is written as Codice 3.
        xmlTemp.NewChild("Codice", CStr(cboDistanzaSerbGenCP.SelectedIndex + 1))
        xmlTemp.NewChild("Descrizione", gArrayCPDistanzaSerbatoioGen(cboDistanzaSerbGenCP.SelectedIndex))

        If cboDistanzaSerbGenCP.SelectedIndex > 0 Then
            ucAppA.SalvaXML(xmlCircPrimari)
        End If

        ' Ausiliari/Ad_Acqua is always written, so after a reload the pumps are flagged present.
        xmlTemp = xmlCircPrimari.NewChild("Ausiliari", "")
        xmlTemp = xmlTemp.NewChild("Ad_Acqua", "")

        ucWpo.SalvaXML(xmlTemp)


        xmlTemp = Nothing


    End Sub

#End Region

#Region "Procedure Public"

    Public Sub Salva()
        ' Applica is True only when ValidateForm found no errors, so only a valid form is written.
        If Applica() = True Then
            SalvaXMLCircuitoPrimario()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Inverts ValidateForm: the returned flag is True when no errors were found.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bHasError As Boolean = False

        If ValidateForm() = False Then
            bHasError = True
        End If

        Return bHasError

    End Function

    Public Sub Azzera()

        ' Clears only the fields; the XML node is unchanged until the next save rewrites it.
        resettaDati()

    End Sub


#End Region


End Class
