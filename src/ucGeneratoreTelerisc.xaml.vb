' Edits one generator's substation data held in an Xml node: service, energy carrier, data origin,
' location, the Kss factor, mean fluid temperature and nominal power. On Loaded the combos are
' filled, the fields cleared, and, if the caller has set xmlGenera, filled from that node. The
' caller then calls Salva with a target node, which runs ValidateForm through Applica and writes
' children only when every check passes; Azzera clears the form for a new entry. xmlGenera and
' oldDesc carry state between loading and validation. Option Compare Text makes every string "="
' and "<>" in the file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Chilkat

Public Class ucGeneratoreTelerisc
    ''' <summary>
    ''' Node being edited, set by the caller before the control loads; when Nothing the form opens
    ''' empty, but ValidateForm still reads its guid whenever the description differs from oldDesc.
    ''' </summary>
    Public xmlGenera As Xml
    ''' <summary>
    ''' Description as loaded, so ValidateForm can skip the uniqueness lookup when the user has not
    ''' changed it.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' Combos are filled before resettaDati and caricaDati because both select items by index or by
    ''' item value, which needs the items to exist.
    ''' </summary>
    Private Sub ucGeneratoreTelerisc_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()

        If xmlGenera IsNot Nothing Then
            caricaDati()
        End If
    End Sub

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged

    End Sub


    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged

    End Sub

    ''' <summary>
    ''' Row 4 of grdDatiGenerali is shown only for the first origin ("Inserimento manuale") and
    ''' collapsed to zero height for the second; ValidateForm tests this row's height to decide
    ''' whether to check txtKss.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged

        Select Case cboOrigineDati.SelectedIndex
            Case 0
                grdDatiGenerali.RowDefinitions.Item(4).Height = GridLength.Auto
            Case 1
                grdDatiGenerali.RowDefinitions.Item(4).Height = New GridLength(0)
        End Select
    End Sub

    Private Sub cboUbicazioneSottostazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUbicazioneSottostazione.SelectionChanged

    End Sub

    Private Sub btnTempMediaFluido_Click(sender As Object, e As RoutedEventArgs) Handles btnTempMediaFluido.Click
        ' -----------------------------------
        '   richiamo al prospetto 33
        ' -----------------------------------

        Dim frmProsp1 As New frmProspettoNew
        ' Table file the dialog shows; the user picks a value from it.
        frmProsp1.NomeFile = "11300-4_Prospetto_33.htm"

        frmProsp1.dimensionaFrm()

        ' ShowDialog returns a nullable Boolean; only an explicit True copies the picked value, so
        ' closing or cancelling leaves the text box unchanged.
        Dim result As Nullable(Of Boolean) = frmProsp1.ShowDialog

        If result IsNot Nothing Then

            If result Then
                txtTempMediaFluido.Text = mGlobalFunctions.LoadNum(frmProsp1.ValoreP)
            End If
        End If
    End Sub

    '  Accetta solo valori numerici (su casella di testo WPF)
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)

        ' Only the first character of the composed text is tested; digits are let through to the
        ' box unchanged.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
            Return
        End If

        ' A typed "." or "," is entered as common.separatoreDecimale at the caret.
        If e.Text = "." Or e.Text = "," Then
            Dim tb As TextBox = sender
            tb.SelectedText = common.separatoreDecimale
            ' Assigning SelectedText replaces the selection with the separator, and the caret is
            ' then moved to the end of the inserted text so typing continues after it.
            tb.CaretIndex = tb.SelectionStart + tb.SelectionLength
            ' Marking the event handled stops the original "." or "," being inserted as well.
            e.Handled = True
            Return
        End If

        ' Every other character is refused, so a minus sign, letters or spaces cannot be typed.
        e.Handled = True
    End Sub

    '  Popolamento combo
    Private Sub popolaCombo()
        Dim i As Integer

        '---------------------------------------------------
        '   Servizio
        '         variabile globale : gArrayUtilizzoGeneratore
        '                 1-riscaldamento
        '                 2-rafrescamento
        '                 3-produzione a.c.s.
        '                 4-altro
        '---------------------------------------------------
        cboUtilizzo.Items.Clear()
        ' Four entries at indices 0 to 3; the saved Codice is index + 1, and caricaDati subtracts
        ' 1 to select it again.
        For i = 0 To 3
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next i

        '-------------------------------------------
        '   Origine dati
        '       1-inserimento manuale
        '       2-UNI/TS 11300-4:2016
        '-------------------------------------------
        cboOrigineDati.Items.Clear()
        ' Order matters: index 0 shows the Kss row and index 1 hides it, both in the
        ' SelectionChanged handler and in caricaDati and SalvaXMLTelerisc.
        cboOrigineDati.Items.Add("Inserimento manuale")
        cboOrigineDati.Items.Add("UNI/TS 11300-4:2016 ")

        '----------------------------------------------
        '  ubicazione sottostazione
        '      1-in centrale termica
        '      2-in ambiente riscaldato
        '      3-All'esterno
        '----------------------------------------------
        cboUbicazioneSottostazione.Items.Clear()
        ' As with the service, Codice is index + 1, so "All'esterno" is stored as 3.
        cboUbicazioneSottostazione.Items.Add("In centrale termica")
        cboUbicazioneSottostazione.Items.Add("In ambiente riscaldato")
        cboUbicazioneSottostazione.Items.Add("All'esterno")


        '-------------------------------------------------------------------------
        '   vettore energetico
        '-------------------------------------------------------------------------
        mFunctionXml.popolaComboVettore(cboVettoreEnergetico)

    End Sub

    '   preparo la maschera per il nuovo inserimento
    Private Sub resettaDati()
        ' With an empty oldDesc, any non-empty description counts as changed, so a new entry
        ' always gets the uniqueness check.
        oldDesc = ""

        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        ' Selecting index 0 raises SelectionChanged, which makes the Kss row visible again for a
        ' fresh entry.
        cboOrigineDati.SelectedIndex = 0
        cboUbicazioneSottostazione.SelectedIndex = -1

        txtDescrizione.Text = ""
        txtTempMediaFluido.Text = ""
        txtPotenzaNominale.Text = ""
        txtKss.Text = ""
    End Sub

    '   carico nella maschera i dati dell'oggetto da modificare
    Private Sub caricaDati()
        Dim xNodeG As Xml = xmlGenera
        Dim xTemp As Xml

        ' NumChildren is used as a Boolean: a node with no children skips loading and leaves the
        ' reset values in place.
        If xNodeG.NumChildren Then

            '------------------------------------------
            '   descrizione
            '------------------------------------------
            oldDesc = mFunctionXml.XMLValueFromPath(xNodeG, "Descrizione")
            txtDescrizione.Text = oldDesc

            '------------------------------------------------------
            '  Utilizzo
            '----------------------------------------------------
            cboUtilizzo.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xNodeG, "Utilizzo|Codice")) - 1

            '------------------------------------------------------
            '  Vettore energetico
            '----------------------------------------------------
            xTemp = xNodeG.FindChild("Vettore_Energetico")
            ' The energy carrier is matched by its stored description text against the combo
            ' items, not by a code.
            cboVettoreEnergetico.SelectedItem = mFunctionXml.XMLValueFromPath(xTemp, "Tipo_Combustibile|Descrizione")

            '-----------------------------------------------------------------
            '    dati_sottostazione
            '-----------------------------------------------------------------
            xTemp = xNodeG.GetChildWithTag("Dati_Sottostazione")
            ' Setting the origin first raises SelectionChanged, so the Kss row is already shown or
            ' hidden before the Kss value is considered.
            cboOrigineDati.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xTemp, "Origine_Dei_Dati|Codice")) - 1

            '-----------------------------------------------------------------------------------
            '   kss
            ' ------------------------------------------------------------------------------------
            If cboOrigineDati.SelectedIndex = 0 Then
                ' "F2" formats with two decimals and no group separators in the current culture,
                ' e.g. 1234.5 becomes "1234.50" in en-US and "1234,50" in it-IT.
                txtKss.Text = LoadNum(mFunctionXml.XMLValueFromPath(xTemp, "Kss")).ToString("F2")
            End If

            '-----------------------------------------------------------------------------------
            '    ubicazione
            ' ------------------------------------------------------------------------------------
            cboUbicazioneSottostazione.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xTemp, "Ubicazione|Codice")) - 1

            '-----------------------------------------------------------------------------------
            '   temperatura media fluido
            ' ------------------------------------------------------------------------------------
            txtTempMediaFluido.Text = LoadNum(mFunctionXml.XMLValueFromPath(xTemp, "Temperatura_Media_Fluido")).ToString("F2")

            '-----------------------------------------------------------------------------------
            '   potenza  nominale
            ' ------------------------------------------------------------------------------------
            txtPotenzaNominale.Text = LoadNum(mFunctionXml.XMLValueFromPath(xTemp, "Potenza_Nominale")).ToString("F2")

            ' Drops the local references to the nodes once the fields are filled.
            xTemp = Nothing
            xNodeG = Nothing
        End If
    End Sub

    '  Validazione dei dati immessi
    Private Function ValidateForm() As Boolean
        ' True means at least one check failed; every check runs regardless, so all invalid fields
        ' are highlighted at once.
        Dim errore As Boolean = False
        ' Max is the shared upper bound for Kss, temperature and power; k is reused for each of
        ' the three.
        Dim strDescrizione As String, k As Single, Max As Integer = 99999

        ' Messages from the previous validation are removed so only current problems are listed.
        mVariabili.ucMsg.CancellaMessaggi()

        ' ----------------------------------------
        '   inizializzo colore
        '           -testbox
        '           -combobox
        ' ----------------------------------------
        txtDescrizione.Background = Brushes.White
        ' Highlights are reset before checking so fields corrected since the last run lose their
        ' salmon colour.
        txtKss.Background = Brushes.White
        txtTempMediaFluido.Background = Brushes.White
        txtPotenzaNominale.Background = Brushes.White

        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        ' ClearValue returns the border thickness to its default instead of fixing a value,
        ' undoing the width of 4 set on error.
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.ClearValue(Control.BorderThicknessProperty)
        cboUbicazioneSottostazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUbicazioneSottostazione.ClearValue(Control.BorderThicknessProperty)

        ' -------------------------------
        '   controllo descrizione
        ' --------------------------------
        strDescrizione = Trim(txtDescrizione.Text)
        ' The text is trimmed, so a description made only of spaces counts as empty.
        If strDescrizione = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            errore = True
        End If

        '   se modificata, controllo se gia' presente
        If oldDesc <> txtDescrizione.Text Then
            ' The trimmed description and this node's guid attribute go to the lookup; a False
            ' result is reported as a non-unique description.
            If Not xml_check_descrizioneGenerazione(strDescrizione, xmlGenera.GetAttrValue("guid")) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                errore = True
            End If
        End If

        ' ------------------------------
        '   check selezioni combo
        ' ----------------------------
        '  servizio
        If cboUtilizzo.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            errore = True
        End If

        '  vettore energetico
        If cboVettoreEnergetico.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            errore = True
        End If

        '   origine dati
        If Me.cboOrigineDati.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            errore = True
        End If


        ' ubicazione (colloacazione) sottostazione
        If cboUbicazioneSottostazione.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare l'Ubicazione!")
            cboUbicazioneSottostazione.BorderBrush = Brushes.Salmon
            cboUbicazioneSottostazione.BorderThickness = New Thickness(4)
            errore = True
        End If

        ' ----------------------------------
        '   controllo fattore di perdita
        ' -----------------------------------
        If grdDatiGenerali.RowDefinitions.Item(4).Height = GridLength.Auto Then
            ' Kss is checked only while row 4 is visible, that is while the origin is manual
            ' entry.
            k = LoadNum(txtKss.Text)

            ' Accepted range is above 0 up to 99999: 0 and 100000 are rejected, 0.5 and 99999
            ' pass.
            If k <= 0 Or k > Max Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di perdita della sottostazione!")
                txtKss.Background = Brushes.Salmon
                errore = True
            End If
        End If

        ' -------------------------------------------
        '   controllo temperatura media fluido
        ' -------------------------------------------
        k = LoadNum(txtTempMediaFluido.Text)

        ' Same range as Kss, so a temperature of 0 or below cannot be saved.
        If k <= 0 Or k > max Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura media del fluido nella sottostazione!")
            txtTempMediaFluido.Background = Brushes.Salmon
            errore = True
        End If

        ' ----------------------------------
        '   controllo potenza nominale
        '----------------------------------
        k = LoadNum(txtPotenzaNominale.Text)

        ' Same range again for nominal power.
        If k <= 0 Or k > max Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza nominale della sottostazione!")
            txtPotenzaNominale.Background = Brushes.Salmon
            errore = True
        End If

        ' Returns the error flag; Applica inverts it into "data valid".
        Return errore

    End Function

    '   salvataggio telerisc
    Private Sub SalvaXMLTelerisc(ByVal xNodeG As Xml)
        Dim sottostazione As Xml, sonda As Xml

        '----------------------------------------------
        '  assegno la descrizione
        ' -----------------------------------------------
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)

        '  utilizzo
        sottostazione = xNodeG.NewChild("Utilizzo", vbNullString)
        ' Index + 1 gives the 1-based Codice that caricaDati reads back with - 1; the combo text
        ' is stored beside it as Descrizione.
        sottostazione.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        sottostazione.NewChild("Descrizione", cboUtilizzo.Text)


        '  -- Dati sottostazione
        sottostazione = xNodeG.NewChild("Dati_Sottostazione", vbNullString)
        '   origine dati
        sonda = sottostazione.NewChild("Origine_Dei_Dati", vbNullString)
        ' Origin code follows the same index + 1 rule, e.g. manual entry is Codice 1.
        sonda.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
        sonda.NewChild("Descrizione", cboOrigineDati.Text)

        '   kss
        If cboOrigineDati.SelectedIndex = 0 Then
            ' Kss is written only for manual origin, mirroring caricaDati, which reads it only in
            ' that case.
            sottostazione.NewChild("Kss", mFunctionXml.ReplaceComma(txtKss.Text))
        End If

        '   temperatura media fluido
        sottostazione.NewChild("Temperatura_Media_Fluido", mFunctionXml.ReplaceComma(txtTempMediaFluido.Text))

        '   potenza nominale
        sottostazione.NewChild("Potenza_Nominale", mFunctionXml.ReplaceComma(txtPotenzaNominale.Text))


        '   ubicazione
        sonda = sottostazione.NewChild("Ubicazione", vbNullString)
        ' Location is stored under Dati_Sottostazione with the same Codice and Descrizione pair.
        sonda.NewChild("Codice", cboUbicazioneSottostazione.SelectedIndex + 1)
        sonda.NewChild("Descrizione", cboUbicazioneSottostazione.Text)

        '   vettore energetico
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        ' Releases the last child reference once writing is done.
        sottostazione = Nothing

    End Sub

    ''' <summary>
    ''' Salvataggio dei dati
    ''' </summary>
    ''' <param name="xmlGen">Generatore su cui salvare i dati</param>
    Public Sub Salva(xmlGen As Xml)

        ' ----------------------------
        '   controllo validita'
        ' ----------------------------
        If Me.Applica Then
            ' Nothing is written when validation fails; the user sees the messages and highlights
            ' left by ValidateForm instead.
            SalvaXMLTelerisc(xmlGen)
        End If

    End Sub

    ''' <summary>
    ''' Riporta lo stato handler a quello di applicazione
    ''' </summary>
    ''' <returns>True se i dati immessi sono validi, False altrimenti</returns>
    Public Function Applica() As Boolean

        ' Starts False, so a form with any failed check reports False.
        Dim ret As Boolean = False

        '-------------------------------------
        '   check dati immessi
        ' ------------------------------------
        If Not ValidateForm() Then
            ' ValidateForm returns True on error, so its negation is the validity result.
            ret = True
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Resetta lo stato del handler prima di iniziare l'imputazione di un nuovo dispositivo
    ''' </summary>
    Public Sub Azzera()
        ' Same reset used on load, including clearing oldDesc so the next description gets the
        ' uniqueness check.
        Me.resettaDati()

    End Sub

End Class
