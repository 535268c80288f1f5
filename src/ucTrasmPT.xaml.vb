' Edits one entry held in a Chilkat.Xml element inside a WPF user control. On Loaded, the controls
' are reset to defaults, then filled from xmlElemento while bCarica is set, so the change handlers
' do not mark the form as modified. After that, any edit clears bSaved. Salva runs Applica, which
' runs ValidateForm and then CalcolaPontetermico, and only if validation passes does it call
' SalvaXmlTVW and then CreaXMLPontiTermici to append child nodes to xmlElemento. The visibility of
' grid row 0, set from the Ambiente_confinante code, decides whether Esposizione is required and
' written. Option Compare Text makes every string comparison here case-insensitive, so content
' "true" also matches "True".
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ucTrasmPT
    Inherits UserControl

    ''' <summary>
    ''' Element both read by CaricaDati and GetConfinante and written by CreaXMLPontiTermici. When
    ''' it is Nothing, loading leaves the defaults from inizializza in place and GetConfinante
    ''' returns -1.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' Only the value "0" enables cboEsposizione in popolaComboBox.
    ''' </summary>
    Public livello As String
    ''' <summary>
    ''' True while there are no unsaved edits. It is set back to True after Loaded and after a
    ''' successful Salva.
    ''' </summary>
    Public bSaved As Boolean = True
    ''' <summary>
    ''' Value written to Trasmittanza_Termica. It equals the entered value rounded to three
    ''' decimals, halved when chkPTCondiviso is checked.
    ''' </summary>
    Dim TrasmittanzaEffettiva As Single
    ''' <summary>
    ''' Raised while Loaded resets and fills the controls, so their Changed, Checked and Unchecked
    ''' handlers leave bSaved alone.
    ''' </summary>
    Private bCarica As Boolean
    Private bInizializzato As Boolean

    Private Sub ucTrasmissionePT_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Set before inizializza because resetting text boxes and check boxes fires their
        ' handlers.
        bCarica = True
        inizializza()
        ' ucAmbientiNC and ucAmbientiAdiacenti re-add the same instance on every reset, which
        ' raises Loaded again; the handlers are attached only the first time.
        If Not bInizializzato Then
            AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaCodPT
            AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCodPT
            bInizializzato = True
        End If

        ' Runs after inizializza, so when Esposizione or Origine_Dati_Struttura is absent the
        ' combo keeps the choice made by popolaComboBox.
        CaricaDati()
        bCarica = False
        bSaved = True
    End Sub

    Private Sub cboEsposizione_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEsposizione.SelectionChanged
        If Not bCarica Then bSaved = False
    End Sub
    Private Sub cboOrigineDatiStruttura_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineDatiStruttura.SelectionChanged
        If Not bCarica Then bSaved = False
        ' Index 0 shows grid row 2 and locks description and value, which CaricaDatiStrutturaPT
        ' then fills from the archive. Index 1 hides row 2 and allows manual entry.
        Select Case cboOrigineDatiStruttura.SelectedIndex
            Case 0
                grdDati.RowDefinitions(2).Height = GridLength.Auto
                txtDescrizione.IsEnabled = False
                txtTrasmittanza.IsEnabled = False
            Case 1
                grdDati.RowDefinitions(2).Height = New GridLength(0)
                txtDescrizione.IsEnabled = True
                ' Clearing the code means CreaXMLPontiTermici writes an empty Codice_Struttura,
                ' and no stale code is kept for manual data.
                txtCodiceStruttura.txtBoxCodice.Text = Nothing
                txtTrasmittanza.IsEnabled = True
        End Select
    End Sub

    Private Sub txtDescrizione_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtDescrizione.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtFormula_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtFormula.LostFocus
        ' Recomputes the length each time the formula box loses focus. ValidateForm repeats this
        ' step before it checks the length.
        txtLunghezza.Text = CalcoloFormula(txtFormula.Text)
    End Sub

    Private Sub txtFormula_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFormula.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtTrasmittanza_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtTrasmittanza.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkHT_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHT.Checked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkHT_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHT.Unchecked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkPTCondiviso_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkPTCondiviso.Checked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkPTCondiviso_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkPTCondiviso.Unchecked
        If Not bCarica Then bSaved = False
    End Sub

    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        ' Digits pass through. A typed '.' or ',' is entered as separatoreDecimale at the caret.
        If Char.IsNumber(e.Text, 0) Then
            ' Only the first character of the composed text is tested.
            e.Handled = False
        Else
            If e.Text = "." Or e.Text = "," Then
                Dim txtTmp As TextBox
                txtTmp = DirectCast(sender, TextBox)
                txtTmp.SelectedText = separatoreDecimale
                ' Assigning SelectedText replaces the selection and leaves the inserted separator
                ' selected, so the caret is moved past it. The original character is then
                ' suppressed.
                txtTmp.CaretIndex = txtTmp.SelectionStart + txtTmp.SelectionLength
                e.Handled = True
            Else
                ' Every other character is swallowed, including a minus sign.
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub inizializza()
        ' Read once here. The confinante value 4 hides grid row 6 below.
        Dim confinante As Integer = GetConfinante()
        popolaComboBox()

        txtCodiceStruttura.txtBoxCodice.Text = ""
        txtDescrizione.Text = ""
        txtFormula.Text = ""
        ' Formatting uses the current culture, so the separator follows the user's settings.
        txtLunghezza.Text = 0.ToString("N02")
        txtTrasmittanza.Text = 0.ToString("N02")
        chkHT.IsChecked = True
        chkPTCondiviso.IsChecked = False


        If confinante = 4 Then
            grdDati.RowDefinitions(6).Height = New GridLength(0)
        Else
            grdDati.RowDefinitions(6).Height = GridLength.Auto
        End If
    End Sub

    ''' <summary>
    ''' Combo contents and the visibility of row 0 depend on the confinante code. For 2, 3 and 4 the
    ''' row is hidden and cboEsposizione is emptied. Any other value, including -1 when no element
    ''' is set, fills the combo from garrayEsposizioneElemento.
    ''' </summary>
    Private Sub popolaComboBox()
        Dim confinante As Integer = GetConfinante()

        If confinante <> 3 Then
            ' Set to Auto first and then overridden for 2 and 4, so the net effect is a visible
            ' row for every code except 2, 3 and 4.
            grdDati.RowDefinitions(0).Height = GridLength.Auto
            If confinante = 2 Or confinante = 4 Then
                grdDati.RowDefinitions(0).Height = New GridLength(0)
                cboEsposizione.Items.Clear()
                cboEsposizione.SelectedIndex = -1
            Else
                With Me.cboEsposizione
                    .Items.Clear()
                    For idx As Integer = 0 To UBound(garrayEsposizioneElemento)
                        .Items.Add(garrayEsposizioneElemento(idx))
                    Next idx
                    If livello = "0" Then
                        .IsEnabled = True
                    Else
                        .IsEnabled = False
                    End If
                End With
            End If
        Else
            grdDati.RowDefinitions(0).Height = New GridLength(0)
            cboEsposizione.Items.Clear()
            cboEsposizione.SelectedIndex = -1
        End If

        With cboOrigineDatiStruttura
            .Items.Clear()
            For idx As Integer = 0 To UBound(gArrayOrigineDatiPonteTermico)
                .Items.Add(gArrayOrigineDatiPonteTermico(idx))
            Next idx
            ' Selecting index 0 raises SelectionChanged, which applies the archive-code layout
            ' until CaricaDati picks another origin.
            .SelectedIndex = 0
        End With
    End Sub

    Private Function GetConfinante() As Integer
        ' Stays -1 when the element or its Ambiente_confinante child is missing.
        Dim confinante As Integer = -1
        Dim xconfinante As Chilkat.Xml

        If Not xmlElemento Is Nothing Then
            xconfinante = xmlElemento.GetChildWithTag("Ambiente_confinante")
            If Not xconfinante Is Nothing Then
                confinante = LoadNum(xconfinante.GetChildContent("Codice"))
            End If
        End If
        Return confinante
    End Function

    Private Sub CaricaCodPT()
        txtCodiceStruttura.CaricaComponentiPT()
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub CaricaDatiCodPT()
        CaricaDatiStrutturaPT(txtCodiceStruttura.txtBoxCodice.Text)
        If Not bCarica Then bSaved = False
    End Sub
    ''' <summary>
    ''' Returns False for an empty code or for a code not found under Ponti_Termici. The lookup uses
    ''' the upper-cased code, while the description is fetched with the code as typed. On success it
    ''' overwrites description and value, formatted with three decimals.
    ''' </summary>
    Private Function CaricaDatiStrutturaPT(ByVal idStruttura As String) As Boolean
        Dim trovato As Boolean
        Dim xComponente As Chilkat.Xml = Nothing
        Dim trasmittanza As Single
        Dim descrizione As String

        If idStruttura = "" Then
            CaricaDatiStrutturaPT = False
            Exit Function
        End If

        trovato = VerificaCodiceEsistente(UCase(idStruttura), xComponente, "Ponti_Termici")
        If trovato = False Then
            CaricaDatiStrutturaPT = False
            Exit Function
        End If

        trasmittanza = LoadNum(XMLValueFromPath(xComponente, "Dati_Componente|Trasmittanza_Termica"))
        descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)

        txtDescrizione.Text = descrizione
        txtTrasmittanza.Text = trasmittanza.ToString("N03")

        CaricaDatiStrutturaPT = True
    End Function
    Public Sub CaricaDati()

        Dim xchild As Chilkat.Xml

        If Not xmlElemento Is Nothing Then

            xchild = xmlElemento.GetChildWithTag("Esposizione")
            If Not xchild Is Nothing Then
                ' Codice is stored one-based, matching CreaXMLPontiTermici. For example, Codice 3
                ' selects index 2.
                cboEsposizione.SelectedIndex = LoadNum(xchild.GetChildContent("Codice")) - 1
            End If

            xchild = xmlElemento.GetChildWithTag("Origine_Dati_Struttura")
            If Not xchild Is Nothing Then
                ' Items are plain strings, so setting SelectedValue picks the item whose text
                ' equals the stored Descrizione.
                cboOrigineDatiStruttura.SelectedValue = xchild.GetChildContent("Descrizione")
            End If

            txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")
            txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")
            txtFormula.Text = LoadSeparatoreDecimale(XMLValueFromPath(xmlElemento, "Formula"))
            txtLunghezza.Text = LoadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")
            ' Valore_Reale holds the value as entered, while Trasmittanza_Termica may be halved.
            ' For example, an entered 0.5 marked as shared is saved as 0.5 and 0.25, and reloading
            ' shows 0.500. Elements without Valore_Reale fall back to the stored value.
            If (xmlElemento.FindChild("Valore_Reale") IsNot Nothing) Then
                txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Valore_Reale")), "0.000")
            Else
                txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Trasmittanza_Termica")), "0.000")
            End If

            TrasmittanzaEffettiva = LoadNum(xmlElemento.GetChildContent("Trasmittanza_Termica"))

            If xmlElemento.GetChildContent("Ht") = "True" Then
                chkHT.IsChecked = True
            Else
                chkHT.IsChecked = False
            End If

            If xmlElemento.GetChildContent("Ponte_Termico_Condiviso") = "True" Then
                chkPTCondiviso.IsChecked = True
            Else
                chkPTCondiviso.IsChecked = False
            End If

            xchild = Nothing
        End If
    End Sub

    Public Sub CalcolaPontetermico()

        If chkPTCondiviso.IsChecked Then
            ' Example: a text of 0.5 with the shared box checked gives 0.25. Unchecked, it stays
            ' 0.5.
            TrasmittanzaEffettiva = Math.Round((LoadNum(txtTrasmittanza.Text) / 2), 3)
        Else
            TrasmittanzaEffettiva = Math.Round(LoadNum(txtTrasmittanza.Text), 3)
        End If
    End Sub
    ''' <summary>
    ''' Appends the current control values as new children of xmlElemento. Riscaldamento and
    ''' Raffrescamento are read from the element first and become factors of 1 or 0 for the lengths
    ''' written under Valore.
    ''' </summary>
    Public Sub CreaXMLPontiTermici()

        Dim Riscaldamento,
            Raffrescamento,
            CodEsposizione As Integer

        Dim xValore,
            xchild As Chilkat.Xml

        Riscaldamento = IIf(XMLValueFromPath(xmlElemento, "Riscaldamento") = "True", 1, 0)
        Raffrescamento = IIf(XMLValueFromPath(xmlElemento, "Raffrescamento") = "True", 1, 0)

        ' Same condition ValidateForm uses, so Esposizione is written only when it was also
        ' required.
        If grdDati.RowDefinitions(0).Height = GridLength.Auto Then
            'Esposizione
            xchild = xmlElemento.NewChild("Esposizione", "")
            ' Stores the one-based code that CaricaDati turns back into an index.
            xchild.NewChild("Codice", cboEsposizione.SelectedIndex + 1)
            xchild.NewChild("Descrizione", cboEsposizione.Text)
            xchild.NewChild("Acronimo", ConvertiEsposizioneDaDescrizione(cboEsposizione.SelectedValue, CodEsposizione))
        End If
        'Origine dati struttura
        xchild = xmlElemento.NewChild("Origine_Dati_Struttura", "")
        xchild.NewChild("Codice", cboOrigineDatiStruttura.SelectedIndex + 1)
        xchild.NewChild("Descrizione", cboOrigineDatiStruttura.Text)
        xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)
        xmlElemento.NewChild("Descrizione", txtDescrizione.Text)
        xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtFormula.Text))
        xmlElemento.NewChild("Unita_Misura", "m")
        xmlElemento.NewChild("Risultato", ReplaceComma(txtLunghezza.Text))
        'Valore
        xValore = xmlElemento.NewChild("Valore", "")
        ' Example: a length of 12.50 with Riscaldamento True and Raffrescamento absent writes 12.5
        ' and 0.
        xValore.NewChild("Riscaldamento", ReplaceComma(LoadNum(txtLunghezza.Text) * Riscaldamento))
        xValore.NewChild("Raffrescamento", ReplaceComma(LoadNum(txtLunghezza.Text) * Raffrescamento))

        xmlElemento.NewChild("Ponte_Termico_Condiviso", IIf(chkPTCondiviso.IsChecked, "True", "False"))
        ' The unhalved value, kept so reloading can show what the user typed.
        xmlElemento.NewChild("Valore_Reale", ReplaceComma(txtTrasmittanza.Text))

        ' Recomputed here so Trasmittanza_Termica matches the current text and check box even if
        ' Applica was not run first.
        CalcolaPontetermico()

        xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(TrasmittanzaEffettiva))
        xmlElemento.NewChild("Ht", IIf(chkHT.IsChecked, "True", "False"))
    End Sub
    ''' <summary>
    ''' Clears old messages and highlights, then checks every field without stopping at the first
    ''' error, so all problems are listed together. Returns True only when no check failed.
    ''' </summary>
    Public Function ValidateForm() As Boolean

        Dim Errore As Boolean = False
        Dim rvalue As Single
        Dim maxlun As Long = 9999999

        ucMsg.CancellaMessaggi()

        ' Neutral borders and backgrounds are restored first, so only the fields failing this run
        ' stay highlighted.
        cboEsposizione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboEsposizione.BorderThickness = New Thickness(1)
        txtDescrizione.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White
        txtLunghezza.Background = Brushes.White
        cboOrigineDatiStruttura.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDatiStruttura.BorderThickness = New Thickness(1)
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White

        txtFormula.Background = Brushes.White

        ' Esposizione is required only while its row is visible, that is, for confinante codes
        ' other than 2, 3 and 4.
        If grdDati.RowDefinitions(0).Height = GridLength.Auto Then
            If cboEsposizione.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per esposizione!")
                cboEsposizione.BorderBrush = Brushes.Salmon
                cboEsposizione.BorderThickness = New Thickness(4)
                Errore = True
            End If
        End If

        If txtDescrizione.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            Errore = True
        End If

        rvalue = LoadNum(txtTrasmittanza.Text)
        ' Accepts values from -99 to 99 inclusive. Text that LoadNum reads as zero passes.
        If rvalue < -99 Or rvalue > 99 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza!")
            txtTrasmittanza.Background = Brushes.Salmon
            Errore = True
        End If

        If Trim(txtFormula.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "La formula inserita non è valida!")
            txtFormula.Background = Brushes.Salmon
            Errore = True
        Else
            ' The length is recomputed from the formula before the range check below. The length
            ' saved next therefore always follows the formula text.
            txtLunghezza.Text = CalcoloFormula(txtFormula.Text)
        End If

        rvalue = LoadNum(txtLunghezza.Text)
        ' The length must be greater than zero and at most maxlun. For example, a formula giving 0
        ' is rejected.
        If rvalue <= 0 Or rvalue > maxlun Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la lunghezza!")
            txtLunghezza.Background = Brushes.Salmon
            Errore = True
        End If

        If cboOrigineDatiStruttura.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per origine dati!")
            cboOrigineDatiStruttura.BorderBrush = Brushes.Salmon
            cboOrigineDatiStruttura.BorderThickness = New Thickness(4)
            Errore = True
        End If


        ' For archive data the code must exist. On success this also overwrites description and
        ' value, after they were already checked above.
        If cboOrigineDatiStruttura.SelectedIndex = 0 Then
            Dim codice As String = txtCodiceStruttura.txtBoxCodice.Text
            If CaricaDatiStrutturaPT(codice) = False Then
                ucMsg.NuovoMessaggio(0, "Codice struttura ponte termico non valido!")
                txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon
                Errore = True
            End If
        End If

        Return (Not Errore)
    End Function

    ''' <summary>
    ''' Returns False and leaves the XML and bSaved unchanged when validation fails. Otherwise
    ''' SalvaXmlTVW runs before this control's own nodes are appended.
    ''' </summary>
    Public Function Salva(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, ByVal TipoC As String) As Boolean

        Salva = False

        If Applica() = True Then
            SalvaXmlTVW(xn0, confTmp, TipoC)
            CreaXMLPontiTermici()

            Salva = True
            bSaved = True
        End If
    End Function

    ''' <summary>
    ''' Validates and computes the effective value without writing XML. Success sets bSaved to False
    ''' because the accepted values are not yet stored.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False

        If ValidateForm() = True Then      'verifica la validità dei valori inseriti nei vari controlli
            CalcolaPontetermico()
            Applica = True
            bSaved = False
        End If
    End Function
    ''' <summary>
    ''' Resets the controls while bCarica is False, so their handlers also mark the form as
    ''' modified.
    ''' </summary>
    Public Sub Azzera()
        inizializza()
        bSaved = False
    End Sub

End Class
