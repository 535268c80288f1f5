' Edits the energy-use data of one elevator in a WPF user control, reading from and writing to the
' Chilkat XML element xmlElem. On load the combos are filled, every field gets its default, and
' then the stored values are loaded when xmlElem is set. Selection and check handlers switch
' dependent fields on and off. The table buttons open frmProspettoNew and turn the chosen row into
' a combo index or a value. Salva runs Applica, which runs ValidateForm, and it rewrites xmlElem's
' children only when no error is found. Combo codes are stored 1-based, and FC is stored as a
' fraction of a thousand. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucTraspAscensore
    ''' <summary>
    ''' The caller sets this before the control loads or saves. caricaDati only reads it and skips
    ''' when it is Nothing. SalvaXMLAscensore uses it without a check, so it must be set before
    ''' Salva is called.
    ''' </summary>
    Public xmlElem As Chilkat.Xml


    ''' <summary>
    ''' Runs on every WPF Loaded event, and that event can fire again when the control is
    ''' re-attached to the tree. Each run rebuilds the combos and reloads from xmlElem, which throws
    ''' away any edits that were not saved.
    ''' </summary>
    Private Sub ucTraspAscensore_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The items must exist before resettaDati and caricaDati set SelectedIndex values. Without
        ' them an index such as 2 would point at nothing.
        popolaCombo()
        ' Defaults come first, so any field that caricaDati does not reach, or all fields when
        ' caricaDati exits early, keep a defined value.
        resettaDati()
        If xmlElem IsNot Nothing Then
            caricaDati()
        End If

    End Sub

    Private Sub cboCategoria_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCategoria.SelectionChanged
    End Sub

    ''' <summary>
    ''' Opens table 6. When the dialog returns True, ValoreP is parsed with LoadNum and used
    ''' directly as the 0-based cboCategoria index. A Nothing or False result from ShowDialog fails
    ''' the "= True" test and leaves the category unchanged.
    ''' </summary>
    Private Sub btnProspetto6_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto6.Click

        Dim myFrmProspetto As New frmProspettoNew
        myFrmProspetto.NomeFile = "11300-6_Prospetto_6.htm"
        myFrmProspetto.dimensionaFrm()

        Dim esito As Boolean? = myFrmProspetto.ShowDialog
        If esito = True Then
            cboCategoria.SelectedIndex = LoadNum(myFrmProspetto.ValoreP)
        End If

    End Sub

    Private Sub chkCollegati_Checked(sender As Object, e As RoutedEventArgs) Handles chkCollegati.Checked
    End Sub

    Private Sub chkCollegati_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCollegati.Unchecked
    End Sub

    ''' <summary>
    ''' Opens table 7 and turns the chosen row into a mean-travel percentage. Row 0 gives 100 and
    ''' row 1 gives 67. For row 2 the value depends on the category: index 4 ("5A") gives 44, a
    ''' higher index gives 39, and anything lower, including no selection (-1), gives 49. Any other
    ''' row leaves txtCorsaMedia as it is. This button should be used after the category is chosen.
    ''' </summary>
    Private Sub btnProspetto7_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto7.Click

        Dim myFrmProspetto As New frmProspettoNew
        myFrmProspetto.NomeFile = "11300-6_Prospetto_7.htm"
        myFrmProspetto.dimensionaFrm()

        Dim esito As Boolean? = myFrmProspetto.ShowDialog
        If esito = True Then
            Dim mySel As Double = LoadNum(myFrmProspetto.ValoreP)
            Select Case mySel
                Case 0
                    txtCorsaMedia.Text = "100"
                Case 1
                    txtCorsaMedia.Text = "67"
                Case 2
                    If cboCategoria.SelectedIndex > 4 Then
                        txtCorsaMedia.Text = "39"
                    ElseIf cboCategoria.SelectedIndex = 4 Then
                        txtCorsaMedia.Text = "44"
                    Else
                        txtCorsaMedia.Text = "49"
                    End If

                Case Else

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Index 0 (counterweight) turns off and clears cboZPerCento, turns on cboCHI and sets k to
    ''' 0,45. Index 1 or 2 turns off cboCHI without clearing it, turns on cboZPerCento and sets k to
    ''' 0,00. A reset to -1 falls into Case Else and leaves the enabled states as they were.
    ''' ValidateForm checks these two combos only while they are enabled.
    ''' </summary>
    Private Sub cboTipoImpianto_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoImpianto.SelectionChanged
        Select Case cboTipoImpianto.SelectedIndex
            Case 0
                cboZPerCento.IsEnabled = False
                cboZPerCento.SelectedIndex = -1
                cboCHI.IsEnabled = True
                txtk.Text = "0,45"
            Case 1
                cboCHI.IsEnabled = False
                cboZPerCento.IsEnabled = True
                txtk.Text = "0,00"
            Case 2
                cboCHI.IsEnabled = False
                cboZPerCento.IsEnabled = True
                txtk.Text = "0,00"
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Maps the chosen table 8 row straight to the cboTipoImpianto index. The selection handler
    ''' then sets the dependent fields and overwrites txtk.
    ''' </summary>
    Private Sub btnProspetto8_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto8.Click

        Dim myFrmProspetto As New frmProspettoNew
        myFrmProspetto.NomeFile = "11300-6_Prospetto_8.htm"
        myFrmProspetto.dimensionaFrm()

        Dim esito As Boolean? = myFrmProspetto.ShowDialog
        If esito = True Then
            cboTipoImpianto.SelectedIndex = LoadNum(myFrmProspetto.ValoreP)
        End If


    End Sub
    Private Sub cboZPerCento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboZPerCento.SelectionChanged
    End Sub

    Private Sub cboCHI_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCHI.SelectionChanged

    End Sub

    Private Sub cboQuadroComando_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboQuadroComando.SelectionChanged

    End Sub

    ''' <summary>
    ''' Velocity is needed only with an inverter, so the combo and its table button follow this
    ''' checkbox.
    ''' </summary>
    Private Sub chkInverter_Checked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Checked
        cboVelocita.IsEnabled = True
        btnInverter.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Clearing the velocity here means no stale speed code is saved for an elevator without an
    ''' inverter.
    ''' </summary>
    Private Sub chkInverter_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Unchecked
        cboVelocita.IsEnabled = False
        btnInverter.IsEnabled = False
        cboVelocita.SelectedIndex = -1
    End Sub

    Private Sub cboVelocita_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVelocita.SelectionChanged

    End Sub

    ''' <summary>
    ''' The row chosen in the inverter table becomes the 0-based cboVelocita index, so the table's
    ''' rows must line up with the items "1", "1,5" and "2".
    ''' </summary>
    Private Sub btnInverter_Click(sender As Object, e As RoutedEventArgs) Handles btnInverter.Click

        Dim myFrmProspetto As New frmProspettoNew
        myFrmProspetto.NomeFile = "11300-6_Prospetto_Inverter.htm"
        myFrmProspetto.dimensionaFrm()

        Dim esito As Boolean? = myFrmProspetto.ShowDialog
        If esito = True Then
            cboVelocita.SelectedIndex = LoadNum(myFrmProspetto.ValoreP)
        End If


    End Sub

    ''' <summary>
    ''' Index 0 and 1 (incandescent and traditional fluorescent) turn off and clear the switch-off
    ''' option. A reset to -1 also meets the "&lt; 2" test, so a cleared combo also turns the option
    ''' off.
    ''' </summary>
    Private Sub cboTipoIlluminazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoIlluminazione.SelectionChanged
        If cboTipoIlluminazione.SelectedIndex < 2 Then
            chkSpegnimento.IsEnabled = False
            chkSpegnimento.IsChecked = False
        Else
            chkSpegnimento.IsEnabled = True
        End If

    End Sub

    Private Sub chkSpegnimento_Checked(sender As Object, e As RoutedEventArgs) Handles chkSpegnimento.Checked

    End Sub
    Private Sub chkSpegnimento_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSpegnimento.Unchecked

    End Sub

    ''' <summary>
    ''' This routine has no Handles clause, so it runs only on the text boxes whose PreviewTextInput
    ''' is attached to it. Setting e.Handled to True throws the keystroke away. The sender is cast
    ''' to TextBox, so it must only be attached to text boxes.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs) 'PreviewTextInput è essenziale per verificare il carattere digitato

        ' Char.IsNumber accepts any Unicode numeric character, not only the digits 0 to 9.
        If Char.IsNumber(e.Text, 0) Then 'deve essere per forza un numero
            e.Handled = False
        Else
            If (e.Text = "." Or e.Text = ",") Then
                'Use the culture-specific separator
                Dim myText As System.Windows.Controls.TextBox = CType(sender, System.Windows.Controls.TextBox)
                ' Existing occurrences of the typed separator are rewritten to separatoreDecimale.
                ' The keystroke is handled here: the separator is placed at the caret and the caret follows it.
                Dim pos As Integer = myText.SelectionStart
                ' Example: the text is "3", the caret is at 1 with no selection, and "." is typed.
                ' The result is "3." with every "." replaced by separatoreDecimale. So if
                ' separatoreDecimale is ",", the box shows "3,". Any selected text is removed
                ' before the insert.
                myText.Text = Replace(myText.Text.Remove(pos, myText.SelectionLength).Insert(pos, e.Text), e.Text, separatoreDecimale)
                ' Assigning Text moves the caret, so it is put back just after the inserted
                ' separator.
                myText.SelectionStart = pos + 1
                e.Handled = True
            Else
                ' Anything that is neither a number nor a separator is dropped, including letters,
                ' signs and spaces.
                e.Handled = True
            End If
        End If

    End Sub 'NumericText_Validate

    ''' <summary>
    ''' Clear before Add stops the items from doubling when Loaded fires again. The position of each
    ''' item is its saved code minus one. The handlers and table dialogs also depend on these
    ''' positions, such as cboTipoImpianto index 0 and cboTipoIlluminazione below 2. Reordering the
    ''' items would make stored codes and table rows point at the wrong entries.
    ''' </summary>
    Private Sub popolaCombo()

        With cboCategoria
            .Items.Clear()
            .Items.Add("1A")
            .Items.Add("2A")
            .Items.Add("3A")
            .Items.Add("4A")
            .Items.Add("5A")
            .Items.Add("6A")
            .Items.Add("7A")
        End With

        With cboTipoImpianto
            .Items.Clear()
            .Items.Add("Impianti elettrici a fune con contrappeso")
            .Items.Add("Impianto elettrico a fune ad argano agganciato")
            .Items.Add("Impianti idraulici")
        End With

        With cboZPerCento
            .Items.Clear()
            .Items.Add("con massa di bilanciamento")
            .Items.Add("senza massa di bilanciamento")
        End With

        With cboCHI
            .Items.Clear()
            .Items.Add("con argano senza inverter e velocità fino a 1 m/s")
            .Items.Add("con argano con inverter e velocità fino a 1 m/s")
            .Items.Add("gearless con inverter e velocità fino a 1 m/s")
            .Items.Add("gearless con inverter e velocità oltre 1 m/s")
        End With

        With cboQuadroComando
            .Items.Clear()
            .Items.Add("a relè e relative segnalazioni")
            .Items.Add("con microprocessore e relative segnalazioni")
        End With

        With cboTipoIlluminazione
            .Items.Clear()
            .Items.Add("con lampade a incandescenza tradizionali")
            .Items.Add("con lampade fluorescenti tradizionali")
            .Items.Add("con lampade fluorescenti ad alta efficienza")
            .Items.Add("con lampade alogene")
            .Items.Add("a led")
        End With

        With cboVelocita
            .Items.Clear()
            .Items.Add("1")
            .Items.Add("1,5")
            .Items.Add("2")
        End With

    End Sub

    ''' <summary>
    ''' Puts every field back to its starting state. This is used both before loading and by Azzera.
    ''' xmlElem is not touched.
    ''' </summary>
    Private Sub resettaDati()

        'Caricamento Dati

        txtDescrizione.Text = ""
        ' The month fields hold day counts, and the defaults are a non-leap year's full months.
        ' ValidateForm checks each one against GGMese.
        txtGiorniGen.Text = "31"
        txtGiorniFeb.Text = "28"
        txtGiorniMar.Text = "31"
        txtGiorniApr.Text = "30"
        txtGiorniMag.Text = "31"
        txtGiorniGiu.Text = "30"
        txtGiorniLug.Text = "31"
        txtGiorniAgo.Text = "31"
        txtGiorniSet.Text = "30"
        txtGiorniOtt.Text = "31"
        txtGiorniNov.Text = "30"
        txtGiorniDic.Text = "31"


        '//////////////////////////////////////
        '//            Categoria 
        '//////////////////////////////////////
        cboCategoria.SelectedIndex = -1

        txtNumAscensori.Text = "1"
        chkCollegati.IsChecked = False
        txtP.Text = ""
        txtCorsa.Text = ""
        txtCorsaMedia.Text = ""

        '//////////////////////////////////////
        '			Tipo_Impianto
        '//////////////////////////////////////
        cboTipoImpianto.SelectedIndex = -1


        '//////////////////////////////////////
        '		    Z_Per_Cento
        '//////////////////////////////////////
        cboZPerCento.SelectedIndex = -1
        ' k is left empty until a plant type is chosen. The cboTipoImpianto handler or caricaDati
        ' then fills it.
        txtk.Text = Nothing

        '//////////////////////////////////////
        '		    Chi
        '//////////////////////////////////////
        cboCHI.SelectedIndex = -1

        '//////////////////////////////////////
        '			Quadro_Comando
        '//////////////////////////////////////
        cboQuadroComando.SelectedIndex = -1
        ' Unchecking fires the Unchecked handler only when the box was checked. The three lines
        ' below turn off the velocity fields directly, so they end up off in every case.
        chkInverter.IsChecked = False

        '//////////////////////////////////////
        '			    Velocita
        '//////////////////////////////////////
        cboVelocita.IsEnabled = False
        cboVelocita.SelectedIndex = -1
        btnInverter.IsEnabled = False

        '//////////////////////////////////////
        '               Illuminazione
        '//////////////////////////////////////
        cboTipoIlluminazione.SelectedIndex = -1
        chkSpegnimento.IsChecked = False

        '//////////////////////////////////////
        '          Eventuali Altri Sistemi
        '//////////////////////////////////////
        txtEAltri.Text = ""
        ' 1000 thousandths means the whole share. The value is stored as 1 after the /1000 in
        ' SalvaXMLAscensore.
        txtFc.Text = "1000"


    End Sub

    ''' <summary>
    ''' Copies the stored values into the fields. The order of the steps matters, because setting a
    ''' combo or checkbox fires handlers that change other fields.
    ''' </summary>
    Private Sub caricaDati()

        If xmlElem Is Nothing Then
            Exit Sub
        End If
        ' An element with no children keeps the defaults set by resettaDati.
        If xmlElem.NumChildren = 0 Then
            Exit Sub
        End If

        ' With an upper bound of 12 the array has 13 elements. Only indices 0 to 11, one per
        ' month, are filled and shown.
        Dim x(12) As Double

        'Descrizione
        txtDescrizione.Text = XMLValueFromPath(xmlElem, "Descrizione")

        '//////////////////////////////////////
        '               Numero_Giorni
        '//////////////////////////////////////
        Dim myXMLElem As Chilkat.Xml = xmlElem.FindChild("Numero_Giorni")
        XMLIncrementArrayByAttributes12(x, myXMLElem)

        txtGiorniGen.Text = x(0).ToString
        txtGiorniFeb.Text = x(1).ToString
        txtGiorniMar.Text = x(2).ToString
        txtGiorniApr.Text = x(3).ToString
        txtGiorniMag.Text = x(4).ToString
        txtGiorniGiu.Text = x(5).ToString
        txtGiorniLug.Text = x(6).ToString
        txtGiorniAgo.Text = x(7).ToString
        txtGiorniSet.Text = x(8).ToString
        txtGiorniOtt.Text = x(9).ToString
        txtGiorniNov.Text = x(10).ToString
        txtGiorniDic.Text = x(11).ToString


        '//////////////////////////////////////
        '            Categoria 
        '//////////////////////////////////////
        cboCategoria.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Categoria|Codice")) - 1

        ' The number from LoadNum is turned back into text by an implicit conversion, with no
        ' format applied.
        txtNumAscensori.Text = LoadNum(XMLValueFromPath(xmlElem, "Numero_Ascensori"))
        chkCollegati.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "Collegati"))
        ' F2 shows two decimals without group separators, so 1234.5 shows as "1234,50" under Italian culture.
        txtP.Text = LoadNum(XMLValueFromPath(xmlElem, "Portata")).ToString("F2")
        ' N02 keeps the two decimals that SalvaXMLAscensore writes with N02.
        txtCorsa.Text = LoadNum(XMLValueFromPath(xmlElem, "Corsa")).ToString("N02")
        txtCorsaMedia.Text = LoadNum(XMLValueFromPath(xmlElem, "Corsa_Media")).ToString("F2")

        '//////////////////////////////////////
        '			Tipo_Impianto
        '//////////////////////////////////////
        cboTipoImpianto.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Tipo_Impianto|Codice")) - 1

        '//////////////////////////////////////
        '		    Z_Per_Cento
        '//////////////////////////////////////
        cboZPerCento.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Z_Per_Cento|Codice")) - 1
        ' N02 shows k with two decimals, for example 0.45 becomes "0,45" under Italian culture.
        txtk.Text = LoadNum(XMLValueFromPath(xmlElem, "K")).ToString("N02")

        '//////////////////////////////////////
        '		    Chi
        '//////////////////////////////////////
        cboCHI.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Chi|Codice")) - 1

        '//////////////////////////////////////
        '			Quadro_Comando
        '//////////////////////////////////////
        cboQuadroComando.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Quadro_Comando|Codice")) - 1
        ' Checking the box fires chkInverter_Checked, which turns on cboVelocita before its stored
        ' index is set just below.
        chkInverter.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "Inverter"))

        '//////////////////////////////////////
        '			    Velocita
        '//////////////////////////////////////
        cboVelocita.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Velocita|Codice")) - 1

        '//////////////////////////////////////
        '               Illuminazione
        '//////////////////////////////////////
        cboTipoIlluminazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Illuminazione|Codice")) - 1
        ' This runs after the illumination index is set. The handler for a low index has already
        ' cleared the box, but a stored True still checks it here even while it is disabled.
        chkSpegnimento.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "spegnimento"))

        '//////////////////////////////////////
        '          Eventuali Altri Sistemi
        '//////////////////////////////////////
        txtEAltri.Text = LoadNum(XMLValueFromPath(xmlElem, "Altri_Sistemi")).ToString("F2")
        ' FC is stored as a fraction and shown in thousandths. For example, 0.25 becomes 250.
        txtFc.Text = (LoadNum(XMLValueFromPath(xmlElem, "FC")) * 1000).ToString


    End Sub

    ''' <summary>
    ''' Returns True when at least one error is found, which is the opposite of "valid". Each
    ''' failing field gets a message and a salmon highlight, and all errors are gathered in one pass
    ''' before the month check.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        ValidateForm = False
        ucMsg.CancellaMessaggi()

        'Reset Background
        txtDescrizione.Background = Brushes.White
        txtP.Background = Brushes.White
        txtNumAscensori.Background = Brushes.White
        txtCorsaMedia.Background = Brushes.White
        txtCorsa.Background = Brushes.White
        txtk.Background = Brushes.White
        txtFc.Background = Brushes.White
        txtGiorniGen.Background = Brushes.White
        txtGiorniFeb.Background = Brushes.White
        txtGiorniMar.Background = Brushes.White
        txtGiorniApr.Background = Brushes.White
        txtGiorniMag.Background = Brushes.White
        txtGiorniGiu.Background = Brushes.White
        txtGiorniLug.Background = Brushes.White
        txtGiorniAgo.Background = Brushes.White
        txtGiorniSet.Background = Brushes.White
        txtGiorniOtt.Background = Brushes.White
        txtGiorniNov.Background = Brushes.White
        txtGiorniDic.Background = Brushes.White

        ' Combo borders go back to grey and the default thickness, so highlights left from an
        ' earlier failed run disappear once the field is fixed.
        cboTipoImpianto.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoImpianto.ClearValue(Control.BorderThicknessProperty)

        cboCategoria.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboCategoria.ClearValue(Control.BorderThicknessProperty)

        cboZPerCento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboZPerCento.ClearValue(Control.BorderThicknessProperty)

        cboCHI.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboCHI.ClearValue(Control.BorderThicknessProperty)

        cboQuadroComando.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboQuadroComando.ClearValue(Control.BorderThicknessProperty)

        cboVelocita.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVelocita.ClearValue(Control.BorderThicknessProperty)

        cboTipoIlluminazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoIlluminazione.ClearValue(Control.BorderThicknessProperty)

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ValidateForm = True
        End If

        If cboTipoImpianto.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di impianto!")
            cboTipoImpianto.BorderBrush = Brushes.Salmon
            cboTipoImpianto.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        If cboCategoria.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare la Categoria d'uso!")
            cboCategoria.BorderBrush = Brushes.Salmon
            cboCategoria.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        Dim numTxt As Single = LoadNum(txtP.Text)
        If numTxt <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Portata!")
            txtP.Background = Brushes.Salmon
            ValidateForm = True
        End If

        numTxt = LoadNum(txtNumAscensori.Text)
        If numTxt <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Numero di ascensori con uguali caratteristiche!")
            txtNumAscensori.Background = Brushes.Salmon
            ValidateForm = True
        End If

        numTxt = LoadNum(txtCorsaMedia.Text)
        ' The mean travel is a percentage, so it must be above 0 and at most 100.
        If numTxt <= 0 Or numTxt > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Corsa media in percentuale rispetto alla corsa massima!")
            txtCorsaMedia.Background = Brushes.Salmon
            ValidateForm = True
        End If

        numTxt = LoadNum(txtCorsa.Text)
        ' The maximum travel has the same range, 0 to 100. This also keeps the N02 text written in
        ' SalvaXMLAscensore below the thousands, where a group separator would appear.
        If numTxt <= 0 Or numTxt > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Corsa massima!")
            txtCorsa.Background = Brushes.Salmon
            ValidateForm = True
        End If

        ' The balance fraction is required only when the plant-type handler has turned this combo
        ' on, which happens for plant types 1 and 2.
        If cboZPerCento.IsEnabled = True Then
            If cboZPerCento.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Frazione bilanciata della massa del supporto del carico!")
                cboZPerCento.BorderBrush = Brushes.Salmon
                cboZPerCento.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If


        numTxt = LoadNum(txtk.Text)
        ' k may be anywhere from 0 to 1, both ends included. An empty box goes through LoadNum,
        ' which parses it to a number.
        If numTxt < 0 Or numTxt > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di bilanciamento della portata dell'impianto!")
            txtk.Background = Brushes.Salmon
            ValidateForm = True
        End If

        ' Efficiency is required only for plant type 0, the only case where the handler turns
        ' cboCHI on.
        If cboCHI.IsEnabled = True Then
            If cboCHI.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Efficienza globale di sistema nella fase di movimento!")
                cboCHI.BorderBrush = Brushes.Salmon
                cboCHI.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If

        If cboQuadroComando.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Quadro di comando!")
            cboQuadroComando.BorderBrush = Brushes.Salmon
            cboQuadroComando.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        ' A missing velocity counts as an error only when the inverter is checked and the combo is
        ' enabled, which is the same state that chkInverter_Checked sets up.
        If chkInverter.IsChecked = True Then
            If cboVelocita.IsEnabled = True Then
                If cboVelocita.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il Fabbisogno aggiuntivo in presenza di inverter!")
                    cboVelocita.BorderBrush = Brushes.Salmon
                    cboVelocita.BorderThickness = New Thickness(4)
                    ValidateForm = True
                End If
            End If
        End If

        If cboTipoIlluminazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di illuminazione!")
            cboTipoIlluminazione.BorderBrush = Brushes.Salmon
            cboTipoIlluminazione.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        numTxt = LoadNum(txtFc.Text)
        ' A zero, negative or empty share is quietly reset to 1000, meaning the whole share, with
        ' no error. Only values above 1000 are flagged.
        If numTxt <= 0 Then
            txtFc.Text = "1000"
        ElseIf numTxt > 1000 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Quota millesimale!")
            txtFc.Background = Brushes.Salmon
            ValidateForm = True
        End If

        ' The month fields are checked only after every other field passes. So month errors appear
        ' only on a later attempt, once the first-stage errors are fixed.
        If ValidateForm = True Then
            Exit Function
        End If

        ' Each month must be between 0 and the limit GGMese gives for that month index. A value
        ' above GGMese(1), for example, is rejected for February.
        If LoadNum(txtGiorniGen.Text) < 0 Or LoadNum(txtGiorniGen.Text) > GGMese(0) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Gennaio!")
            txtGiorniGen.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniFeb.Text) < 0 Or LoadNum(txtGiorniFeb.Text) > GGMese(1) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Febbraio!")
            txtGiorniFeb.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniMar.Text) < 0 Or LoadNum(txtGiorniMar.Text) > GGMese(2) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Marzo!")
            txtGiorniMar.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniApr.Text) < 0 Or LoadNum(txtGiorniApr.Text) > GGMese(3) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Aprile!")
            txtGiorniApr.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniMag.Text) < 0 Or LoadNum(txtGiorniMag.Text) > GGMese(4) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Maggio!")
            txtGiorniMag.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniGiu.Text) < 0 Or LoadNum(txtGiorniGiu.Text) > GGMese(5) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Giugno!")
            txtGiorniGiu.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniLug.Text) < 0 Or LoadNum(txtGiorniLug.Text) > GGMese(6) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Luglio!")
            txtGiorniLug.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniAgo.Text) < 0 Or LoadNum(txtGiorniAgo.Text) > GGMese(7) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Agosto!")
            txtGiorniAgo.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniSet.Text) < 0 Or LoadNum(txtGiorniSet.Text) > GGMese(8) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Settembre!")
            txtGiorniSet.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniOtt.Text) < 0 Or LoadNum(txtGiorniOtt.Text) > GGMese(9) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Ottobre!")
            txtGiorniOtt.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniNov.Text) < 0 Or LoadNum(txtGiorniNov.Text) > GGMese(10) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Novembre!")
            txtGiorniNov.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If LoadNum(txtGiorniDic.Text) < 0 Or LoadNum(txtGiorniDic.Text) > GGMese(11) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Dicembre!")
            txtGiorniDic.Background = Brushes.Salmon
            ValidateForm = True
        End If


        Exit Function
    End Function

    ''' <summary>
    ''' Removes all children of xmlElem and writes them again in a fixed order. Any child that this
    ''' routine does not write is lost. It expects ValidateForm to have passed, as Salva ensures.
    ''' </summary>
    Private Sub SalvaXMLAscensore()

        Dim x(12) As Double

        '////////////////////////////////////////////////////////////////
        '           Creazione XML con nuovi Dati 
        '////////////////////////////////////////////////////////////////

        If xmlElem.NumChildren > 0 Then
            xmlElem.RemoveAllChildren()
        End If

        'Descrizione
        xmlElem.NewChild("Descrizione", txtDescrizione.Text)

        '//////////////////////////////////////
        '               Numero_Giorni
        '//////////////////////////////////////
        x(0) = LoadNum(txtGiorniGen.Text)
        x(1) = LoadNum(txtGiorniFeb.Text)
        x(2) = LoadNum(txtGiorniMar.Text)
        x(3) = LoadNum(txtGiorniApr.Text)
        x(4) = LoadNum(txtGiorniMag.Text)
        x(5) = LoadNum(txtGiorniGiu.Text)
        x(6) = LoadNum(txtGiorniLug.Text)
        x(7) = LoadNum(txtGiorniAgo.Text)
        x(8) = LoadNum(txtGiorniSet.Text)
        x(9) = LoadNum(txtGiorniOtt.Text)
        x(10) = LoadNum(txtGiorniNov.Text)
        x(11) = LoadNum(txtGiorniDic.Text)

        ' Writes the twelve day counts under Numero_Giorni. caricaDati reads them back with
        ' XMLIncrementArrayByAttributes12.
        XMLSaveArray12N(xmlElem, "Numero_Giorni", x)

        '//////////////////////////////////////
        '            Categoria 
        '//////////////////////////////////////
        With xmlElem.NewChild("Categoria", "")
            ' Each coded combo stores SelectedIndex + 1 together with the shown text. A combo with
            ' no selection stores code 0, which caricaDati turns back into -1.
            .NewChild("Codice", cboCategoria.SelectedIndex + 1)
            .NewChild("Descrizione", cboCategoria.Text)
        End With
        ' Numero_Ascensori and Portata are written from the raw text through ReplaceComma, with no
        ' number formatting, unlike Corsa below.
        xmlElem.NewChild("Numero_Ascensori", ReplaceComma(txtNumAscensori.Text))
        xmlElem.NewChild("Collegati", IIf(chkCollegati.IsChecked, "True", "False"))
        xmlElem.NewChild("Portata", ReplaceComma(txtP.Text))
        ' Corsa and Corsa_Media are parsed and then formatted with two decimals before
        ' ReplaceComma. caricaDati parses them back with LoadNum.
        xmlElem.NewChild("Corsa", ReplaceComma(LoadNum(txtCorsa.Text).ToString("N02")))
        xmlElem.NewChild("Corsa_Media", ReplaceComma(LoadNum(txtCorsaMedia.Text).ToString("N02")))


        '//////////////////////////////////////
        '           Tipo_Impianto
        '//////////////////////////////////////
        With xmlElem.NewChild("Tipo_Impianto", "")
            .NewChild("Codice", cboTipoImpianto.SelectedIndex + 1)
            .NewChild("Descrizione", cboTipoImpianto.Text)
        End With

        '//////////////////////////////////////
        '               Z_Per_Cento
        '//////////////////////////////////////
        With xmlElem.NewChild("Z_Per_Cento", "")
            .NewChild("Codice", cboZPerCento.SelectedIndex + 1)
            .NewChild("Descrizione", cboZPerCento.Text)
        End With
        ' k is saved as it is shown. The plant-type handler or the user sets it, and ValidateForm
        ' checks that it lies between 0 and 1.
        xmlElem.NewChild("K", ReplaceComma(txtk.Text))

        '//////////////////////////////////////
        '               Chi
        '//////////////////////////////////////
        With xmlElem.NewChild("Chi", "")
            .NewChild("Codice", cboCHI.SelectedIndex + 1)
            .NewChild("Descrizione", cboCHI.Text)
        End With

        '//////////////////////////////////////
        '           Quadro_Comando
        '//////////////////////////////////////
        With xmlElem.NewChild("Quadro_Comando", "")
            .NewChild("Codice", cboQuadroComando.SelectedIndex + 1)
            .NewChild("Descrizione", cboQuadroComando.Text)
        End With
        xmlElem.NewChild("Inverter", IIf(chkInverter.IsChecked, "True", "False"))

        '//////////////////////////////////////
        '               Velocita
        '//////////////////////////////////////
        With xmlElem.NewChild("Velocita", "")
            .NewChild("Codice", cboVelocita.SelectedIndex + 1)
            .NewChild("Descrizione", cboVelocita.Text)
        End With

        '//////////////////////////////////////
        '                   Illuminazione
        '//////////////////////////////////////
        With xmlElem.NewChild("Illuminazione", "")
            .NewChild("Codice", cboTipoIlluminazione.SelectedIndex + 1)
            .NewChild("Descrizione", cboTipoIlluminazione.Text)
        End With
        xmlElem.NewChild("spegnimento", IIf(chkSpegnimento.IsChecked, "True", "False"))

        '//////////////////////////////////////
        '              Eventuali Altri Sistemi
        '//////////////////////////////////////
        xmlElem.NewChild("Altri_Sistemi", ReplaceComma(txtEAltri.Text))
        ' The thousandths are stored as a fraction, for example 250 becomes 0.25. caricaDati
        ' multiplies by 1000 to get back 250.
        xmlElem.NewChild("FC", ReplaceComma((LoadNum(txtFc.Text) / 1000).ToString))

    End Sub


    ''' <summary>
    ''' Nothing is written when validation fails. The messages and highlights from ValidateForm stay
    ''' on screen, and the caller gets no result from this routine.
    ''' </summary>
    Public Sub Salva()

        If Applica() Then
            SalvaXMLAscensore()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when ValidateForm finds no error. It runs the full check and highlighting
    ''' without touching xmlElem, so a caller can check the form on its own.
    ''' </summary>
    Public Function Applica() As Boolean

        Applica = False

        If ValidateForm() = False Then
            Applica = True
        End If


    End Function

    ''' <summary>
    ''' Only the fields are reset. xmlElem keeps its children until the next Salva.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
