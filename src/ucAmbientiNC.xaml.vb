' Edits one non-climatized environment element (xmlElemento) of a Chilkat XML tree and rewrites it
' on save. On Loaded, inizializza resets the controls, CambiaTipoComponente and GestioneForm lay
' out the rows for the component type and data origin, and CaricaDati copies the element's
' children back into the controls. Salva runs ValidateField through Applica, then
' creaXMLambientiNonClimatizzati clears the element and rebuilds its children from the controls.
' For the "Ponte termico" type, editing, validation and XML output go to the embedded ucPT, which
' shares xmlElemento and livello. Level 0 elements also hold the Btrx correction factor and push
' their giacitura to the following level 1 siblings.
Option Compare Text
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input

Partial Public Class ucAmbientiNC
    ''' <summary>
    ''' Element being edited. It must be set before Loaded, because inizializza hands it to ucPT and
    ''' CaricaDati reads it. When it is Nothing, CaricaDati leaves the controls at their defaults.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' Kept as a string but compared with the numbers 0 and 1. "0" shows the correction frame and
    ''' writes the Btrx section. "1" locks the giacitura to the parent's value when data are entered
    ''' manually.
    ''' </summary>
    Public livello As String
    ''' <summary>
    ''' True after loading and after a successful Salva. CaricaComp clears it when the structure
    ''' list is reloaded outside loading.
    ''' </summary>
    Public bSaved As Boolean = True
    ''' <summary>
    ''' Declared without a type, so validateform and creaXMLPontiTermici are late-bound calls. One
    ''' instance lives for the whole control and is moved back into grdPT on every inizializza.
    ''' </summary>
    Private ucPT = New ucTrasmPT
    ''' <summary>
    ''' True only while the Loaded handler runs, so the reloads it triggers do not mark the data as
    ''' unsaved.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' Component type from the constructor. Because of Option Compare Text, comparisons with
    ''' "Opaco", "Trasparente" and "Ponte termico" ignore case. Any other value leaves tipoCompXml
    ''' empty in CaricaDatiCompNC.
    ''' </summary>
    Private tipoComp As String = ""


    ''' <summary>
    ''' The type string passed here drives layout, validation and XML output, so it cannot be
    ''' changed after construction.
    ''' </summary>
    Public Sub New(tipoComponente As String)

        ' This call is required by the designer.
        InitializeComponent()
        tipoComp = tipoComponente
    End Sub

    ''' <summary>
    ''' Text input filter: digits pass through unchanged, "." and "," are rewritten to the locale
    ''' separator, and every other character is rejected. Example: with separatoreDecimale "," and
    ''' the caret after "12", typing "." leaves "12," with the caret at 3. Char.IsNumber also
    ''' accepts non-ASCII numeric characters.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        'verifica se il carattere immesso è numerico oppure punteggiatura decimale
        If Char.IsNumber(e.Text, 0) Then
            'controlla se il carattere immesso è un numero
            'il secondo parametro serve per indicare che trattasi della prima posizione del carattere 
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            'permette anche la punteggiatura decimale
            Dim tmpText As TextBox
            ' Casting sender limits this handler to TextBox controls; attached to anything else,
            ' the cast fails.
            tmpText = CType(sender, TextBox)
            ' Existing separators of the typed kind are replaced; the locale separator is then
            ' inserted at the caret in place of the typed character.
            Dim pos As Integer = tmpText.SelectionStart
            ' Caret position and selection length are read before Text is assigned, because
            ' assigning Text resets the selection.
            Dim lung As Integer = tmpText.SelectionLength
            ' Only separators equal to the typed character are replaced. Typing "." into "1.5"
            ' gives "1,5" before the insert, while an existing "," stays as it is.
            tmpText.Text = Replace(tmpText.Text, e.Text, separatoreDecimale)
            ' The selected text is removed and one separator is inserted in its place, so typing
            ' over a selection behaves like normal typing.
            tmpText.Text = tmpText.Text.Remove(pos, lung).Insert(pos, separatoreDecimale)
            ' The caret is restored after the separator, since the Text assignments moved it.
            tmpText.SelectionStart = pos + separatoreDecimale.Length
            ' Marking the event handled stops the raw "." or "," from being inserted after the
            ' rewrite.
            e.Handled = True
        Else
            e.Handled = True 'il carattere non valido non verrà accettato
        End If
    End Sub

    ''' <summary>
    ''' Delta is positive when the wheel turns away from the user, so subtracting it scrolls the
    ''' content up. One notch usually reports 120.
    ''' </summary>
    Private Sub panMain_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles panMain.PreviewMouseWheel
        scr.ScrollToVerticalOffset(scr.ContentVerticalOffset - e.Delta)
    End Sub

    ''' <summary>
    ''' The "Ponte termico" type has no data origin rows, so there is nothing to lay out.
    ''' </summary>
    Private Sub cmbOrigineDatiIU_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineDatiIU.SelectionChanged
        If tipoComp = "Ponte termico" Then
            Exit Sub
        End If
        GestioneForm()
    End Sub

    Private Sub cboGiacitura_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboGiacitura.SelectionChanged

    End Sub

    ''' <summary>
    ''' The transmittance is recomputed from the Ug and Uf pair whenever either combo changes, so
    ''' the text always reflects the latest pair. An unselected combo passes -1.
    ''' </summary>
    Private Sub cmbUg_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbUg.SelectionChanged
        txtTrasmittanza.Text = SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex).ToString("N02")

    End Sub

    Private Sub cmbUf_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbUf.SelectionChanged
        txtTrasmittanza.Text = SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex).ToString("N02")
    End Sub

    ''' <summary>
    ''' Shows and hides rows of grdCorrezione for the chosen Btrx origin. Row 1 is collapsed first
    ''' so that only case 0 shows it. The zone selection is cleared on every change; its handler
    ''' exits on -1, so txtbtrxProspetto keeps its value.
    ''' </summary>
    Private Sub cmbOrigineBtrx_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineBtrx.SelectionChanged
        'posizione manuale della riga
        grdCorrezione.RowDefinitions(1).Height = New GridLength(0)

        btnProsp5.IsEnabled = False
        txtBtrx.IsEnabled = False
        cmbZonaNonClimatizzata.SelectedIndex = -1
        Select Case cmbOrigineBtrx.SelectedIndex
            ' Value from the bordering environment table: txtBtrx is cleared and filled by
            ' cmbAmbienteConfinante or btnProsp5.
            Case 0
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto

                grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(3).Height = New GridLength(0.0)
                grdCorrezione.RowDefinitions(4).Height = New GridLength(0.0)

                btnProsp5.IsEnabled = True
                txtBtrx.Text = ""

            ' Manual entry, also used when nothing is selected: only txtBtrx is editable.
            Case 1, -1
                grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(3).Height = New GridLength(0.0)
                grdCorrezione.RowDefinitions(4).Height = GridLength.Auto

                txtBtrx.IsEnabled = True
            ' Value from a non-climatized zone. The zone list is loaded only on first use, when it
            ' is still empty.
            Case 2
                grdCorrezione.RowDefinitions(2).Height = New GridLength(0.0)
                grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(4).Height = GridLength.Auto
                txtBtrx.Text = ""

                If cmbZonaNonClimatizzata.Items.Count = 0 Then
                    CaricaZoneNonClimatizzate()
                End If

                cmbZonaNonClimatizzata.IsEnabled = True


                lblAttenzione.Visibility = Windows.Visibility.Collapsed

        End Select

    End Sub

    ''' <summary>
    ''' The table value fills both the editable Btrx box and the display box, so both show the same
    ''' two-decimal text.
    ''' </summary>
    Private Sub cmbAmbienteConfinante_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAmbienteConfinante.SelectionChanged
        Dim tmpbtrx As Single
        tmpbtrx = SelezionaBtrx_Prospetto5(cmbAmbienteConfinante.SelectedIndex)
        txtBtrx.Text = tmpbtrx.ToString("N02")
        txtbtrxProspetto.Text = txtBtrx.Text
    End Sub

    ''' <summary>
    ''' Looks up the selected zone by its description in xmlZoneNC, which CaricaZoneNonClimatizzate
    ''' sets. If the lookup fails, 0.00 is shown.
    ''' </summary>
    Private Sub cmbZonaNonClimatizzata_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbZonaNonClimatizzata.SelectionChanged
        Dim tmpBtrx As Single = 0.0
        If cmbZonaNonClimatizzata.SelectedIndex = -1 Then Exit Sub

        If RecuperaBtrxDazonaNC(xmlZoneNC, CStr(cmbZonaNonClimatizzata.SelectedItem), tmpBtrx) Then
            txtbtrxProspetto.Text = tmpBtrx.ToString("N02")
        Else : txtbtrxProspetto.Text = 0.ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' Opens the C3 table dialog. On confirmation, ValoreP is split on its fixed delimiter: element
    ''' 0 is the Uf index, 1 is the Ug index and 2 is the transmittance.
    ''' </summary>
    Private Sub btnProspF1F2_Click(sender As Object, e As RoutedEventArgs) Handles btnProspF1F2.Click
        Dim frm = New frmProspettoNew
        frm.NomeFile = "11300-1_ProspettoC3.htm"
        frm.dimensionaFrm()
        Dim aValori() As String

        Dim res = frm.ShowDialog()
        If res Then
            'nella variabile ValoreP sono depositati i valori del prospetto
            aValori = frm.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            ' Setting both combos fires their handlers, which recompute txtTrasmittanza. The next
            ' assignments then overwrite it, so the dialog's own value is the one kept.
            cmbUg.SelectedIndex = LoadNum(aValori(1))
            cmbUf.SelectedIndex = LoadNum(aValori(0))
            txtTrasmittanza.Text = LoadNum(aValori(2)).ToString("N02")
        Else
            Exit Sub
        End If
    End Sub

    Private Sub btnAggiorna_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiorna.Click
        CaricaZoneNonClimatizzate()
    End Sub

    ''' <summary>
    ''' Only element 1 of the dialog result is used. Assigning it to cmbAmbienteConfinante fires
    ''' that combo's handler, which fills both Btrx boxes.
    ''' </summary>
    Private Sub btnProsp5_Click(sender As Object, e As RoutedEventArgs) Handles btnProsp5.Click
        Dim frm = New frmProspettoNew
        frm.NomeFile = "11300-1_Prospetto_7.htm"
        frm.dimensionaFrm()
        Dim aValori() As String
        Dim res = frm.ShowDialog()
        If res Then
            'nella variabile ValoreP sono depositati i valori del prospetto
            aValori = frm.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cmbAmbienteConfinante.SelectedIndex = LoadNum(aValori(1))
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Element 0 of the dialog result goes straight into the display box as a two-decimal number;
    ''' txtBtrx is left unchanged.
    ''' </summary>
    Private Sub btnProsp7_Click(sender As Object, e As RoutedEventArgs) Handles btnProsp7.Click
        Dim frm = New frmProspettoNew
        frm.NomeFile = "11300-1_Prospetto_7.htm"
        frm.dimensionaFrm()
        Dim aValori() As String
        Dim res = frm.ShowDialog()
        If res Then
            'nella variabile ValoreP sono depositati i valori del prospetto
            aValori = frm.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            txtbtrxProspetto.Text = LoadNum(aValori(0)).ToString("N02")
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Loads the chosen structure code from the archive section that matches tipoComp. It returns
    ''' True only when the code exists and its giacitura is 0 or less, or internal. In every other
    ''' case execution reaches End Function and returns the default False. Called by ValidateField
    ''' for origin index 0 and connected to the txtCodiceStruttura.CaricaDati event.
    ''' </summary>
    Private Function CaricaDatiCompNC() As Boolean
        Dim xmlComp As Chilkat.Xml
        Dim ag, af, ap As Single
        Dim tipoSerramento As Integer
        Dim giacitura As Integer

        Dim trasmittanza As Single
        Dim tipoCompXml As String = ""
        Dim superficie As Single
        Select Case tipoComp
            Case "Opaco"
                tipoCompXml = "Opachi"
            Case "Trasparente"
                tipoCompXml = "Trasparenti"
            Case "Ponte termico"
                tipoCompXml = "Ponti_Termici"
        End Select


        ' xmlComp is read only after this check returns True.
        If VerificaCodiceEsistente(txtCodiceStruttura.txtBoxCodice.Text, xmlComp, tipoCompXml) Then

            giacitura = getCodiceGiacitura(txtCodiceStruttura.txtBoxCodice.Text, tipoCompXml)

            ' A giacitura of 0 or less counts as unspecified and is accepted the same way as an
            ' internal one.
            If giacitura <= 0 OrElse isGiacitura(TipoGiacitura.GIACITURA_INTERNA, giacitura) Then

                If tipoComp = "Opaco" Then
                    trasmittanza = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
                ElseIf tipoComp = "Trasparente" Then
                    trasmittanza = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
                ElseIf tipoComp = STR_TC_PONTE_TERMICO Then
                    trasmittanza = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
                End If

                ' The Single is converted with the current culture, so the decimal separator
                ' follows the locale.
                txtTrasmittanza.Text = trasmittanza

                'se componente trasparente il riferimento all'area della finestra è direttamente presente sull'xml
                superficie = 0
                If tipoComp = "Trasparente" Then
                    ' Window type codes 1, 2 and 3 select the Serramento, Serramento_Esterno and
                    ' Serramento_Interno subtrees. Any other code leaves ag, af and ap at 0,
                    ' giving a surface of 0.
                    tipoSerramento = XMLValueFromPath(xmlComp, "Dati_Componente|Tipo_Serramento|Codice")
                    Select Case tipoSerramento
                        Case 1
                            ag = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Ag"))
                            af = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Af"))
                            ap = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Ap"))

                        Case 2
                            ag = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Ag"))
                            af = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Af"))
                            ap = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Ap"))

                        Case 3
                            ag = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Ag"))
                            af = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Af"))
                            ap = LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Ap"))

                    End Select

                    txtFormula.IsEnabled = False

                    ' The surface is the sum of the three areas. For example, Ag 1.2, Af 0.3 and
                    ' Ap 0 give 1.5, and the read-only formula shows the three terms joined by
                    ' "+".
                    superficie = ag + af + ap
                    txtFormula.Text = CStr(ag) & "+" & CStr(af) & "+" & CStr(ap)
                    txtSuperficie.Text = CStr(superficie)

                Else
                    superficie = 0
                    txtFormula.IsEnabled = True
                End If


                ' The description always comes from the user archive, whatever the component type.
                txtDescrizione.Text = getDescrizioneComponente(txtCodiceStruttura.txtBoxCodice.Text, TipoArchivioDati.UTENTE)
                Return True

            End If
        End If
    End Function

    ''' <summary>
    ''' Handler for txtCodiceStruttura.CaricaComponenti. It fills the picker from the archive
    ''' section for this type, passing 1 in every case. A reload outside the Loaded handler marks
    ''' the data as unsaved.
    ''' </summary>
    Private Sub CaricaComp()
        'codice struttura da assegnare
        Select Case tipoComp
            Case "Opaco"
                txtCodiceStruttura.caricaNONClimatizzati("Opachi", 1)
            Case "Trasparente"
                txtCodiceStruttura.caricaNONClimatizzati("Trasparenti", 1)
            Case STR_TC_PONTE_TERMICO
                txtCodiceStruttura.caricaNONClimatizzati("Ponti_Termici", 1)
        End Select

        If Not bCarica Then
            bSaved = False
        End If
    End Sub


    ''' <summary>
    ''' Resets every input to its default. The combos are filled first so that the index assignments
    ''' after them are valid. Those assignments fire the origin handlers, which lay out the rows.
    ''' Called from Loaded and Azzera.
    ''' </summary>
    Private Sub inizializza()
        popolaComboBox()
        txtDescrizione.Text = ""
        cmbOrigineDatiIU.SelectedIndex = 0

        txtCodiceStruttura.txtBoxCodice.Text = ""

        txtFormula.Text = ""
        txtSuperficie.Text = 0.ToString("N02")
        txtTrasmittanza.Text = 0.ToString("N02")
        chkHT.IsChecked = True

        cmbOrigineBtrx.SelectedIndex = 0
        cmbAmbienteConfinante.SelectedIndex = -1
        cmbZonaNonClimatizzata.SelectedIndex = -1

        txtBtrx.Text = 0.ToString("N02")

        txtbtrxProspetto.Text = ""

        ' The single ucPT instance is removed before being added again, because a WPF element can
        ' have only one parent. It gets the current element and level each time.
        grdPT.Children.Clear()
        ucPT.xmlElemento = xmlElemento
        ucPT.livello = livello
        grdPT.Children.Add(ucPT)

        ' The zone list is rebuilt here, which also sets xmlZoneNC for the zone lookup.
        CaricaZoneNonClimatizzate()

    End Sub

    ''' <summary>
    ''' Fills the combos from global arrays, using UBound inclusively. Item order matters, because
    ''' the XML stores each selection as index + 1 and CaricaDati reads it back as code - 1.
    ''' </summary>
    Private Sub popolaComboBox()
        Dim i As Integer

        With cmbOrigineBtrx
            .Items.Clear()
            For i = 0 To UBound(garrayOrigineBtrx)
                .Items.Add(garrayOrigineBtrx(i))
            Next
        End With
        With cmbAmbienteConfinante
            .Items.Clear()
            For i = 0 To UBound(garrayAmbienteConfinanteBtrx)
                .Items.Add(garrayAmbienteConfinanteBtrx(i))
            Next
        End With

        'origine dei dati
        With cmbOrigineDatiIU
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        'giacitura
        With cboGiacitura
            .Items.Clear()
            .Items.Add("Verticale")
            .Items.Add("Orizzontale (copertura)")
            .Items.Add("Orizzontale (pavimento)")
        End With


        With cmbUg
            .Items.Clear()
            For i = 0 To UBound(garrayUg)
                .Items.Add(garrayUg(i))
            Next
        End With

        With cmbUf
            .Items.Clear()
            For i = 0 To UBound(garrayUf)
                .Items.Add(garrayUf(i))
            Next
        End With
    End Sub

    ''' <summary>
    ''' The "Ponte termico" type shows only the ucPT frame and the correction frame. Other types
    ''' rebuild the origin combo: Opaco gets two items and the remaining types get a third,
    ''' table-based item. Clearing the items drops the selection, so the previous index is saved and
    ''' restored afterwards.
    ''' </summary>
    Private Sub CambiaTipoComponente()

        If tipoComp = "Ponte termico" Then
            frmDivisorio.Visibility = Windows.Visibility.Collapsed

            frmCorrezione.Visibility = Windows.Visibility.Visible

            frmPT.Visibility = Windows.Visibility.Visible
        Else
            Dim appOrdDati As Integer = cmbOrigineDatiIU.SelectedIndex

            If tipoComp = "Opaco" Then
                With cmbOrigineDatiIU
                    .Items.Clear()
                    .Items.Add("Da progetto")
                    .Items.Add("Inserimento manuale")

                End With

                ' Opaco has no index 2, so a previous table-based choice falls back to index 0.
                If appOrdDati > 1 Then
                    appOrdDati = 0

                End If

                lblFormula.Content = "Superficie [m²]:"
                lblTrasmittanza.Content = "Trasmittanza [W/m²K]:"
            Else
                With cmbOrigineDatiIU
                    .Items.Clear()
                    .Items.Add("Da progetto")
                    .Items.Add("Inserimento manuale")
                    .Items.Add("UNI EN ISO 10077-1:2007 prospetto appendice C3")
                End With

                lblFormula.Content = "Superficie [m²]:"
                lblTrasmittanza.Content = "Trasmittanza [W/m²K]:"

            End If
            cmbOrigineDatiIU.SelectedIndex = appOrdDati

            frmDivisorio.Visibility = Windows.Visibility.Visible

            frmCorrezione.Visibility = Windows.Visibility.Visible

            frmPT.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    ''' <summary>
    ''' Lays out the rows of grdDivisorio and sets which fields can be edited, based on the data
    ''' origin: -1/0 from project, 1 manual, 2 table. The "Ponte termico" type keeps its rows as
    ''' they are. Finally the correction frame is shown only for level 0 elements.
    ''' </summary>
    Private Sub GestioneForm()

        If tipoComp = "Ponte termico" Then

        Else
            With grdDivisorio
                Select Case cmbOrigineDatiIU.SelectedIndex
                    ' From project: the values come from the structure code, so the description
                    ' and transmittance cannot be edited. For Trasparente the formula cannot be
                    ' edited either, because CaricaDatiCompNC builds it from the window areas.
                    Case -1, 0
                        .RowDefinitions(1).Height = New GridLength(0.0)
                        .RowDefinitions(2).Height = GridLength.Auto

                        .RowDefinitions(4).Height = New GridLength(0.0)
                        .RowDefinitions(5).Height = New GridLength(0.0)

                        cboGiacitura.SelectedIndex = -1
                        If tipoComp = "Trasparente" Then
                            txtFormula.IsEnabled = False

                        Else

                            txtFormula.IsEnabled = True
                        End If


                        txtDescrizione.IsEnabled = False

                        txtTrasmittanza.IsEnabled = False

                    ' Manual entry clears the structure code. At level 1 the giacitura is taken
                    ' from the level 0 element above and locked.
                    Case 1
                        .RowDefinitions(1).Height = GridLength.Auto
                        .RowDefinitions(2).Height = New GridLength(0.0)

                        .RowDefinitions(4).Height = New GridLength(0.0)
                        .RowDefinitions(5).Height = New GridLength(0.0)

                        txtCodiceStruttura.txtBoxCodice.Text = Nothing

                        txtTrasmittanza.IsEnabled = True

                        txtDescrizione.IsEnabled = True
                        txtFormula.IsEnabled = True

                        If livello = 1 Then
                            cboGiacitura.IsEnabled = False
                            cboGiacitura.SelectedIndex = SelezionaGiacituradalPadre(xmlElemento)

                        Else
                            cboGiacitura.IsEnabled = True
                        End If

                    ' Table-based: rows 4 and 5 are shown only for Trasparente. The transmittance
                    ' stays read-only because the Ug and Uf combos compute it.
                    Case 2
                        .RowDefinitions(1).Height = GridLength.Auto
                        .RowDefinitions(2).Height = New GridLength(0.0)

                        If tipoComp = "Trasparente" Then
                            .RowDefinitions(4).Height = GridLength.Auto
                            .RowDefinitions(5).Height = GridLength.Auto
                        End If

                        txtCodiceStruttura.txtBoxCodice.Text = Nothing
                        txtTrasmittanza.IsEnabled = False
                        txtFormula.IsEnabled = True

                        txtDescrizione.IsEnabled = True
                End Select
            End With
        End If

        If livello = 0 Then
            frmCorrezione.Visibility = Windows.Visibility.Visible
        Else
            frmCorrezione.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the zone list from the Zone children of xmlImpiantoNC, skipping zones whose
    ''' Serra_Solare is "True" (case ignored). The text shown before the rebuild is reselected if an
    ''' item still matches it. If the path is missing, the list is left empty and the function
    ''' returns the default False.
    ''' </summary>
    Private Function CaricaZoneNonClimatizzate() As Boolean
        Dim index As Integer
        Dim xmlEl As Chilkat.Xml
        Dim zonaNC As String = cmbZonaNonClimatizzata.Text

        ' Clearing fires the selection handler with index -1, which returns without changing
        ' anything.
        cmbZonaNonClimatizzata.Items.Clear()
        cmbZonaNonClimatizzata.IsEnabled = True

        xmlZoneNC = XMLPointerToPath(xmlImpiantoNC, "Zone")

        'rif. all'xml
        If xmlZoneNC Is Nothing Then
            Exit Function
        End If

        For index = 0 To xmlZoneNC.NumChildren - 1

            xmlEl = xmlZoneNC.GetChild(index)

            If Not (XMLValueFromPath(xmlEl, "Dati_Generali|Serra_Solare") = "True") Then
                cmbZonaNonClimatizzata.Items.Add(XMLValueFromPath(xmlEl, "Descrizione"))
            End If
        Next

        cmbZonaNonClimatizzata.SelectedValue = zonaNC


        Return True

    End Function

    ''' <summary>
    ''' Inverse of creaXMLambientiNonClimatizzati. Codes are stored 1-based and become indices by
    ''' subtracting 1. Selections made by description need text that exactly matches a combo item.
    ''' Missing children leave the matching control as inizializza set it.
    ''' </summary>
    Public Sub CaricaDati()

        If xmlElemento Is Nothing Then
            Exit Sub
        End If

        Dim xmlEl, dummyXml As Chilkat.Xml
        Dim descrizione As String

        txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")

        xmlEl = xmlElemento.GetChildWithTag("Origine_Dei_Dati")

        If Not xmlEl Is Nothing Then
            ' Setting the origin fires GestioneForm, which may clear the structure code and
            ' giacitura. That is why both are read back after this line.
            cmbOrigineDatiIU.SelectedValue = xmlEl.GetChildContent("Descrizione")
        End If

        xmlEl = xmlElemento.GetChildWithTag("Giacitura")

        If Not xmlEl Is Nothing Then
            cboGiacitura.SelectedIndex = LoadNum(xmlEl.GetChildContent("Codice")) - 1
        End If

        txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")

        xmlEl = xmlElemento.GetChildWithTag("Abaco")

        If Not xmlEl Is Nothing Then
            dummyXml = xmlEl.GetChildWithTag("Tipo_Vetro")
            If Not dummyXml Is Nothing Then
                cmbUg.SelectedIndex = LoadNum(dummyXml.GetChildContent("Codice")) - 1

            End If

            dummyXml = xmlEl.GetChildWithTag("Tipo_Telaio")
            If Not dummyXml Is Nothing Then
                cmbUf.SelectedIndex = LoadNum(dummyXml.GetChildContent("Codice")) - 1

            End If

        End If

        txtFormula.Text = LoadSeparatoreDecimale(xmlElemento.GetChildContent("Formula"))
        txtSuperficie.Text = LoadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")
        ' The transmittance is shown with three decimals here, while other paths format it with
        ' two.
        txtTrasmittanza.Text = LoadNum(xmlElemento.GetChildContent("Trasmittanza_Termica")).ToString("N03")

        ' Any Ht value other than "False", including a missing one, leaves the box checked.
        chkHT.IsChecked = IIf(XMLValueFromPath(xmlElemento, "Ht") = "False", False, True)

        xmlEl = xmlElemento.GetChildWithTag("Fattore_Di_Correzione_Btrx")


        If Not xmlEl Is Nothing Then
            dummyXml = xmlEl.GetChildWithTag("Origine_Dei_Dati")
            If Not dummyXml Is Nothing Then
                descrizione = dummyXml.GetChildContent("Descrizione")


                ' The Btrx origin is matched by its stored description. Any text other than the
                ' two named here, or an empty one, selects index 0.
                Select Case descrizione
                    Case "Inserimento manuale"
                        cmbOrigineBtrx.SelectedIndex = 1

                    Case "Zona non climatizzata"
                        cmbOrigineBtrx.SelectedIndex = 2
                    Case Else
                        cmbOrigineBtrx.SelectedIndex = 0
                End Select
            End If

            ' The bordering environment and the values are read after the origin, because the
            ' origin's handler clears txtBtrx and the zone selection.
            dummyXml = xmlEl.GetChildWithTag("Ambiente_confinante")
            If Not dummyXml Is Nothing Then
                cmbAmbienteConfinante.SelectedIndex = LoadNum(dummyXml.GetChildContent("Codice")) - 1
            End If

            cmbZonaNonClimatizzata.SelectedValue = xmlEl.GetChildContent("Zona_Non_Climatizzata")
            txtBtrx.Text = LoadNum(xmlEl.GetChildContent("Valore")).ToString("N02")
            txtbtrxProspetto.Text = LoadNum(xmlEl.GetChildContent("btrx")).ToString("N02")
        End If

        dummyXml = Nothing
        xmlEl = Nothing
    End Sub

    ''' <summary>
    ''' Clears all messages and highlights first. Every failing check then adds its message and
    ''' highlights its field without stopping, so all errors appear together. The function returns
    ''' True only when no check failed.
    ''' </summary>
    Private Function ValidateField() As Boolean
        Dim stato As Boolean = False

        mVariabili.ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White
        txtFormula.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White

        cboGiacitura.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboGiacitura.BorderThickness = New Thickness(1)

        cmbOrigineBtrx.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cmbOrigineBtrx.BorderThickness = New Thickness(1)

        txtBtrx.Background = Brushes.White

        Dim trasmittanza As Single

        ' For "Ponte termico" only ucPT's own validation counts, together with the correction
        ' checks further down.
        If tipoComp = "Ponte termico" Then
            'validazione dei dati (lo fa il controllo stesso)
            If Not ucPT.validateform Then
                stato = True
            End If

        Else

            If Trim(txtDescrizione.Text) = "" Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
                txtDescrizione.Background = Brushes.Salmon
                stato = True
            End If

            ' For origin index 0 the structure is reloaded, which also refreshes the
            ' transmittance, description and, for windows, the surface.
            If cmbOrigineDatiIU.SelectedIndex = 0 Then
                If Not CaricaDatiCompNC() Then

                    mVariabili.ucMsg.NuovoMessaggio(0, "Codice struttura non valido!")
                    txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon
                    stato = True
                End If
            End If

            If Trim(txtFormula.Text) = "" Then
                mVariabili.ucMsg.NuovoMessaggio(0, "La formula inserita non è valida!")
                txtFormula.Background = Brushes.Salmon
                stato = True
            Else
                ' A non-empty formula is evaluated into txtSuperficie, so the surface that gets
                ' saved always matches the formula.
                txtSuperficie.Text = CalcoloFormula(txtFormula.Text)
            End If


            If cmbOrigineDatiIU.SelectedIndex <> 2 Then
                trasmittanza = LoadNum(txtTrasmittanza.Text)

                ' The transmittance must be above 0 and at most 7. For example, "0,00" or "8,5"
                ' both fail. The table-based origin skips this check.
                If trasmittanza <= 0 Or trasmittanza > 7 Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza!")
                    txtTrasmittanza.Background = Brushes.Salmon
                    stato = True
                End If

            End If

            If cmbOrigineDatiIU.SelectedIndex > 0 Then
                If cboGiacitura.SelectedIndex = -1 Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la giacitura!")
                    cboGiacitura.BorderBrush = Brushes.Salmon
                    cboGiacitura.BorderThickness = New Thickness(4)
                    stato = True
                End If

            End If

        End If

        ' The correction checks run only while that frame is visible, which depends on the level
        ' and the component type. The trasmittanza variable is reused for Btrx.
        If frmCorrezione.Visibility = Windows.Visibility.Visible Then
            If cmbOrigineBtrx.SelectedIndex = -1 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'origine dei dati della zona non climatizzata!")
                cmbOrigineBtrx.BorderBrush = Brushes.Salmon
                cmbOrigineBtrx.BorderThickness = New Thickness(4)
                stato = True
            End If

            If Not (cmbOrigineBtrx.SelectedIndex = 2) Then
                trasmittanza = LoadNum(txtBtrx.Text)

                ' Btrx must be above 0 and at most 1. For example, 1.20 fails. The zone-based
                ' origin skips this check because that value comes from the zone.
                If trasmittanza <= 0 Or trasmittanza > 1 Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per fattore di correzione Btrx!")
                    txtBtrx.Background = Brushes.Salmon
                    stato = True
                End If
            End If
        End If
        Return Not stato
    End Function

    ''' <summary>
    ''' Saves the level, heating and cooling values and two subtrees, removes every child, then adds
    ''' them back before writing the fields from the controls. Child order follows the code order
    ''' below. At level 0 the giacitura is then passed on to the level 1 siblings that follow.
    ''' </summary>
    Public Function creaXMLambientiNonClimatizzati()
        Dim xmlEl, dummyXml As Chilkat.Xml

        Dim Riscaldamento As String = XMLValueFromPath(xmlElemento, "Riscaldamento")
        Dim Raffrescamento As String = XMLValueFromPath(xmlElemento, "Raffrescamento")
        Dim livelloXml As String = XMLValueFromPath(xmlElemento, "Livello")
        Dim Ambiente_confinante As Chilkat.Xml = xmlElemento.GetChildWithTag("Ambiente_confinante")
        Dim tipoComponente As Chilkat.Xml = xmlElemento.GetChildWithTag("Tipo_Di_Componente")

        xmlElemento.RemoveAllChildren()
        ' The heating and cooling flags become 1 or 0, so a service that is switched off gets a
        ' surface of 0 in Valore.
        Dim riscald As Integer = IIf(LoadBool(Riscaldamento), 1, 0)
        Dim raffresc As Integer = IIf(LoadBool(Raffrescamento), 1, 0)

        xmlElemento.NewChild("Livello", livelloXml)
        xmlElemento.NewChild("Riscaldamento", Riscaldamento)
        xmlElemento.NewChild("Raffrescamento", Raffrescamento)
        xmlElemento.AddChildTree(Ambiente_confinante)
        xmlElemento.AddChildTree(tipoComponente)

        If tipoComp = "Ponte termico" Then
            ucPT.creaXMLPontiTermici()
        Else
            xmlEl = xmlElemento.NewChild("Origine_Dei_Dati", "")
            xmlEl.NewChild("Codice", cmbOrigineDatiIU.SelectedIndex + 1)
            xmlEl.NewChild("Descrizione", cmbOrigineDatiIU.SelectedValue)

            xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)
            xmlElemento.NewChild("Descrizione", txtDescrizione.Text)
            xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtFormula.Text))
            xmlElemento.NewChild("Unita_Misura", CStr(IIf(tipoComp = "Ponte termico", "m", "m²")))
            xmlElemento.NewChild("Risultato", ReplaceComma(txtSuperficie.Text))

            dummyXml = xmlElemento.NewChild("Valore", "")
            ' The surface text is converted with the current culture. For example, "12,50" with
            ' heating on and cooling off writes 12,5 times 1 and 12,5 times 0, each passed through
            ' ReplaceComma.
            dummyXml.NewChild("Riscaldamento", ReplaceComma(CStr(CDbl(txtSuperficie.Text) * riscald)))
            dummyXml.NewChild("Raffrescamento", ReplaceComma(CStr(CDbl(txtSuperficie.Text) * raffresc)))
        End If

        Dim origineDati As Integer = cmbOrigineDatiIU.SelectedIndex
        ' Only the manual and table-based origins write Giacitura. The table-based origin also
        ' writes an Abaco node, which holds the glass and frame choices only for Trasparente.
        Select Case origineDati
            Case 1
                dummyXml = xmlElemento.NewChild("Giacitura", "")
                dummyXml.NewChild("Codice", cboGiacitura.SelectedIndex + 1)
                dummyXml.NewChild("Descrizione", cboGiacitura.SelectedValue)

            Case 2
                dummyXml = xmlElemento.NewChild("Giacitura", "")
                dummyXml.NewChild("Codice", cboGiacitura.SelectedIndex + 1)
                dummyXml.NewChild("Descrizione", cboGiacitura.SelectedValue)

                xmlEl = xmlElemento.NewChild("Abaco", "")
                If tipoComp = "Trasparente" Then

                    Dim ugXml = xmlEl.NewChild("Tipo_Vetro", "")
                    ugXml.NewChild("Codice", cmbUg.SelectedIndex + 1)
                    ugXml.NewChild("Descrizione", cmbUg.SelectedValue)

                    Dim ufXml = xmlEl.NewChild("Tipo_Telaio", "")
                    ufXml.NewChild("Codice", cmbUf.SelectedIndex + 1)
                    ufXml.NewChild("Descrizione", cmbUf.SelectedValue)
                End If

            Case 0
        End Select

        xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(txtTrasmittanza.Text))
        xmlElemento.NewChild("Ht", CStr(IIf(chkHT.IsChecked, "True", "False")))
        If livello = 0 Then
            xmlEl = xmlElemento.NewChild("Fattore_Di_Correzione_Btrx", "")

            Dim xmlEl1 As Chilkat.Xml = xmlEl.NewChild("Origine_Dei_Dati", "")
            xmlEl1.NewChild("Codice", cmbOrigineBtrx.SelectedIndex + 1)
            xmlEl1.NewChild("Descrizione", cmbOrigineBtrx.SelectedValue)


            ' Ambiente_confinante is written only for Btrx origin 0. Origin 2 stores the zone name
            ' in place of Valore. btrx is always written.
            If cmbOrigineBtrx.SelectedIndex = 0 Then
                Dim xmlElem = xmlEl.NewChild("Ambiente_confinante", "")
                xmlElem.NewChild("Codice", cmbAmbienteConfinante.SelectedIndex + 1)
                xmlElem.NewChild("Descrizione", cmbAmbienteConfinante.SelectedValue)
            End If

            If cmbOrigineBtrx.SelectedIndex = 2 Then
                xmlEl.NewChild("Zona_Non_Climatizzata", cmbZonaNonClimatizzata.SelectedValue)
            Else
                xmlEl.NewChild("Valore", ReplaceComma(CStr(LoadNum(txtBtrx.Text))))
            End If
            xmlEl.NewChild("btrx", ReplaceComma(CStr(LoadNum(txtbtrxProspetto.Text))))

            xmlElemento.NewChild("Invernale", "")
            xmlElemento.NewChild("Estivo", "")
        End If

        'la giacitura del figlio deve essere quella del padre
        If livello = 0 Then
            ' This runs on the element just rewritten. Since it is level 0,
            ' SelezionaGiacituradalPadre evaluates it directly, and the result goes to the
            ' following level 1 siblings.
            Dim indice As Integer = SelezionaGiacituradalPadre(xmlElemento)
            cboGiacitura.SelectedIndex = indice
            ModificaGiacituraFigliNC(cboGiacitura.SelectedValue, indice, xmlElemento)
        End If

    End Function

    ''' <summary>
    ''' Walks back through the previous siblings to the first element with Livello 0 and gets its
    ''' giacitura index. With origin code 1 it looks up the structure by id in xmlStrutturePRJ:
    ''' codes 1 to 3 leave the loop and return the default 0, and code 5 returns 5 - 1 - 3 = 1. With
    ''' origin code 2 it returns the stored code minus 1. Any other case returns 0.
    ''' </summary>
    Public Function SelezionaGiacituradalPadre(ByVal xmlE As Chilkat.Xml) As Integer
        Dim codice As Integer
        Dim xmlEl = xmlE

        While Not xmlEl Is Nothing

            If XMLValueFromPath(xmlEl, "Livello") = 0 Then

                Dim xmlPadre As Chilkat.Xml
                Dim cod = LoadNum(XMLValueFromPath(xmlEl, "Origine_Dei_Dati|Codice"))

                If cod = 1 Then
                    Dim codComp = XMLValueFromPath(xmlEl, "Codice_Struttura")

                    xmlPadre = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", codComp)
                    codice = LoadNum(XMLValueFromPath(xmlPadre, "Dati_Componente|Giacitura|Codice")) - 1

                    If codice <= 2 Then
                        Exit While
                    Else
                        Return codice - 3
                    End If

                ElseIf cod = 2 Then
                    Return LoadNum(XMLValueFromPath(xmlEl, "Giacitura|Codice")) - 1
                Else
                    Exit While
                End If
            Else
                xmlEl = xmlEl.PreviousSibling
            End If
        End While
    End Function

    ''' <summary>
    ''' Walks forward through the next siblings while Livello is 1, which stops at the next level 0
    ''' element. Siblings with origin code 2 that have a Giacitura node get code indice + 1 and the
    ''' given description. Siblings with other origins are skipped.
    ''' </summary>
    Public Sub ModificaGiacituraFigliNC(ByVal giacitura As String, ByVal indice As Integer, ByVal xmlEl As Chilkat.Xml)
        Dim nextxmlEl As Chilkat.Xml
        nextxmlEl = xmlEl.NextSibling
        While Not nextxmlEl Is Nothing

            If CInt(LoadNum(XMLValueFromPath(nextxmlEl, "Livello"))) <> 1 Then
                Exit While
            End If

            If LoadNum(XMLValueFromPath(nextxmlEl, "Origine_Dei_Dati|Codice")) = 2 Then
                Dim xmlGiacituraUt = XMLPointerToPath(nextxmlEl, "Giacitura")

                If Not xmlGiacituraUt Is Nothing Then
                    xmlGiacituraUt.UpdateChildContent("Codice", indice + 1)
                    xmlGiacituraUt.UpdateChildContent("Descrizione", giacitura)
                End If
            End If
            nextxmlEl = nextxmlEl.NextSibling
        End While

    End Sub

    ''' <summary>
    ''' Nothing is written unless validation passes. SalvaXmlTVW runs before the element is rebuilt,
    ''' then the data are marked as saved and a confirmation message is shown.
    ''' </summary>
    Public Function Salva(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, TipoC As String) As Boolean
        Salva = False
        If Applica() Then
            SalvaXmlTVW(xn0, confTmp, TipoC)
            creaXMLambientiNonClimatizzati()
            bSaved = True
            Salva = True
            mVariabili.ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Function

    ''' <summary>
    ''' Returns True when ValidateField passes; otherwise execution reaches End Function and returns
    ''' the default False.
    ''' </summary>
    Public Function Applica() As Boolean
        If ValidateField() Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resets the controls to their defaults only; stored data are not reloaded.
    ''' </summary>
    Public Sub Azzera()
        inizializza()
    End Sub

    ''' <summary>
    ''' While bCarica is set, the loading steps do not mark the data as unsaved. Order: inizializza
    ''' fills the combos, CambiaTipoComponente sets the origin items for the type, GestioneForm lays
    ''' out the rows, the structure picker events are connected, and CaricaDati loads the stored
    ''' values.
    ''' </summary>
    Private Sub ucAmbientiNC_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        bCarica = True
        inizializza()
        CambiaTipoComponente()
        GestioneForm()

        AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaComp
        AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCompNC

        CaricaDati()

        bCarica = False
        ' Whatever the loading changed, the freshly loaded state counts as saved.
        bSaved = True

    End Sub


End Class
