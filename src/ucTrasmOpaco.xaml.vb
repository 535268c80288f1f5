' Edits one opaque envelope element held in the Chilkat XML node xmlElemento. The element's data
' are its exposure, data origin, structure code, area formula, transmittance, solar absorption
' factor, sky form factor Fr, and its obstruction and overhang geometry. On Loaded the combos are
' filled, the fields cleared and the node read into the controls while bCarica is set, so those
' programmatic changes do not clear bSaved; afterwards most edit handlers clear it. Salva
' validates and derives angles through Applica, calls SalvaXmlTVW, then appends the fields to
' xmlElemento through creaXMLinvolucroOpaco. The chosen exposure fixes or frees Fr and picks the
' component list shown by the code picker txtCodiceStruttura. Option Compare Text makes the string
' comparisons on exposure and origin descriptions case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucTrasmOpaco
    ''' <summary>
    ''' Node read by CaricaDati and written by creaXMLinvolucroOpaco; it must be set before Loaded
    ''' for the fields to be filled, and creaXMLinvolucroOpaco uses it without a Nothing check.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' Compared as the string "0" in Inizializza and converted with CDbl in creaXMLinvolucroOpaco,
    ''' so it must hold a numeric string by the time the element is saved; left as Nothing it
    ''' compares as empty and the exposure combo stays disabled.
    ''' </summary>
    Public livello As String
    ''' <summary>
    ''' True after loading, after Azzera and after a successful Salva; cleared by user edits and by
    ''' Applica.
    ''' </summary>
    Public bSaved As Boolean

    ''' <summary>
    ''' True only while the Loaded handler runs, so the SelectionChanged and TextChanged handlers
    ''' fired by filling the controls neither mark the form dirty nor run the exposure check.
    ''' </summary>
    Dim bCarica As Boolean

    Private Sub ucEsternoOpaco_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set before Inizializza because clearing and filling the combos already raises their
        ' SelectionChanged handlers.
        bCarica = True
        Inizializza()

        'Load dei componenti custom
        AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaCodOpachi
        ' The picker raises CaricaComponenti when it needs its component list and CaricaDati when
        ' a code has been chosen; both are routed to methods that read the current exposure.
        AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCodOpaco

        ' Clearing comes first so fields that the node does not contain stay empty rather than
        ' keeping earlier values.
        AzzeraCampi()
        CaricaDati()
        bCarica = False
        bSaved = True
    End Sub

    ''' <summary>
    ''' Outside loading, a new exposure is first checked against the element's other data; a refused
    ''' choice puts the stored code back and stops, which raises this handler again for the restored
    ''' index.
    ''' </summary>
    Private Sub cboEsposizione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboEsposizione.SelectionChanged
        Dim codice As String = txtCodiceStruttura.txtBoxCodice.Text, L As Integer, e_old As Integer
        If Not bCarica Then
            bSaved = False
            ' The stored code is the 1-based combo position, e.g. index 2 is code 3, the same
            ' mapping used by CaricaDati and creaXMLinvolucroOpaco.
            If Not ControllaEsposizionePerEsternoOSerra(xmlElemento, cboEsposizione.SelectedIndex + 1) Then
                e_old = XMLValueFromPath(xmlElemento, "Esposizione|Codice")
                cboEsposizione.SelectedIndex = e_old - 1

                Exit Sub
            End If

        End If

        Dim value As Object = cboEsposizione.SelectedValue

        ' A roof fixes Fr at 1 and a floor at 0, both locked; any other exposure unlocks Fr.
        ' Horizontal cases ask the picker for list 3 here, while CaricaCodOpachi asks for 6 or 5.
        If value = "Orizzontale (copertura)" Then
            txtFr.IsEnabled = False
            btnFr.IsEnabled = False
            txtFr.Text = (1).ToString("N02")
            txtCodiceStruttura.CaricaComponentiOpachi(3)

        ElseIf value = "Orizzontale (pavimento)" Then
            txtFr.IsEnabled = False
            btnFr.IsEnabled = False
            txtFr.Text = (0).ToString("N02")
            txtCodiceStruttura.CaricaComponentiOpachi(3)
        Else
            txtFr.IsEnabled = True
            btnFr.IsEnabled = True
            ' A vertical element whose Fr reads as zero gets 0.5 as a starting value, so switching
            ' from a floor (Fr 0) does not leave a value ValidateForm rejects.
            If LoadNum(txtFr.Text) = 0 Then txtFr.Text = (0.5).ToString("N02")
            txtCodiceStruttura.CaricaComponentiOpachi(2)
        End If

        Dim espot_new As String = cboEsposizione.SelectedItem

        ' L is the orientation class of the structure code captured before the picker was
        ' reloaded.
        L = getCodiceGiacitura(codice, "Opachi")

        If Not CongruenzaEspoGiacitura(espot_new, L, 1) Then
            If CDbl(livello) Then

            End If
        End If

        ' Writes back the code captured at the start, so reloading the picker's component list
        ' does not lose the entered code.
        txtCodiceStruttura.txtBoxCodice.Text = codice

    End Sub

    ''' <summary>
    ''' Returns True except when the node's element borders Esterno or Serra solare at level 0 and
    ''' the change is not allowed. No stored code refuses, the same code refuses, and a switch
    ''' between codes 1 and 2 or across the 2/3 boundary is allowed. Example: stored 4, new 2 passes
    ''' the first branch; stored 3, new 5 reaches the last Else and is refused. esp is a string and
    ''' is converted for the numeric comparisons.
    ''' </summary>
    Function ControllaEsposizioneOrizzontaleVerticalex(sguid As String, gindex As Long, espoNew As Integer) As Boolean
        ControllaEsposizioneOrizzontaleVerticalex = True

        If Not xmlElemento Is Nothing Then
            Dim liv As Integer = XMLValueFromPath(xmlElemento, "Livello")

            If XMLValueFromPath(xmlElemento, "Ambiente_confinante|Descrizione") = "Esterno" Or XMLValueFromPath(xmlElemento, "Ambiente_confinante|Descrizione") = "Serra solare" Then
                Dim esp As String = XMLValueFromPath(xmlElemento, "Esposizione|Codice")

                If liv = 0 Then
                    If esp <> "" Then
                        If espoNew <> esp Then
                            If espoNew < 3 And esp > 2 Then
                                'ok
                                ControllaEsposizioneOrizzontaleVerticalex = True
                            ElseIf espoNew > 2 And esp < 3 Then
                                ControllaEsposizioneOrizzontaleVerticalex = True
                            ElseIf (espoNew = 1 And esp = 2) Or (espoNew = 2 And esp = 1) Then
                                ControllaEsposizioneOrizzontaleVerticalex = True
                            Else
                                ControllaEsposizioneOrizzontaleVerticalex = False
                            End If
                        Else
                            ControllaEsposizioneOrizzontaleVerticalex = False
                            'stesso valore non si può scegliere
                        End If
                    Else
                        ControllaEsposizioneOrizzontaleVerticalex = False
                    End If
                End If


            End If
        End If

    End Function

    ''' <summary>
    ''' Index 1 means the values come from the structure archive: row 2 of grdDati is shown and
    ''' description, transmittance and absorption are locked for CaricaDatiStrutturaOP to fill. Any
    ''' other index hides that row by giving it zero height and unlocks the fields for manual input.
    ''' </summary>
    Private Sub cmbOrigineTrasmittanzaNew_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineTrasmittanzaNew.SelectionChanged
        If Not bCarica Then bSaved = False

        Select Case cmbOrigineTrasmittanzaNew.SelectedIndex
            Case 1
                grdDati.RowDefinitions.Item(2).Height = GridLength.Auto
                txtDescrizione.IsEnabled = False
                ' Cleared so a manually typed absorption does not remain once the archive supplies
                ' the value.
                txtFattoreAssorbimentoSolare.Text = ""
                txtTrasmittanza.IsEnabled = False

                txtFattoreAssorbimentoSolare.IsEnabled = False
                btnProspFattoreAssorbimento.IsEnabled = False

            Case Else
                grdDati.RowDefinitions.Item(2).Height = New GridLength(0)
                txtDescrizione.IsEnabled = True
                txtTrasmittanza.IsEnabled = True
                ' A manually described element keeps no archive code, so ValidateForm's code
                ' lookup only ever sees codes chosen in archive mode.
                txtCodiceStruttura.txtBoxCodice.Text = ""
                txtFattoreAssorbimentoSolare.IsEnabled = True
                btnProspFattoreAssorbimento.IsEnabled = True
        End Select

    End Sub

    Private Sub btnProspFattoreAssorbimento_Click(sender As Object, e As RoutedEventArgs) Handles btnProspFattoreAssorbimento.Click
        ' Opens the reference table page in frmProspettoNew; only an accepted dialog copies
        ' ValoreP, reformatted to two decimals. A cancelled or closed dialog leaves ShowDialog as
        ' False or Nothing and changes nothing.
        Dim frm As New frmProspettoNew

        frm.NomeFile = "11300-1_Prospetto_FattoreAssorbimento.htm"
        frm.dimensionaFrm()

        If frm.ShowDialog Then
            txtFattoreAssorbimentoSolare.Text = LoadNum(frm.ValoreP).ToString("N02")

            If Not bCarica Then bSaved = False
        End If
    End Sub

    ''' <summary>
    ''' Same dialog pattern as the absorption factor, using the Fr reference table.
    ''' </summary>
    Private Sub btnFr_Click(sender As Object, e As RoutedEventArgs) Handles btnFr.Click
        Dim frm As New frmProspettoNew

        frm.NomeFile = "11300-1_Prospetto_Fr.htm"
        frm.dimensionaFrm()

        If frm.ShowDialog Then
            txtFr.Text = LoadNum(frm.ValoreP).ToString("N02")

            If Not bCarica Then bSaved = False
        End If
    End Sub


    ''' <summary>
    ''' Recomputes the area from the formula whenever the box loses focus, so txtSuperficie follows
    ''' the formula even without pressing the equals button.
    ''' </summary>
    Private Sub txtFormula_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtFormula.LostFocus
        txtSuperficie.Text = CalcoloFormula(txtFormula.Text)
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub btnUguale_Click(sender As Object, e As RoutedEventArgs) Handles btnUguale.Click
        ' Same recomputation as on leaving the formula box, but without marking the form unsaved.
        txtSuperficie.Text = CalcoloFormula(txtFormula.Text)
    End Sub

    ''' <remarks>Utilizzato per controllare che nelle caselle di testo possano essere inseriti solo numeri</remarks>
    Public Sub NumericText_Validate(ByVal sender As Object, _
                                    ByVal e As System.Windows.Input.TextCompositionEventArgs)

        ' Only the first character of the composed text is examined; digits pass through
        ' unchanged.
        If Char.IsNumber(e.Text, 0) = True Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim c As TextBox = DirectCast(sender, TextBox)
            ' A typed dot or comma is replaced by separatoreDecimale, inserted over any selection,
            ' and the caret moves past it. Marking the event handled stops the original character,
            ' so either key yields the same separator.
            c.SelectedText = separatoreDecimale
            c.CaretIndex = c.SelectionStart + c.SelectionLength
            e.Handled = True
        Else
            ' Every other character, minus sign included, is rejected.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' This and the following change handlers only mark the form unsaved, and only outside loading.
    ''' </summary>
    Private Sub txtDescrizione_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDescrizione.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtTrasmittanza_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTrasmittanza.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkHT_Checked(sender As Object, e As RoutedEventArgs) Handles chkHT.Checked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkHT_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkHT.Unchecked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtFattoreAssorbimentoSolare_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFattoreAssorbimentoSolare.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtFr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFr.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtOstruzioneDist_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtOstruzioneDist.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtOstruzioneAltezza_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtOstruzioneAltezza.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtOstruzioneAngolo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtOstruzioneAngolo.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggOrizDist_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggOrizDist.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggOrizProf_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggOrizProf.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggOrizAngolo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggOrizAngolo.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggVertDist_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggVertDist.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggVertProf_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggVertProf.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtAggVertAngolo_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAggVertAngolo.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    ''' <summary>
    ''' Looks up the upper-cased code in the Opachi archive and fills description, transmittance
    ''' (three decimals) and absorption factor (two decimals). It does so only when the structure's
    ''' orientation class fits the exposure: GIACITURA_SE for a roof, GIACITURA_PE for a floor,
    ''' GIACITURA_ESTERNA otherwise. It returns True only in that case; an unknown code or a
    ''' mismatched class returns False and leaves the fields untouched.
    ''' </summary>
    Function CaricaDatiStrutturaOP(idStruttura As String, espo As String) As Boolean
        Dim xStruttura As Chilkat.Xml, L As Integer

        ' xStruttura is read after this call, so the branch depends on VerificaCodiceEsistente
        ' filling it when the code is found.
        If VerificaCodiceEsistente(UCase(idStruttura), xStruttura, "Opachi") Then 'se trovo nel database
            L = getCodiceGiacitura(idStruttura, "Opachi")

            If espo = "Orizzontale (copertura)" Then
                If isGiacitura(TipoGiacitura.GIACITURA_SE, L) Then
                    txtDescrizione.Text = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                    txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Output|Trasmittanza_Termica")), "0.000")
                    txtFattoreAssorbimentoSolare.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Fattore_assorbimento_solare")), "0.00")

                    CaricaDatiStrutturaOP = True
                End If
            ElseIf espo = "Orizzontale (pavimento)" Then
                If isGiacitura(TipoGiacitura.GIACITURA_PE, L) Then
                    txtDescrizione.Text = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                    txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Output|Trasmittanza_Termica")), "0.000")
                    txtFattoreAssorbimentoSolare.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Fattore_assorbimento_solare")), "0.00")

                    CaricaDatiStrutturaOP = True
                End If
            Else
                If isGiacitura(TipoGiacitura.GIACITURA_ESTERNA, L) Then
                    txtDescrizione.Text = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                    txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Output|Trasmittanza_Termica")), "0.000")
                    txtFattoreAssorbimentoSolare.Text = Format(LoadNum(XMLValueFromPath(xStruttura, "Dati_Componente|Fattore_assorbimento_solare")), "0.00")

                    CaricaDatiStrutturaOP = True
                End If
            End If


        End If

    End Function

    ''' <summary>
    ''' Loads the chosen structure for the current exposure; the result is ignored here, so a
    ''' mismatching code only surfaces when ValidateForm repeats the lookup.
    ''' </summary>
    Private Sub CaricaDatiCodOpaco()

        CaricaDatiStrutturaOP(txtCodiceStruttura.txtBoxCodice.Text, cboEsposizione.SelectedValue)
        If Not bCarica Then bSaved = False
    End Sub

    ''' <summary>
    ''' Fills both combos from the global arrays, so the array order defines the 1-based codes that
    ''' are saved. Exposure can only be changed when livello is "0".
    ''' </summary>
    Public Sub Inizializza()

        With cboEsposizione
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayEsposizioneElemento)
                .Items.Add(garrayEsposizioneElemento(i))
            Next
            'lo lascio come parametrizzabile, come credo avvenga in Cened+ non riesco a capire

            If livello = "0" Then
                .IsEnabled = True
            Else
                .IsEnabled = False
            End If
        End With

        With cmbOrigineTrasmittanzaNew
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayOrigineTrasmittanza)
                .Items.Add(garrayOrigineTrasmittanza(i))
            Next

            ' Preselecting index 1 runs the origin handler, which shows the structure-code row and
            ' locks the archive-filled fields.
            .SelectedIndex = 1
        End With
    End Sub

    ''' <summary>
    ''' Applies the same Fr rules as the exposure handler before the picker's list is loaded, with
    ''' list 6 for a roof, 5 for a floor and 2 otherwise; with no exposure selected the Case Else
    ''' branch applies.
    ''' </summary>
    Private Sub CaricaCodOpachi()
        Select Case cboEsposizione.SelectedValue
            Case "Orizzontale (copertura)"
                txtFr.IsEnabled = False
                btnFr.IsEnabled = False
                txtFr.Text = (1).ToString("N02")
                txtCodiceStruttura.CaricaComponentiOpachi(6)
            Case "Orizzontale (pavimento)"
                txtFr.IsEnabled = False
                btnFr.IsEnabled = False
                txtFr.Text = (0).ToString("N02")
                txtCodiceStruttura.CaricaComponentiOpachi(5)
            Case Else
                txtFr.IsEnabled = True
                btnFr.IsEnabled = True
                If LoadNum(txtFr.Text) = 0 Then txtFr.Text = (0.5).ToString("N02")
                txtCodiceStruttura.CaricaComponentiOpachi(2)
        End Select
        If Not bCarica Then bSaved = False
    End Sub

    ''' <summary>
    ''' Resets the main fields, returns the origin to archive mode and checks Ht; the obstruction
    ''' and overhang boxes are not cleared here.
    ''' </summary>
    Private Sub AzzeraCampi()
        txtCodiceStruttura.txtBoxCodice.Text = ""
        txtDescrizione.Text = Nothing
        txtFattoreAssorbimentoSolare.Text = Nothing
        txtFormula.Text = Nothing
        txtFr.Text = Nothing
        txtSuperficie.Text = Nothing
        txtTrasmittanza.Text = Nothing
        cboEsposizione.SelectedIndex = -1
        cmbOrigineTrasmittanzaNew.SelectedIndex = 1
        chkHT.IsChecked = True
    End Sub

    ''' <summary>
    ''' Copies the node into the controls, reformatting numbers with LoadNum (two decimals for area,
    ''' Fr, absorption and angles, three for transmittance and lengths). Each child group is read
    ''' only when its tag exists.
    ''' </summary>
    Public Sub CaricaDati()
        If Not xmlElemento Is Nothing Then
            Dim xn As Chilkat.Xml

            xn = xmlElemento.GetChildWithTag("Esposizione")
            If Not xn Is Nothing Then
                ' Setting the exposure fires its handler, which may write a default Fr; reading Fr
                ' later in this method ensures the stored value wins.
                cboEsposizione.SelectedIndex = LoadNum(xn.GetChildContent("Codice")) - 1
            End If

            xn = xmlElemento.GetChildWithTag("Origine_Dei_Dati")
            If Not xn Is Nothing Then
                ' Matched by description text, so a description not among the combo items leaves
                ' the origin unchanged.
                cmbOrigineTrasmittanzaNew.SelectedValue = xn.GetChildContent("Descrizione")
            End If

            ' Read after the origin because switching to a non-archive origin clears the code box.
            txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")
            txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")
            txtFormula.Text = LoadSeparatoreDecimale(xmlElemento.GetChildContent("Formula"))
            txtSuperficie.Text = LoadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")
            txtTrasmittanza.Text = LoadNum(xmlElemento.GetChildContent("Trasmittanza_Termica")).ToString("N03")

            ' Ht is unchecked only when the node holds "False"; a missing or any other value
            ' checks it.
            chkHT.IsChecked = IIf(XMLValueFromPath(xmlElemento, "Ht") = "False", False, True)

            txtFattoreAssorbimentoSolare.Text = LoadNum(xmlElemento.GetChildContent("Fattore_assorbimento_solare")).ToString("N02")
            txtFr.Text = LoadNum(xmlElemento.GetChildContent("Fr")).ToString("N02")

            'Ostruzioni
            xn = xmlElemento.GetChildWithTag("Ostruzioni")
            If Not xn Is Nothing Then
                txtOstruzioneDist.Text = LoadNum(xn.GetChildContent("Distanza")).ToString("N03")
                txtOstruzioneAltezza.Text = LoadNum(xn.GetChildContent("Altezza")).ToString("N03")
                txtOstruzioneAngolo.Text = LoadNum(xn.GetChildContent("Angolo")).ToString("N02")
            End If


            'Aggetti
            xn = xmlElemento.GetChildWithTag("Aggetti")
            If Not xn Is Nothing Then
                txtAggOrizDist.Text = LoadNum(xn.GetChildContent("Orizzontale_Distanza")).ToString("N03")
                txtAggOrizProf.Text = LoadNum(xn.GetChildContent("Orizzontale_Profondita")).ToString("N03")
                txtAggOrizAngolo.Text = LoadNum(xn.GetChildContent("Orizzontale_Angolo")).ToString("N02")
                txtAggVertDist.Text = LoadNum(xn.GetChildContent("Verticale_Distanza")).ToString("N03")
                txtAggVertProf.Text = LoadNum(xn.GetChildContent("Verticale_Profondita")).ToString("N03")
                txtAggVertAngolo.Text = LoadNum(xn.GetChildContent("Verticale_Angolo")).ToString("N02")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Appends the form values as new children of xmlElemento without removing existing ones.
    ''' Riscaldamento and Raffrescamento flags are read from the node first and multiply the area in
    ''' Valore, e.g. area 12.5 with heating True and cooling absent gives 12.5 and 0. Rse, hr and
    ''' Dter are written as fixed constants on every save.
    ''' </summary>
    Function creaXMLinvolucroOpaco()
        Dim t As Integer = IIf(XMLValueFromPath(xmlElemento, "Riscaldamento") = "True", 1, 0)
        Dim r As Integer = IIf(XMLValueFromPath(xmlElemento, "Raffrescamento") = "True", 1, 0)

        Dim x As Chilkat.Xml
        x = xmlElemento.NewChild("Esposizione", "")
        ' The 1-based code written here is what CaricaDati turns back into a combo index by
        ' subtracting one.
        x.NewChild("Codice", cboEsposizione.SelectedIndex + 1)
        x.NewChild("Descrizione", cboEsposizione.SelectedValue)

        Dim cod As Integer
        ' The acronym is derived from the exposure description.
        x.NewChild("Acronimo", ConvertiEsposizioneDaDescrizione(cboEsposizione.SelectedValue, cod))

        x = xmlElemento.NewChild("Origine_Dei_Dati", "")
        x.NewChild("Codice", cmbOrigineTrasmittanzaNew.SelectedIndex + 1)
        x.NewChild("Descrizione", cmbOrigineTrasmittanzaNew.SelectedValue)

        xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)
        xmlElemento.NewChild("Descrizione", txtDescrizione.Text)

        xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtFormula.Text))
        xmlElemento.NewChild("Unita_Misura", "m²")
        xmlElemento.NewChild("Risultato", ReplaceComma(txtSuperficie.Text))

        'Valore
        x = xmlElemento.NewChild("Valore", "")
        x.NewChild("Riscaldamento", ReplaceComma(LoadNum(txtSuperficie.Text) * t))
        x.NewChild("Raffrescamento", ReplaceComma(LoadNum(txtSuperficie.Text) * r))

        xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(txtTrasmittanza.Text))
        xmlElemento.NewChild("Ht", IIf(chkHT.IsChecked.Value, "True", "False"))
        xmlElemento.NewChild("Fattore_assorbimento_solare", ReplaceComma(txtFattoreAssorbimentoSolare.Text))

        'Ostruzioni
        x = xmlElemento.NewChild("Ostruzioni", "")
        x.NewChild("Distanza", ReplaceComma(txtOstruzioneDist.Text))
        x.NewChild("Altezza", ReplaceComma(txtOstruzioneAltezza.Text))
        x.NewChild("Angolo", ReplaceComma(txtOstruzioneAngolo.Text))

        'Aggetti
        x = xmlElemento.NewChild("Aggetti", "")
        x.NewChild("Orizzontale_Distanza", ReplaceComma(txtAggOrizDist.Text))
        x.NewChild("Orizzontale_Profondita", ReplaceComma(txtAggOrizProf.Text))
        x.NewChild("Orizzontale_Angolo", ReplaceComma(txtAggOrizAngolo.Text))
        x.NewChild("Verticale_Distanza", ReplaceComma(txtAggVertDist.Text))
        x.NewChild("Verticale_Profondita", ReplaceComma(txtAggVertProf.Text))
        x.NewChild("Verticale_Angolo", ReplaceComma(txtAggVertAngolo.Text))

        xmlElemento.NewChild("Fr", ReplaceComma(txtFr.Text))

        xmlElemento.NewChild("Rse", "0.04")
        xmlElemento.NewChild("hr", "4.5")
        xmlElemento.NewChild("Dter", "11")

        ' Only level 0 elements get the exposure cross-check after writing.
        If CDbl(livello) = 0 Then
            ControllaCongruenzaEsposizione(xmlElemento, 1, cboEsposizione.SelectedIndex + 1)
        End If
    End Function

    ''' <summary>
    ''' Refills the combos and marks the form saved; the text fields keep their contents.
    ''' </summary>
    Public Sub Azzera()
        Inizializza()
        bSaved = True
    End Sub

    ''' <summary>
    ''' On failed validation nothing is written and False is returned. Otherwise SalvaXmlTVW
    ''' receives the caller's arguments before the element fields are appended, and bSaved is set
    ''' only after both steps.
    ''' </summary>
    Public Function Salva(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, TipoC As String) As Boolean
        Salva = False
        If Applica() Then


            SalvaXmlTVW(xn0, confTmp, TipoC)
            creaXMLinvolucroOpaco()
            bSaved = True
            Salva = True
        End If
    End Function

    ''' <summary>
    ''' For obstruction, horizontal overhang and vertical overhang alike, a non-zero length in
    ''' either box makes CalcolaAngolo compute the angle, overriding any typed angle. When both
    ''' lengths are zero the typed angle is kept, reformatted to two decimals, e.g. "15" becomes
    ''' 15.00 in the current culture.
    ''' </summary>
    Private Sub CalcoloElemento()
        Dim t1 As Single
        Dim t2 As Single
        Dim angolo As Single
        t1 = LoadNum(txtOstruzioneDist.Text)
        t2 = LoadNum(txtOstruzioneAltezza.Text)

        If t1 <> 0 Or t2 <> 0 Then
            angolo = CalcolaAngolo(t1, t2)
        Else
            angolo = LoadNum(txtOstruzioneAngolo.Text)
        End If
        txtOstruzioneAngolo.Text = angolo.ToString("N02")

        'aggetto orizzontale
        t1 = LoadNum(txtAggOrizDist.Text)
        t2 = LoadNum(txtAggOrizProf.Text)

        If t1 <> 0 Or t2 <> 0 Then
            angolo = CalcolaAngolo(t1, t2)
        Else
            angolo = LoadNum(txtAggOrizAngolo.Text)
        End If
        txtAggOrizAngolo.Text = angolo.ToString("N02")

        'aggetto verticale

        t1 = LoadNum(txtAggVertDist.Text)
        t2 = LoadNum(txtAggVertProf.Text)

        If t1 <> 0 Or t2 <> 0 Then
            angolo = CalcolaAngolo(t1, t2)
        Else
            angolo = LoadNum(txtAggVertAngolo.Text)
        End If
        txtAggVertAngolo.Text = angolo.ToString("N02")
    End Sub

    ''' <summary>
    ''' Validates, derives the shading angles and marks the form unsaved; Salva relies on this
    ''' returning True before writing anything.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If ValidateForm() Then
            CalcoloElemento()
            bSaved = False
            Applica = True
        End If
    End Function

    ''' <summary>
    ''' Clears old messages and highlights first, then runs every check without stopping at the
    ''' first error, so all problems are shown together. It also changes the form: it recomputes the
    ''' area, forces Fr for horizontal exposures and, in archive mode, reloads the structure data.
    ''' </summary>
    Public Function ValidateForm() As Boolean
        ValidateForm = False
        Dim err As Boolean = False

        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White
        txtFormula.Background = Brushes.White
        txtFr.Background = Brushes.White

        txtFattoreAssorbimentoSolare.Background = Brushes.White
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White

        txtSuperficie.Background = Brushes.White

        'controllo esposizione
        If cboEsposizione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un'esposizione valida!")
            err = True
        End If

        'controllo tipologia
        If cmbOrigineTrasmittanzaNew.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lorigine dei dati!")
            err = True
        End If

        'controllo descrizione
        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            err = True
        End If

        Dim t As Single

        'controllo trasmittanza manuale
        If cmbOrigineTrasmittanzaNew.SelectedIndex <> 1 Then
            ' Valid transmittance is in (0, 7]. It is checked for every origin other than index 1.
            t = LoadNum(txtTrasmittanza.Text)
            If t <= 0 Or t > 7 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza!")
                txtTrasmittanza.Background = Brushes.Salmon
                err = True
            End If
        End If

        'controllo formula superficie
        If Trim(txtFormula.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
            txtFormula.Background = Brushes.Salmon
            err = True
        Else
            'aggiorno la superficie da formula
            txtSuperficie.Text = CalcoloFormula(txtFormula.Text)
        End If

        ' Both horizontal exposures skip the range check: a roof writes 1 into Fr and a floor 0.
        If cboEsposizione.Text = "Orizzontale (copertura)" Then
            txtFr.Text = (1).ToString("N02")
        ElseIf cboEsposizione.Text = "Orizzontale (pavimento)" Then
            txtFr.Text = 0
        Else
            'controllo fattore di forma
            t = LoadNum(txtFr.Text)
            ' A vertical element needs Fr in (0, 1]; 0 is refused, 1 is accepted.
            If t <= 0 Or t > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore di forma tra componente e volta celeste!")
                txtFr.Background = Brushes.Salmon
                err = True
            End If
        End If


        'fattore di assorbimento solare
        t = LoadNum(txtFattoreAssorbimentoSolare.Text)
        ' Checked for both origins, before the archive reload further down, so in archive mode the
        ' value already in the box is the one tested.
        If t <= 0 Or t > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore di assorbimento solare!")
            txtFattoreAssorbimentoSolare.Background = Brushes.Salmon
            err = True
        End If

        ' Archive mode requires the code to exist and to fit the exposure, using the same lookup
        ' as the picker event.
        If cmbOrigineTrasmittanzaNew.SelectedIndex = 1 Then

            Dim codice As String = txtCodiceStruttura.txtBoxCodice.Text
            If Not CaricaDatiStrutturaOP(codice, cboEsposizione.SelectedValue) Then
                ucMsg.NuovoMessaggio(0, "Codice struttura opaca non valido!")
                txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon
                err = True
            End If
        End If

        '---controllo superficie ----------------
        If LoadNum(txtSuperficie.Text) = 0 Then
            ucMsg.NuovoMessaggio(0, "La formula inserita non è valida!")
            txtSuperficie.Background = Brushes.Salmon
            err = True
        End If

        ValidateForm = Not err
    End Function
End Class
