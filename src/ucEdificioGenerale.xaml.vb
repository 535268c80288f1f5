' Edits a building's general data: intended use, reference distribution type, gross volume and
' surfaces, building-level flags, included services and, when winter calculation is on, the 12831
' data held by uc12831. On Loaded the control fills the combos, resets them, then loads
' xmlEdificio with bCarica raised so that control events do not count as user edits. Salva
' validates through Applica and ValidateField, then SalvaXml rebuilds Dati_Generali and pushes
' services, distribution and use down to zones and rooms. ServiziModificati and
' DistribuzioneModificata carry user edits between saves. Option Compare Text makes every string
' test here, such as = "True", case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports Chilkat
Partial Public Class ucEdificioGenerale
    Inherits UserControl

    ''' <summary>
    ''' Building node that caricaDati and LeggiFabbricato read into the controls and that Salva
    ''' rewrites through SalvaXml; uc12831 also reads its data from the whole node.
    ''' </summary>
    Public xmlEdificio As New Chilkat.Xml
    ''' <summary>
    ''' Raised only by btnRename_Click, and only with a non-empty name.
    ''' </summary>
    Public Event Rinomina(s As String)

    ''' <summary>
    ''' Set by the service toggles and some destination changes unless bCarica is set. SalvaXml
    ''' reads and clears it only when some zone qualifies for the prompt, so otherwise it survives
    ''' until the next save or until Azzera clears it.
    ''' </summary>
    Private ServiziModificati As Boolean
    ''' <summary>
    ''' Set by any distribution change outside loading. It follows the same clearing rule as
    ''' ServiziModificati.
    ''' </summary>
    Private DistribuzioneModificata As Boolean
    ''' <summary>
    ''' Raised only around caricaDati in the Loaded handler. LeggiFabbricato does not set it, so the
    ''' control changes it makes are flagged like user edits.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' Order matters here. The combos are filled before Azzera sets their index to -1, and bCarica
    ''' stays raised until heating is forced on, so neither the load nor that forcing marks the
    ''' services as modified.
    ''' </summary>
    Private Sub ucEdificioGenerale_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        uc12831.inizializza()
        popolaCombo()
        Azzera()
        bCarica = True
        caricaDati()
        ' Heating is always shown as present and locked after load, whatever the stored value. The
        ' flag is still not set because bCarica is raised.
        tglRiscaldamento.IsEnabled = False
        tglRiscaldamento.IsChecked = True
        visualizzaCheck()
        bCarica = False
    End Sub
    ''' <summary>
    ''' Chooses which services stay editable by destination index. Index 0 depends on chkCollegi: if
    ''' unchecked, ACS is forced on and lighting and transport are forced off. The final Else covers
    ''' index 1 and also -1, which Azzera sets. There ACS is forced on, while the enabled state of
    ''' lighting and transport is left untouched. For example, index 0 with chkCollegi unchecked
    ''' gives ACS on and disabled, and lighting and transport off and disabled.
    ''' </summary>
    Private Sub cboDestinazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDestinazione.SelectionChanged
        visualizzaCheck()
        If cboDestinazione.SelectedIndex > 1 Then
            tglAcs.IsEnabled = True
            tglIlluminazione.IsEnabled = True
            tglTrasporto.IsEnabled = True
        ElseIf cboDestinazione.SelectedIndex = 0 Then
            If chkCollegi.IsChecked Then
                tglAcs.IsEnabled = True
                tglIlluminazione.IsEnabled = True
                tglTrasporto.IsEnabled = True
            Else
                tglAcs.IsEnabled = False
                tglAcs.IsChecked = True
                tglIlluminazione.IsEnabled = False
                tglIlluminazione.IsChecked = False
                tglTrasporto.IsEnabled = False
                tglTrasporto.IsChecked = False
                tglAcsSimulato.IsEnabled = True
                If Not bCarica Then ServiziModificati = True
            End If
        Else
            tglAcs.IsEnabled = False
            tglAcs.IsChecked = True
            If Not bCarica Then ServiziModificati = True
        End If
        ' uc12831 is reinitialised and reread from xmlEdificio on every destination change, loads
        ' included. Any 12831 edits not yet saved are therefore replaced by the stored data.
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.inizializza()
        uc12831.LeggiDati12831(xmlEdificio)
    End Sub

    Private Sub cboDistribuzione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDistribuzione.SelectionChanged
        If Not bCarica Then DistribuzioneModificata = True
    End Sub
    Private Sub btnRename_Click(sender As Object, e As RoutedEventArgs) Handles btnRename.Click
        Dim nome As String
        ' InputBox returns an empty string on Cancel, so both cancelling and clearing the name
        ' leave everything unchanged. The name goes only to the text box and the event;
        ' xmlEdificio is not touched here.
        nome = InputBox("Inserisci il nome dell'edificio", "Rinomina edificio", txtDescrizione.Text)
        If nome = "" Then Exit Sub
        Me.txtDescrizione.Text = nome
        RaiseEvent Rinomina(nome)
    End Sub
    ''' <summary>
    ''' Only the first character of the composed text is checked. Digits pass, and other characters
    ''' except point and comma are blocked. A point or comma is entered as separatoreDecimale at the
    ''' caret.
    ''' </summary>
    Public Sub NumericText_Validate(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' Char.IsNumber also accepts non-ASCII numeric characters, not only 0-9.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            With CType(sender, TextBox)
                .SelectedText = separatoreDecimale
                ' Moving the caret to the end of the inserted separator lets typing continue after
                ' it.
                .CaretIndex = .SelectionStart + .SelectionLength
                e.Handled = True
            End With
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Colleges re-enable ACS, lighting and transport without changing their check states. Any
    ''' check changes here are flagged by the toggles' own handlers.
    ''' </summary>
    Private Sub chkCollegi_Checked(sender As Object, e As RoutedEventArgs) Handles chkCollegi.Checked
        tglRiscaldamento.IsEnabled = False
        tglRiscaldamento.IsChecked = True
        tglAcs.IsEnabled = True
        tglIlluminazione.IsEnabled = True
        tglTrasporto.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Unlike the index-0 branch of cboDestinazione_SelectionChanged, this locks lighting and
    ''' transport but keeps their current check states. It does not test the destination index; the
    ''' box is visible only at index 0.
    ''' </summary>
    Private Sub chkCollegi_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCollegi.Unchecked
        tglRiscaldamento.IsEnabled = False
        tglAcs.IsEnabled = False
        tglRiscaldamento.IsChecked = True
        tglAcs.IsChecked = True
        tglIlluminazione.IsEnabled = False
        tglTrasporto.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Each service toggle pair below only records a user edit. Checks made while bCarica is set
    ''' are ignored.
    ''' </summary>
    Private Sub tglRiscaldamento_Checked(sender As Object, e As RoutedEventArgs) Handles tglRiscaldamento.Checked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglRiscaldamento_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglRiscaldamento.Unchecked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglAcs_Checked(sender As Object, e As RoutedEventArgs) Handles tglAcs.Checked
        ' The simulated-ACS toggle is usable only while ACS is present. Unchecking ACS disables it
        ' but keeps its check state, which SalvaXml still writes.
        tglAcsSimulato.IsEnabled = True
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglAcs_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglAcs.Unchecked
        tglAcsSimulato.IsEnabled = False
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglRaffrescamento_Checked(sender As Object, e As RoutedEventArgs) Handles tglRaffrescamento.Checked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglRaffrescamento_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglRaffrescamento.Unchecked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglVentilazione_Checked(sender As Object, e As RoutedEventArgs) Handles tglVentilazione.Checked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglVentilazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglVentilazione.Unchecked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglIlluminazione_Checked(sender As Object, e As RoutedEventArgs) Handles tglIlluminazione.Checked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglIlluminazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglIlluminazione.Unchecked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglTrasporto_Checked(sender As Object, e As RoutedEventArgs) Handles tglTrasporto.Checked
        If Not bCarica Then ServiziModificati = True
    End Sub

    Private Sub tglTrasporto_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglTrasporto.Unchecked
        If Not bCarica Then ServiziModificati = True
    End Sub

    ''' <summary>
    ''' Runs in three steps. It rebuilds Dati_Generali of xmlI from the controls, then counts the
    ''' zones to decide whether to ask about propagation, and finally updates each zone and its
    ''' rooms. Prompts appear only in the middle step, and the flags are cleared there.
    ''' </summary>
    Private Sub SalvaXml(xmlI As Chilkat.Xml)
        Dim update As Boolean
        Dim updD As Boolean
        Dim xmlGen As Chilkat.Xml
        Dim xmlNode As Chilkat.Xml
        Dim xmlEdif As Chilkat.Xml
        Dim xmlApp As Chilkat.Xml
        Dim xmlAmb As Chilkat.Xml

        update = False
        updD = False

        If xmlI IsNot Nothing Then
            xmlGen = XMLPointerToPath(xmlI, "Dati_Generali")
            If xmlGen Is Nothing Then
                ' A new node is inserted as the first child of xmlI. An existing one is emptied
                ' and rebuilt, so any child not written below is dropped.
                xmlGen = xmlI.NewChildBefore(0, "Dati_Generali", Nothing)
            Else
                xmlGen.RemoveAllChildren()
            End If

            xmlNode = xmlGen.NewChild("Destinazione_Uso", "")
            ' Codes are the zero-based combo index plus 1, and caricaDati subtracts 1 again. For
            ' example, the first item is stored as "1".
            xmlNode.NewChild("Codice", CType(Me.cboDestinazione.SelectedIndex + 1, String))
            xmlNode.NewChild("Descrizione", CType(Me.cboDestinazione.SelectedValue, String))
            xmlNode.NewChild("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))

            xmlNode = xmlGen.NewChild("Distribuzione_ERIF", "")
            xmlNode.NewChild("Codice", CType(Me.cboDistribuzione.SelectedIndex + 1, String))
            xmlNode.NewChild("Descrizione", CType(Me.cboDistribuzione.SelectedValue, String))

            ' Volume is stored as typed apart from ReplaceComma. The two top-level surfaces go
            ' through LoadNum first, while the per-service Superficie_ entries below copy the raw
            ' text box text.
            xmlGen.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            xmlGen.NewChild("Superficie_Utile", ReplaceComma(CType(LoadNum(txtSupUtile.Text), String)))
            xmlGen.NewChild("Superficie_Disperdente", ReplaceComma(CType(LoadNum(txtSupExt.Text), String)))
            xmlGen.NewChild("Fabbisogno_ACS", IIf(tglACSEdificio.IsChecked, "True", "False"))
            xmlGen.NewChild("Apporti_Termici_Interni", IIf(tglApportiEdificio.IsChecked, "True", "False"))

            ' Because Dati_Generali was just emptied, saving with winter calculation off leaves no
            ' Dati_12831 node at all.
            If gCalcoloInvernale Then
                xmlEdif = xmlGen.NewChild("Dati_12831", "")
                uc12831.idxDestinazione = cboDestinazione.SelectedIndex
                uc12831.SalvaDati12831(xmlEdif)
            End If

            xmlNode = xmlGen.NewChild("Servizi_Inclusi", Nothing)
            ' Copies the service states and the distribution index into the shared variables, so
            ' they match what is being written.
            RiscaldamentoPresente = tglRiscaldamento.IsChecked
            AcsPresente = tglAcs.IsChecked
            RaffrescamentoPresente = tglRaffrescamento.IsChecked
            VentilazionePresente = tglVentilazione.IsChecked
            IlluminiazionePresente = tglIlluminazione.IsChecked
            TrasportoPresente = tglTrasporto.IsChecked
            TipoDistribuzioneIdx = cboDistribuzione.SelectedIndex


            xmlApp = xmlNode.NewChild("Riscaldamento", "")
            xmlApp.NewChild("Presente", IIf(tglRiscaldamento.IsChecked, "True", "False"))
            xmlApp.NewChild("Impianto_Simulato", IIf(tglRiscSimulato.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xmlApp = xmlNode.NewChild("Raffrescamento", "")
            xmlApp.NewChild("Presente", IIf(tglRaffrescamento.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xmlApp = xmlNode.NewChild("Acqua_Calda_Sanitaria", "")
            xmlApp.NewChild("Presente", IIf(tglAcs.IsChecked, "True", "False"))
            xmlApp.NewChild("Impianto_Simulato", IIf(tglAcsSimulato.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xmlApp = xmlNode.NewChild("Ventilazione", "")
            xmlApp.NewChild("Presente", IIf(tglVentilazione.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xmlApp = xmlNode.NewChild("Illuminazione", "")
            xmlApp.NewChild("Presente", IIf(tglIlluminazione.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xmlApp = xmlNode.NewChild("Trasporto", "")
            xmlApp.NewChild("Presente", IIf(tglTrasporto.IsChecked, "True", "False"))
            xmlApp.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))

            ' Called only after Servizi_Inclusi is complete. The simulated-ACS flag is passed
            ' before the simulated-heating flag.
            simulazioneImpiantoTermico(xmlI, tglAcsSimulato.IsChecked, tglRiscSimulato.IsChecked)
        End If

        ' First pass: propagation is offered only when at least one zone's Dati_Generali has more
        ' than one child.
        xmlEdif = XMLPointerToPath(xmlI, "Zone|Zona")

        Do While xmlEdif IsNot Nothing
            xmlAmb = XMLPointerToPath(xmlEdif, "Dati_Generali")
            If xmlAmb.NumChildren > 1 Then update = True
            xmlEdif = xmlEdif.NextSibling
        Loop

        ' Each question is asked only if its flag is set, and both flags are cleared whatever the
        ' answer. From here on, update means the user agreed to propagate the services.
        If update Then
            update = False
            If ServiziModificati Then
                If MessageBox.Show("I servizi inclusi sono stati modificati." & vbCrLf & "Si vuole estendere queste modifiche a tutte le zone?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                    update = True
                End If
            End If
            ServiziModificati = False
            If DistribuzioneModificata Then
                If MessageBox.Show("Il tipo di distribuzione è stato modificato." & vbCrLf & "Si vuole estendere queste modifiche a tutte le zone?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                    updD = True
                End If
            End If
            DistribuzioneModificata = False
        End If

        xmlEdif = XMLPointerToPath(xmlI, "Zone|Zona")

        ' Second pass: every zone with a non-empty Dati_Generali is processed. A zone with exactly
        ' one child did not trigger the prompt but is still updated here.
        Do While xmlEdif IsNot Nothing
            xmlAmb = XMLPointerToPath(xmlEdif, "Dati_Generali")
            If xmlAmb.NumChildren > 0 Then
                If update Then
                    xmlGen = XMLPointerToPath(xmlAmb, "Servizi_Inclusi")
                    If xmlGen IsNot Nothing Then
                        ' Riscaldamento, Raffrescamento and Acqua_Calda_Sanitaria are expected to
                        ' exist already. Ventilazione, Illuminazione and Trasporto are created
                        ' with only Presente when missing.
                        xmlNode = XMLPointerToPath(xmlGen, "Riscaldamento")
                        xmlNode.UpdateChildContent("Presente", IIf(tglRiscaldamento.IsChecked, "True", "False"))
                        xmlNode = XMLPointerToPath(xmlGen, "Raffrescamento")
                        xmlNode.UpdateChildContent("Presente", IIf(tglRaffrescamento.IsChecked, "True", "False"))
                        xmlNode = XMLPointerToPath(xmlGen, "Acqua_Calda_Sanitaria")
                        xmlNode.UpdateChildContent("Presente", IIf(tglAcs.IsChecked, "True", "False"))
                        xmlNode = XMLPointerToPath(xmlGen, "Ventilazione")
                        If xmlNode IsNot Nothing Then
                            xmlNode.UpdateChildContent("Presente", IIf(tglVentilazione.IsChecked, "True", "False"))
                        Else
                            xmlNode = xmlGen.NewChild("Ventilazione", "")
                            xmlNode.NewChild("Presente", IIf(tglVentilazione.IsChecked, "True", "False"))
                        End If
                        xmlNode = XMLPointerToPath(xmlGen, "Illuminazione")
                        If xmlNode IsNot Nothing Then
                            xmlNode.UpdateChildContent("Presente", IIf(tglIlluminazione.IsChecked, "True", "False"))
                        Else
                            xmlNode = xmlGen.NewChild("Illuminazione", "")
                            xmlNode.NewChild("Presente", IIf(tglIlluminazione.IsChecked, "True", "False"))
                        End If
                        xmlNode = XMLPointerToPath(xmlGen, "Trasporto")
                        If xmlNode IsNot Nothing Then
                            xmlNode.UpdateChildContent("Presente", IIf(tglTrasporto.IsChecked, "True", "False"))
                        Else
                            xmlNode = xmlGen.NewChild("Trasporto", "")
                            xmlNode.NewChild("Presente", IIf(tglTrasporto.IsChecked, "True", "False"))
                        End If
                    End If
                End If
                If updD Then
                    ' Creates Distribuzione_ERIF if absent. Zone Descrizione comes from the
                    ' combo's Text, while the building node uses SelectedValue.
                    xmlNode = MakeSureXMLPathExists(xmlAmb, "Distribuzione_ERIF")
                    If xmlNode IsNot Nothing Then
                        xmlNode.UpdateChildContent("Codice", CType(Me.cboDistribuzione.SelectedIndex + 1, String))
                        xmlNode.UpdateChildContent("Descrizione", Me.cboDistribuzione.Text)
                    End If
                End If

                ' Runs without any prompt. A zone whose Dati_Personalizzati is "False" always
                ' follows the building's destination, and a zone with any other value keeps its
                ' own.
                If XMLValueFromPath(xmlAmb, "Dati_Personalizzati") = "False" Then
                    xmlNode = MakeSureXMLPathExists(xmlAmb, "Destinazione_Uso")
                    xmlNode.UpdateChildContent("Codice", CStr(Me.cboDestinazione.SelectedIndex + 1))
                    xmlNode.UpdateChildContent("Descrizione", Me.cboDestinazione.Text)
                    xmlNode.UpdateChildContent("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))
                    Dim iTemp As Integer

                    ' Default temperatures are rewritten only where Origine_Dei_Dati Codice is 1.
                    ' The cases use the zero-based index, so Case 9 is stored as Codice 10. For
                    ' example, index 10 gives 18 for heating and 24 for cooling, and index 13
                    ' gives 18 and 26. Index 9 gives 28 for both, and any other index gives 20 and
                    ' 26.
                    If LoadNum(XMLValueFromPath(xmlAmb, "Temperatura_Interna|Riscaldamento|Origine_Dei_Dati|Codice")) = 1 Then
                        Select Case cboDestinazione.SelectedIndex
                            Case 9 'industriale
                                iTemp = 28
                            Case 10 'terziario/commerciale
                                iTemp = 18
                            Case 13
                                iTemp = 18
                            Case Else
                                iTemp = 20
                        End Select
                        xmlNode = MakeSureXMLPathExists(xmlAmb, "Temperatura_Interna|Riscaldamento")
                        xmlNode.UpdateChildContent("Temperatura", CStr(iTemp))
                    End If

                    If LoadNum(XMLValueFromPath(xmlAmb, "Temperatura_Interna|Raffrescamento|Origine_Dei_Dati|Codice")) = 1 Then
                        Select Case cboDestinazione.SelectedIndex
                            Case 9 'industriale
                                iTemp = 28
                            Case 10 'terziario/commerciale
                                iTemp = 24
                            Case Else
                                iTemp = 26
                        End Select
                        xmlNode = MakeSureXMLPathExists(xmlAmb, "Temperatura_Interna|Raffrescamento")
                        xmlNode.UpdateChildContent("Temperatura", CStr(iTemp))
                    End If


                End If
            End If
            ' Rooms are visited for every zone that is not personalized, even one whose
            ' Dati_Generali is empty; rooms of a personalized zone keep the zone's values. A room's
            ' Destinazione_Uso is updated only if it already exists and is never created here.
            ' Room temperatures are not touched.
            xmlApp = XMLPointerToPath(xmlEdif, "Ambienti|Ambiente")
            If XMLValueFromPath(xmlAmb, "Dati_Personalizzati") = "True" Then xmlApp = Nothing
            While xmlApp IsNot Nothing
                ' xmlAmb is reused for each room. The zone's node is fetched again at the top of
                ' the next zone iteration.
                xmlAmb = XMLPointerToPath(xmlApp, "Dati_Generali")
                If xmlAmb.NumChildren > 0 Then
                    If XMLValueFromPath(xmlAmb, "Dati_Personalizzati") = "False" Then
                        xmlNode = xmlAmb.FindChild("Destinazione_Uso")
                        If xmlNode IsNot Nothing Then
                            xmlNode.UpdateChildContent("Codice", CStr(Me.cboDestinazione.SelectedIndex + 1))
                            xmlNode.UpdateChildContent("Descrizione", Me.cboDestinazione.Text)
                            xmlNode.UpdateChildContent("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))
                        End If
                    End If
                End If
                xmlApp = xmlApp.NextSibling
            End While
            xmlEdif = xmlEdif.NextSibling
        Loop

        xmlNode = Nothing
        xmlGen = Nothing
        xmlAmb = Nothing
        xmlEdif = Nothing
    End Sub

    ''' <summary>
    ''' Positions in the global lists become the indexes used everywhere, including the stored
    ''' Codice (index + 1) and the fixed cases 0, 1, 9, 10 and 13. Clearing first keeps repeated
    ''' calls from duplicating items.
    ''' </summary>
    Private Sub popolaCombo()
        Me.cboDestinazione.Items.Clear()
        Me.cboDistribuzione.Items.Clear()

        For i = 0 To garrayDestUso.Count - 1
            Me.cboDestinazione.Items.Add(garrayDestUso(i))
        Next i

        For i = 0 To garrayDistribuzioneEdRif.Count - 1
            Me.cboDistribuzione.Items.Add(garrayDistribuzioneEdRif(i))
        Next i
    End Sub
    Private Sub visualizzaCheck()
        ' Hiding the box does not change its check state, and SalvaXml still writes it as Collegi.
        If Me.cboDestinazione.SelectedIndex <> 0 Then
            Me.chkCollegi.Visibility = Windows.Visibility.Collapsed
        Else
            Me.chkCollegi.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    ''' <summary>
    ''' Loads directly from child tags. Setting cboDestinazione fires its SelectionChanged handler,
    ''' which adjusts the toggles before the stored services overwrite their check states. Any
    ''' service node that is missing leaves the toggle as Azzera set it.
    ''' </summary>
    Private Sub caricaDati()
        Dim xmlGen As Chilkat.Xml
        Dim xmlNode As Chilkat.Xml

        If xmlEdificio IsNot Nothing Then
            xmlGen = xmlEdificio.GetChildWithTag("Dati_Generali")
            Me.txtDescrizione.Text = xmlEdificio.GetAttrValue("id")
            If xmlGen IsNot Nothing Then
                xmlNode = xmlGen.GetChildWithTag("Destinazione_Uso")
                If xmlNode IsNot Nothing Then
                    Me.cboDestinazione.SelectedIndex = CType(LoadNum(xmlNode.GetChildContent("Codice")) - 1, Integer)
                    Me.chkCollegi.IsChecked = LoadBool(xmlNode.GetChildContent("Collegi"))
                End If
                xmlNode = xmlGen.GetChildWithTag("Distribuzione_ERIF")
                If xmlNode IsNot Nothing Then
                    Me.cboDistribuzione.SelectedIndex = CType(LoadNum(xmlNode.GetChildContent("Codice")) - 1, Integer)
                End If
                ' "N02" uses the current culture's group and decimal separators; for example,
                ' 1234.5 becomes "1.234,50" under an Italian culture.
                Me.txtVolume.Text = LoadNum(xmlGen.GetChildContent("Volume_Lordo")).ToString("N02")
                Me.txtSupUtile.Text = LoadNum(xmlGen.GetChildContent("Superficie_Utile")).ToString("N02")
                Me.txtSupExt.Text = LoadNum(xmlGen.GetChildContent("Superficie_Disperdente")).ToString("N02")
                If xmlGen.HasChildWithTag("Fabbisogno_ACS") Then
                    tglACSEdificio.IsChecked = IIf(XMLValueFromPath(xmlGen, "Fabbisogno_ACS") = "True", True, False)
                Else
                    tglACSEdificio.IsChecked = False
                End If
                If xmlGen.HasChildWithTag("Apporti_Termici_Interni") Then
                    tglApportiEdificio.IsChecked = IIf(XMLValueFromPath(xmlGen, "Apporti_Termici_Interni") = "True", True, False)
                Else
                    tglApportiEdificio.IsChecked = False
                End If

                xmlGen = xmlGen.GetChildWithTag("Servizi_Inclusi")

                If xmlGen IsNot Nothing Then
                    xmlNode = xmlGen.GetChildWithTag("Riscaldamento")
                    If xmlNode IsNot Nothing Then
                        Me.tglRiscaldamento.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                        Me.tglRiscSimulato.IsChecked = LoadBool(xmlNode.GetChildContent("Impianto_Simulato"))
                    End If
                    xmlNode = xmlGen.GetChildWithTag("Acqua_Calda_Sanitaria")
                    If xmlNode IsNot Nothing Then
                        Me.tglAcs.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                        Me.tglAcsSimulato.IsChecked = LoadBool(xmlNode.GetChildContent("Impianto_Simulato"))
                    End If
                    xmlNode = xmlGen.GetChildWithTag("Raffrescamento")
                    If xmlNode IsNot Nothing Then
                        Me.tglRaffrescamento.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                    End If
                    xmlNode = xmlGen.GetChildWithTag("Ventilazione")
                    If xmlNode IsNot Nothing Then
                        Me.tglVentilazione.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                    End If
                    xmlNode = xmlGen.GetChildWithTag("Illuminazione")
                    If xmlNode IsNot Nothing Then
                        Me.tglIlluminazione.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                    End If
                    xmlNode = xmlGen.GetChildWithTag("Trasporto")
                    If xmlNode IsNot Nothing Then
                        Me.tglTrasporto.IsChecked = LoadBool(xmlNode.GetChildContent("Presente"))
                    End If

                End If
                uc12831.idxDestinazione = cboDestinazione.SelectedIndex
                ' Receives the whole building node, not Dati_Generali.
                uc12831.LeggiDati12831(xmlEdificio)
            End If
            xmlNode = Nothing
            xmlGen = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Public loader that reads by path values instead of child tags. It formats numbers as "0.00",
    ''' shows zero surfaces as "Auto", and falls back to heating-only services when Servizi_Inclusi
    ''' is absent. It neither raises bCarica nor reloads uc12831.
    ''' </summary>
    Public Sub LeggiFabbricato()
        Dim xmlEdif As Chilkat.Xml
        Dim xmlApp As Chilkat.Xml

        If xmlEdificio IsNot Nothing Then
            xmlEdif = xmlEdificio.FindChild("Dati_Generali")
            Me.txtDescrizione.Text = xmlEdificio.GetAttrValue("id")
            If xmlEdif IsNot Nothing Then
                Me.txtDescrizione.Text = xmlEdificio.GetAttrValue("id")
                Me.txtVolume.Text = Format(LoadNum(XMLValueFromPath(xmlEdif, "Volume_Lordo")), "0.00")
                Me.txtSupUtile.Text = Format(LoadNum(XMLValueFromPath(xmlEdif, "Superficie_Utile")), "0.00")
                ' For example, a stored 0 is formatted as "0.00", CDbl turns it back into 0, and
                ' the box then shows "Auto".
                If CDbl(Me.txtSupUtile.Text) = 0 Then Me.txtSupUtile.Text = "Auto"
                Me.txtSupExt.Text = Format(LoadNum(XMLValueFromPath(xmlEdif, "Superficie_Disperdente")), "0.00")
                If CDbl(Me.txtSupExt.Text) = 0 Then Me.txtSupExt.Text = "Auto"
                ' The destination is set before chkCollegi, so its SelectionChanged handler sees
                ' the previous checkbox state. Any later checkbox change then runs its own Checked
                ' or Unchecked handler.
                Me.cboDestinazione.SelectedIndex = CType(LoadNum(XMLValueFromPath(xmlEdif, "Destinazione_Uso|Codice")) - 1, Integer)
                Me.chkCollegi.IsChecked = IIf(XMLValueFromPath(xmlEdif, "Destinazione_Uso|Collegi") = "True", True, False)
                Me.cboDistribuzione.SelectedIndex = CType(LoadNum(XMLValueFromPath(xmlEdif, "Distribuzione_ERIF|Codice")) - 1, Integer)
                If xmlEdif.HasChildWithTag("Fabbisogno_ACS") Then
                    tglACSEdificio.IsChecked = IIf(XMLValueFromPath(xmlEdif, "Fabbisogno_ACS") = "True", True, False)
                Else
                    tglACSEdificio.IsChecked = False
                End If
                If xmlEdif.HasChildWithTag("Apporti_Termici_Interni") Then
                    tglApportiEdificio.IsChecked = IIf(XMLValueFromPath(xmlEdif, "Apporti_Termici_Interni") = "True", True, False)
                Else
                    tglApportiEdificio.IsChecked = False
                End If
                xmlApp = xmlEdif.FindChild("Servizi_Inclusi")
                If xmlApp IsNot Nothing Then
                    Me.tglRiscaldamento.IsChecked = IIf(XMLValueFromPath(xmlApp, "Riscaldamento|Presente") = "True", True, False)
                    ' A missing Impianto_Simulato node means not simulated.
                    If XMLPointerToPath(xmlApp, "Riscaldamento|Impianto_Simulato") Is Nothing Then
                        tglRiscSimulato.IsChecked = False
                    Else
                        Me.tglRiscSimulato.IsChecked = IIf(XMLValueFromPath(xmlApp, "Riscaldamento|Impianto_Simulato") = "True", True, False)
                    End If
                    Me.tglRaffrescamento.IsChecked = IIf(XMLValueFromPath(xmlApp, "Raffrescamento|Presente") = "True", True, False)
                    Me.tglAcs.IsChecked = IIf(XMLValueFromPath(xmlApp, "Acqua_Calda_Sanitaria|Presente") = "True", True, False)
                    If XMLPointerToPath(xmlApp, "Acqua_Calda_Sanitaria|Impianto_Simulato") Is Nothing Then
                        tglAcsSimulato.IsChecked = False
                    Else
                        Me.tglAcsSimulato.IsChecked = IIf(XMLValueFromPath(xmlApp, "Acqua_Calda_Sanitaria|Impianto_Simulato") = "True", True, False)
                    End If
                    Me.tglVentilazione.IsChecked = IIf(XMLValueFromPath(xmlApp, "Ventilazione|Presente") = "True", True, False)
                    Me.tglIlluminazione.IsChecked = IIf(XMLValueFromPath(xmlApp, "Illuminazione|Presente") = "True", True, False)
                    Me.tglTrasporto.IsChecked = IIf(XMLValueFromPath(xmlApp, "Trasporto|Presente") = "True", True, False)
                Else
                    ' Without Servizi_Inclusi, only heating is present, matching the defaults in
                    ' Azzera.
                    Me.tglRiscaldamento.IsChecked = True
                    Me.tglRiscSimulato.IsChecked = False
                    Me.tglAcs.IsChecked = False
                    Me.tglAcsSimulato.IsChecked = False
                    Me.tglRaffrescamento.IsChecked = False
                    Me.tglVentilazione.IsChecked = False
                    Me.tglIlluminazione.IsChecked = False
                    Me.tglTrasporto.IsChecked = False
                End If
            End If
        End If
    End Sub
    Public Function Salva() As Boolean
        Salva = False
        ' Nothing is written unless validation passes. The success message follows SalvaXml,
        ' including any propagation prompts it showed.
        If Applica() Then
            SalvaXml(xmlEdificio)
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
            Salva = True
        End If
    End Function
    Public Function Applica() As Boolean
        Applica = False
        ' Only validates; the data are written by SalvaXml, called from Salva.
        If ValidateField() Then
            Applica = True
        End If
    End Function
    ''' <summary>
    ''' Every check runs, so all errors are reported together; highlights are reset first. The
    ''' surfaces may be 0 ("Auto"), the combos must have a choice (both are stored as codes), and the
    ''' 12831 data are checked when winter calculation is on, as SalvaXml writes them only then.
    ''' </summary>
    Private Function ValidateField() As Boolean
        Dim bError As Boolean = False
        Dim d As Double

        ucMsg.CancellaMessaggi()
        ' Every highlight is reset to the default grey one-pixel border or a white background, so
        ' errors left from a previous attempt disappear.
        cboDestinazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDestinazione.BorderThickness = New Thickness(1)
        cboDistribuzione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDistribuzione.BorderThickness = New Thickness(1)
        txtVolume.Background = Brushes.White
        txtSupUtile.Background = Brushes.White
        txtSupExt.Background = Brushes.White

        If cboDestinazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per la categoria di destinazione d'uso!")
            cboDestinazione.BorderBrush = Brushes.Salmon
            cboDestinazione.BorderThickness = New Thickness(4)
            bError = True
        End If
        If cboDistribuzione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di distribuzione dell'edificio di riferimento!")
            cboDistribuzione.BorderBrush = Brushes.Salmon
            cboDistribuzione.BorderThickness = New Thickness(4)
            bError = True
        End If

        d = LoadNum(txtVolume.Text)
        ' Accepts 0 to 9999999 inclusive. For example, 10000000 and -1 are both rejected.
        If d < 0 Or d > 9999999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il volume lordo dell'edificio!")
            txtVolume.Background = Brushes.Salmon
            bError = True
        End If
        d = LoadNum(txtSupUtile.Text)
        If d < 0 Or d > 9999999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie utile dell'edificio!")
            txtSupUtile.Background = Brushes.Salmon
            bError = True
        End If
        d = LoadNum(txtSupExt.Text)
        If d < 0 Or d > 9999999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie disperdente dell'edificio!")
            txtSupExt.Background = Brushes.Salmon
            bError = True
        End If

        If gCalcoloInvernale Then
            ' The current index is passed first, as SalvaXml does before saving, so the 12831
            ' check sees the selected destination.
            uc12831.idxDestinazione = cboDestinazione.SelectedIndex
            If Not uc12831.ValidateForm() Then bError = True
        End If

        Return Not bError
    End Function
    Public Sub Azzera()
        If gCalcoloInvernale Then
            ' The 12831 tab follows the winter-calculation setting on every reset.
            tab12831.Visibility = Windows.Visibility.Visible
        Else
            tab12831.Visibility = Windows.Visibility.Collapsed
        End If
        ' This fires SelectionChanged with index -1, which locks ACS and checks it before the line
        ' below unchecks it again.
        Me.cboDestinazione.SelectedIndex = -1
        Me.txtVolume.Text = ""
        Me.txtSupUtile.Text = ""
        Me.txtSupExt.Text = ""
        Me.chkCollegi.IsChecked = False
        Me.tglRiscaldamento.IsChecked = True
        Me.tglRiscSimulato.IsChecked = False
        Me.tglAcs.IsChecked = False
        Me.tglAcsSimulato.IsChecked = False
        Me.tglRaffrescamento.IsChecked = False
        Me.tglVentilazione.IsChecked = False
        Me.tglIlluminazione.IsChecked = False
        Me.tglTrasporto.IsChecked = False
        Me.cboDistribuzione.SelectedIndex = -1
        ' Cleared after the controls are reset, so the changes made by this method are never left
        ' flagged as edits.
        ServiziModificati = False
        DistribuzioneModificata = False
        Me.tglACSEdificio.IsChecked = False
        Me.tglApportiEdificio.IsChecked = False
        uc12831.Azzera()
    End Sub
End Class
