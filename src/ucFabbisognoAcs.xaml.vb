' Edits a zone's domestic hot water demand and keeps it in the Chilkat Xml tree held by
' xmlElemento. On Loaded, the control fills both combos from global arrays, resets every field,
' then reads the Acqua_Calda_Sanitaria/Fabbisogno_ACS/Zona branch. The calculation-basis combo
' decides which grid rows are shown and whether Vw is typed by hand or computed. Salva runs
' Applica, which validates the form and recomputes Vw for the residential and non-residential
' bases, and then rebuilds the Zona node; Azzera clears both the fields and that node. Option
' Compare Text makes the string equality tests against SelectedValue case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Chilkat
Public Class ucFabbisognoAcs
    ''' <summary>
    ''' Parent node under which the Acqua_Calda_Sanitaria branch is read and written. It starts as
    ''' an empty Xml, so leggiFabbisogno finds no branch and the reset defaults stay unless the node
    ''' is replaced before Loaded fires.
    ''' </summary>
    Public xmlElemento As New Xml

    ''' <summary>
    ''' inizializza must run first so the combos already hold their items when leggiFabbisogno
    ''' applies the indexes read from the XML.
    ''' </summary>
    Private Sub ucFabbisognoAcs_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        inizializza()
        leggiFabbisogno()
    End Sub

    Private Sub cboACSCalcoloPer_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboACSCalcoloPer.SelectionChanged
        ' Grid rows 1–2 are shown only for index 0 and rows 3–4 only for index 1. Index 2 hides
        ' all four and is the only case that enables txtACSVw, because Applica overwrites Vw for
        ' bases 0 and 1.
        Select Case cboACSCalcoloPer.SelectedIndex
            Case 0 'residenziali
                grdCalcolo.RowDefinitions(1).Height = GridLength.Auto
                grdCalcolo.RowDefinitions(2).Height = GridLength.Auto
                grdCalcolo.RowDefinitions(3).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(4).Height = New GridLength(0)
                txtACSVw.IsEnabled = False
            Case 1 'non residenziali
                grdCalcolo.RowDefinitions(1).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(2).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(3).Height = GridLength.Auto
                grdCalcolo.RowDefinitions(4).Height = GridLength.Auto
                txtACSVw.IsEnabled = False
            Case 2
                grdCalcolo.RowDefinitions(1).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(2).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(3).Height = New GridLength(0)
                grdCalcolo.RowDefinitions(4).Height = New GridLength(0)
                txtACSVw.IsEnabled = True
        End Select
    End Sub

    Private Sub cboACSTipoAttivita_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboACSTipoAttivita.SelectionChanged
        ' Any index not listed, including -1 after resetta, leaves the previous label text in
        ' place.
        Select Case cboACSTipoAttivita.SelectedIndex
            Case 0, 1, 2, 3, 4, 14 ' hotel, ct, adr/meeting, ospedali/case di cura, ospizi, servizi residenziali altro
                labUnitAttivita.Content = "Unità di misura: (Numeri di letti)"
            Case 5 'scuole
                labUnitAttivita.Content = "Unità di misura: (Numeri di allievi)"
            Case 6 'asilo/ludoteca
                labUnitAttivita.Content = "Unità di misura: (Numeri di bambini)"
            Case 7, 8 'stadio/piscina
                labUnitAttivita.Content = "Unità di misura: (Per doccia installata)"
            Case 9, 11 'ipermercati/mercati
                labUnitAttivita.Content = "Unità di misura: (Sup. netta climatizzata)"
            Case 10, 16 'negozi al dettaglio, ristoranti analitici
                labUnitAttivita.Content = "Unità di misura: (-)"
            Case 12, 13
                labUnitAttivita.Content = "Unità di misura: (Numero di coperti)"
            Case 15 'discoteche/sale ballo
                labUnitAttivita.Content = "Unità di misura: (Numero di ospiti)"

        End Select
    End Sub

    ''' <summary>
    ''' Opens a dialog on a fixed prospect file name. On OK, the returned ValoreP is parsed as a
    ''' number and used directly as the zero-based activity index.
    ''' </summary>
    Private Sub btnFindAttivita_Click(sender As Object, e As RoutedEventArgs) Handles btnFindAttivita.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-2_Prospetto_31.htm"
        frm.dimensionaFrm()
        If frm.ShowDialog Then
            cboACSTipoAttivita.SelectedIndex = CInt(LoadNum(frm.ValoreP))
        End If
    End Sub

    Private Sub chkRecuperoDocce_Checked(sender As Object, e As RoutedEventArgs) Handles chkRecuperoDocce.Checked
        ' Shows the recovery inputs. ValidateForm checks them only while this box is checked.
        grdRecupero.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub chkRecuperoDocce_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRecuperoDocce.Unchecked
        ' Collapsed, not Hidden, so the recovery grid also gives up its layout space.
        grdRecupero.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub btnUpdtEffScambiatore_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdtEffScambiatore.Click
        ' Writes a fixed default efficiency, with a comma as the decimal separator, into txte.
        txte.Text = "0,3"
    End Sub


#Region "lista sezioni"

#Region "acqua calda sanitaria"
    ''' <summary>
    ''' Text-input filter that is public and has no Handles clause, so it is meant to be attached to
    ''' text boxes from outside this code. Digits pass through, a '.' or ',' is replaced at the
    ''' selection by separatoreDecimale, and every other character is swallowed.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) = True Then
            e.Handled = False

        ElseIf (e.Text = "." Or e.Text = ",") Then
            Dim txb As TextBox = CType(sender, TextBox)
            txb.SelectedText = separatoreDecimale
            ' After SelectedText is assigned, the inserted text is left selected, so moving the
            ' caret to the selection's end places it after the separator and collapses the
            ' selection.
            txb.CaretIndex = txb.SelectionStart + txb.SelectionLength
            e.Handled = True

        Else
            e.Handled = True
        End If
    End Sub

    Private Sub inizializza()
        popolaCombo()
        resetta()
    End Sub
    ''' <summary>
    ''' Default state is manual entry with no activity, one unit, empty numeric texts and recovery
    ''' turned off.
    ''' </summary>
    Private Sub resetta()
        txtDescrizioneZVw.Text = ""
        ' Setting index 2 raises cboACSCalcoloPer_SelectionChanged, which hides rows 1–4 and
        ' enables txtACSVw.
        cboACSCalcoloPer.SelectedIndex = 2
        cboACSTipoAttivita.SelectedIndex = -1
        txtNumUnita.Value = 1
        txtACSSu.Text = ""
        txtACSNumLetti.Text = ""
        txtACSVw.Text = ""
        chkRecuperoDocce.IsChecked = False
        txte.Text = ""
        txtNrec.Value = 0
        txtNd.Value = 0
        txtNv.Value = 0
    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated calls from duplicating items. Array order defines the combo
    ''' index, and the XML stores that index plus one as Codice.
    ''' </summary>
    Private Sub popolaCombo()
        cboACSCalcoloPer.Items.Clear()
        cboACSTipoAttivita.Items.Clear()
        For j As Integer = 0 To gArrayACSCalcoloVwPer.Count - 1
            cboACSCalcoloPer.Items.Add(gArrayACSCalcoloVwPer(j))
        Next
        For j As Integer = 0 To gArrayACSTipoAttivitaVw.Count - 1
            cboACSTipoAttivita.Items.Add(gArrayACSTipoAttivitaVw(j))
        Next
    End Sub

    ''' <summary>
    ''' Walks Acqua_Calda_Sanitaria, then Fabbisogno_ACS, then Zona, and stops quietly at the first
    ''' missing node, leaving whatever resetta put in the fields.
    ''' </summary>
    Private Sub leggiFabbisogno()
        If xmlElemento Is Nothing Then Exit Sub



        Dim a As Xml = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")
        Dim b As Xml
        If a IsNot Nothing Then
            a = a.GetChildWithTag("Fabbisogno_ACS")

            If a IsNot Nothing Then
                b = a.GetChildWithTag("Zona")

                If b IsNot Nothing Then
                    txtDescrizioneZVw.Text = b.GetChildContent("Descrizione_Zona")
                    a = b.GetChildWithTag("Origine_Dei_Dati")

                    ' Codice is one-based in the XML, so Codice 1 selects index 0 (residential)
                    ' and Codice 3 selects index 2 (manual).
                    If a IsNot Nothing Then cboACSCalcoloPer.SelectedIndex = CType(LoadNum(a.GetChildContent("Codice")) - 1, Integer)

                    a = b.GetChildWithTag("Tipo_Attivita")

                    If a IsNot Nothing Then cboACSTipoAttivita.SelectedIndex = CType(LoadNum(a.GetChildContent("Codice")) - 1, Integer)

                    ' Numero_Unita is truncated to an Integer for the spinner, while the text
                    ' fields below get two fixed decimals.
                    txtNumUnita.Value = CType(LoadNum(b.GetChildContent("Numero_Unita")), Integer)
                    ' "F02" gives two decimals without group separators in the current culture, so
                    ' 1234.5 is shown without a thousands separator.
                    txtACSSu.Text = LoadNum(b.GetChildContent("Superficie_Utile")).ToString("F02")
                    txtACSNumLetti.Text = LoadNum(b.GetChildContent("Numero_Di_Letti")).ToString("F02")
                    ' Vw is read through XMLValueFromPath, not GetChildContent like its sibling
                    ' values.
                    txtACSVw.Text = LoadNum(XMLValueFromPath(b, "Vw")).ToString("F02")
                    a = b.GetChildWithTag("Recupero_Da_Docce")
                    If a IsNot Nothing Then
                        chkRecuperoDocce.IsChecked = LoadBool(a.GetChildContent("Presente"))
                        ' Efficiency uses "N02", so 0.3 shows as 0.30 with the culture's decimal
                        ' separator.
                        txte.Text = LoadNum(a.GetChildContent("Efficienza")).ToString("N02")
                        txtNrec.Value = CType(LoadNum(a.GetChildContent("Numero_Docce_ConRecupero")), Integer)
                        txtNd.Value = CType(LoadNum(a.GetChildContent("Numero_Docce_Totali")), Integer)
                        txtNv.Value = CType(LoadNum(a.GetChildContent("Numero_Vasche")), Integer)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the zone data from the current fields. A missing Acqua_Calda_Sanitaria is created,
    ''' and an existing one with no children is retagged; in both cases CreaXMLGeneraleACS scaffolds
    ''' it. If Fabbisogno_ACS still cannot be found, a message is shown and nothing is written.
    ''' </summary>
    Private Sub SalvaXMLFabbisogno()
        If xmlElemento IsNot Nothing Then

            'genro XML
            Dim xmlTemp As Xml = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")
            If xmlTemp Is Nothing Then
                xmlTemp = xmlElemento.NewChild("Acqua_Calda_Sanitaria", "")
                CreaXMLGeneraleACS(xmlTemp)
            ElseIf xmlTemp.NumChildren = 0 Then
                xmlTemp.Tag = "Acqua_Calda_Sanitaria"
                CreaXMLGeneraleACS(xmlTemp)
            End If
            Dim xmlTemp2 As Xml
            xmlTemp2 = XMLPointerToPath(xmlTemp, "Fabbisogno_ACS")

            If xmlTemp2 Is Nothing Then
                MsgBox("errore percorso xml non trovato")
                Exit Sub
            End If
            ' Only the first child of Fabbisogno_ACS is reused, whatever its tag. Its children are
            ' wiped so it is rewritten from scratch, and any later siblings are left untouched.
            Dim xmlTemp3 As Xml = xmlTemp2.FirstChild
            If xmlTemp3 Is Nothing Then
                xmlTemp3 = xmlTemp2.NewChild("Zona", "")
            Else
                xmlTemp3.RemoveAllChildren()
            End If

            xmlTemp3.NewChild("Descrizione_Zona", txtDescrizioneZVw.Text)
            Dim xmlTemp4 As Xml
            xmlTemp4 = xmlTemp3.NewChild("Origine_Dei_Dati", "")
            ' Stores index + 1 to match the - 1 applied in leggiFabbisogno. An unselected combo
            ' (-1) is written as 0.
            xmlTemp4.NewChild("Codice", cboACSCalcoloPer.SelectedIndex + 1)
            xmlTemp4.NewChild("Descrizione", cboACSCalcoloPer.SelectedValue)
            xmlTemp4 = xmlTemp3.NewChild("Tipo_Attivita", "")
            xmlTemp4.NewChild("Codice", cboACSTipoAttivita.SelectedIndex + 1)
            xmlTemp4.NewChild("Descrizione", cboACSTipoAttivita.SelectedValue)
            xmlTemp3.NewChild("Numero_Di_Letti", ReplaceComma(txtACSNumLetti.Text))
            xmlTemp3.NewChild("Numero_Unita", ReplaceComma(txtNumUnita.Text))
            xmlTemp3.NewChild("Superficie_Utile", ReplaceComma(txtACSSu.Text))
            ' Vw goes through LoadNum before ReplaceComma, so a number is stored rather than the
            ' raw field text.
            xmlTemp3.NewChild("Vw", ReplaceComma(LoadNum(txtACSVw.Text)))
            xmlTemp4 = xmlTemp3.NewChild("Recupero_Da_Docce", "")
            ' Written as the literal "True" or "False", which leggiFabbisogno reads back with
            ' LoadBool.
            xmlTemp4.NewChild("Presente", IIf(chkRecuperoDocce.IsChecked.Value, "True", "False"))

            xmlTemp4.NewChild("Efficienza", ReplaceComma(txte.Text))
            xmlTemp4.NewChild("Numero_Docce_ConRecupero", ReplaceComma(txtNrec.Text))
            xmlTemp4.NewChild("Numero_Docce_Totali", ReplaceComma(txtNd.Text))
            xmlTemp4.NewChild("Numero_Vasche", ReplaceComma(txtNv.Text))
        End If
    End Sub
    ''' <summary>
    ''' Clears every earlier highlight, then runs all checks without stopping at the first failure.
    ''' Each failure adds a ucMsg error and a salmon highlight, and the function returns True only
    ''' when nothing was flagged.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim isnotvalid As Boolean = False
        Dim controlSingle As Single
        ucMsg.CancellaMessaggi()

        txtDescrizioneZVw.Background = Brushes.White
        txtACSNumLetti.Background = Brushes.White
        txtACSVw.Background = Brushes.White
        txtACSSu.Background = Brushes.White
        txtNumUnita.Background = Brushes.White
        ' RGB 172,172,172 at thickness 1 restores the normal combo border after an earlier error
        ' set it to salmon at thickness 4.
        cboACSCalcoloPer.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboACSCalcoloPer.BorderThickness = New Thickness(1)
        cboACSTipoAttivita.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboACSTipoAttivita.BorderThickness = New Thickness(1)
        txte.Background = Brushes.White
        txtNrec.Background = Brushes.White
        txtNd.Background = Brushes.White


        If txtDescrizioneZVw.Text = "" Then
            ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire una descrizione!")
            txtDescrizioneZVw.Background = Brushes.Salmon
            isnotvalid = True
        End If
        'unità riferimento
        controlSingle = LoadNum(txtACSNumLetti.Text)
        ' These checks match SelectedValue against literal texts, so they depend on the strings in
        ' gArrayACSCalcoloVwPer. For non-residential entries the unit count must lie in (0,
        ' 999999]: 0 is reported as missing, and 1000000 as out of range.
        If cboACSCalcoloPer.SelectedValue = "Edifici a destinazione diversa dalle abitazioni" Then
            'non residenziali
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore per l'unità di misura !")
                txtACSNumLetti.Background = Brushes.Salmon
                isnotvalid = True
            ElseIf controlSingle < 0 Or controlSingle > 999999 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore corretto per l'unità di misura !")
                txtACSNumLetti.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If
        controlSingle = LoadNum(txtACSVw.Text)
        ' Manual Vw must lie in (0, 9999999].
        If cboACSCalcoloPer.SelectedValue = "Inserimento manuale" Then
            'manuale
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore per il volume di acqua richiesta in l/G!")
                txtACSVw.Background = Brushes.Salmon
                isnotvalid = True
            ElseIf controlSingle < 0 Or controlSingle > 9999999 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore valido per il volume di acqua richiesta in l/G!")
                txtACSVw.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If

        controlSingle = LoadNum(txtACSSu.Text)
        ' Residential useful surface must lie in (0, 99999].
        If cboACSCalcoloPer.SelectedValue = "Edifici destinati ad abitazioni" Then
            'residenziali
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore per la superficie utile!")
                txtACSSu.Background = Brushes.Salmon
                isnotvalid = True
            ElseIf controlSingle < 0 Or controlSingle > 99999 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore corretto per la superficie utile!")
                txtACSSu.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If

        ' An empty spinner reads as 0 through GetValueOrDefault and is therefore reported as a
        ' missing unit count.
        controlSingle = txtNumUnita.Value.GetValueOrDefault()
        If cboACSCalcoloPer.SelectedValue = "Edifici destinati ad abitazioni" Then
            'residenziali
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore per il numero di unità immobiliari!")
                txtNumUnita.Background = Brushes.Salmon
                isnotvalid = True
            ElseIf controlSingle < 0 Or controlSingle > 99999 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore valido per il numero di unità immobiliari!")
                txtNumUnita.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If


        ' No calculation basis chosen. Because SelectedValue is then empty, none of the
        ' basis-specific checks above applied.
        If cboACSCalcoloPer.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Indicare l'origine dei dati per il calcolo!")
            cboACSCalcoloPer.BorderBrush = Brushes.Salmon
            cboACSCalcoloPer.BorderThickness = New Thickness(4)
            isnotvalid = True
        End If

        ' An activity type is required only for the non-residential basis, because CalcoloVolume
        ' uses it only there.
        If cboACSCalcoloPer.SelectedValue = "Edifici a destinazione diversa dalle abitazioni" Then
            If cboACSTipoAttivita.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Indicare il tipo di attività!")
                cboACSTipoAttivita.BorderBrush = Brushes.Salmon
                cboACSTipoAttivita.BorderThickness = New Thickness(4)
                isnotvalid = True
            End If
        End If

        ' With recovery on, efficiency must lie in (0, 1]: 0,3 passes, while 1,2 and 0 fail.
        controlSingle = LoadNum(txte.Text)
        If chkRecuperoDocce.IsChecked Then
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore per l'efficienza media annuale dello scambiatore!")
                txte.Background = Brushes.Salmon
                isnotvalid = True
            ElseIf controlSingle < 0 Or controlSingle > 1 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire un valore valido per l'efficienza media annuale dello scambiatore!")
                txte.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If

        ' Both shower counts must be non-zero when recovery is on. An empty spinner counts as 0
        ' here as well.
        controlSingle = txtNrec.Value.GetValueOrDefault()
        If chkRecuperoDocce.IsChecked Then
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire il numero di erogatori doccia con recupero!")
                txtNrec.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If
        controlSingle = txtNd.Value.GetValueOrDefault()
        If chkRecuperoDocce.IsChecked Then
            If controlSingle = 0 Then
                ucMsg.NuovoMessaggio(TipoMessaggio.Errore, "Inserire il numero di erogatori doccia totali!")
                txtNd.Background = Brushes.Salmon
                isnotvalid = True
            End If
        End If

        'N_rec > N_d -> err.
        If Not (isnotvalid) Then
            ' This runs only when shower recovery is checked. It is reached only if every other
            ' check passed, and it reports through a MsgBox rather than ucMsg.
            If chkRecuperoDocce.IsChecked = True AndAlso txtNrec.Value > txtNd.Value Then
                ' By this point both counts hold non-zero values, because an empty spinner would
                ' have set isnotvalid above. For example, Nrec 5 with Nd 3 is rejected.
                MsgBox("Attenzione! Il numero di docce con recupero non può essere maggiore del numero di docce totali.", MsgBoxStyle.Critical)
                isnotvalid = True
            End If
        End If

        Return Not (isnotvalid)
    End Function
    ''' <summary>
    ''' Basis 0 multiplies the per-unit residential volume for surface SuNu by numU. Basis 1 takes
    ''' the volume from the activity index and quantity SuNu. Any other basis leaves Vrg at its
    ''' default of 0.
    ''' </summary>
    Function CalcoloVolume(CalcoloPer As Integer, SuNu As Single, numU As Integer, TipoAttivita As Integer) As Single
        Dim SuR As Single
        Dim Vrg As Single

        Select Case CalcoloPer
            Case 0
                SuR = SuNu
                Vrg = volumeAcquaRichiestoPerResidenziali(SuR) * numU

            Case 1
                SuR = SuNu

                Vrg = volumeAcquaRichiestoNonResidenziali(TipoAttivita, SuR)

        End Select
        CalcoloVolume = Vrg

    End Function
#End Region

    ''' <summary>
    ''' The XML is written only after Applica has validated the form and refreshed Vw, so the stored
    ''' Vw matches the inputs.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLFabbisogno()

            ucMsg.NuovoMessaggio(TipoMessaggio.Conferma, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' Basis 0 passes the surface and the unit count. Basis 1 passes the unit quantity from
    ''' txtACSNumLetti with numU fixed at 1. Basis 2 keeps the typed Vw. The result is written back
    ''' with two decimals, and SalvaXMLFabbisogno later parses it with LoadNum.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim esito As Boolean = False

        If ValidateForm() Then 'ok form valido
            Select Case cboACSCalcoloPer.SelectedIndex
                Case 0
                    txtACSVw.Text = CalcoloVolume(cboACSCalcoloPer.SelectedIndex, LoadNum(txtACSSu.Text), txtNumUnita.Value, cboACSTipoAttivita.SelectedIndex).ToString("F02")
                Case 1
                    txtACSVw.Text = CalcoloVolume(cboACSCalcoloPer.SelectedIndex, LoadNum(txtACSNumLetti.Text), 1, cboACSTipoAttivita.SelectedIndex).ToString("F02")
                Case 2
            End Select

            esito = True
        End If

        Return esito
    End Function
    ''' <summary>
    ''' Resets the fields, then empties the Zona node while keeping the node itself.
    ''' </summary>
    Public Function Azzera() As Boolean
        'resetto graficamente
        resetta()
        'resetto l'xml
        If xmlElemento IsNot Nothing Then
            ' Unlike SalvaXMLFabbisogno, which reuses the first child of Fabbisogno_ACS, this
            ' looks up a child tagged Zona through a '|'-separated path.
            Dim xmlTemp As Xml = XMLPointerToPath(xmlElemento, "Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona")
            If xmlTemp IsNot Nothing Then xmlTemp.RemoveAllChildren()
        End If
    End Function

#End Region

End Class
