' Edits one lift record stored in a Chilkat XML element, moving data between that element and the
' WPF fields. On Loaded the combos are filled, defaults are set, and, if xmlElem was assigned
' beforehand, the element's children overwrite those defaults. Selection and check handlers
' enable, clear or prefill dependent fields, and the Prospetto buttons open frmProspettoNew, whose
' confirmed value becomes a selection or a default. Salva calls Applica, which calls ValidateForm,
' and only when no field is flagged does it rebuild every child of xmlElem. Combo choices are
' stored as a 1-based Codice and read back by subtracting 1.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Option Compare Text makes the string comparisons in this class case-insensitive, including the
''' "." and "," test in NumericText_Validate.
''' </summary>
Public Class ucTraspMontacarichi

    ''' <summary>
    ''' The element that caricaDati reads and SalvaXMLMontacarichi rewrites. It must be set before
    ''' Loaded for its data to be shown, and before Salva because the save dereferences it directly.
    ''' </summary>
    Public xmlElem As Chilkat.Xml

    ''' <summary>
    ''' The order matters. popolaCombo must run first because the other two steps set SelectedIndex,
    ''' which needs the items to exist. resettaDati then supplies defaults, and caricaDati
    ''' overwrites them only when the element has children. If the element is empty, the defaults
    ''' stay.
    ''' </summary>
    Private Sub ucTraspMontacarichi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        popolaCombo()
        resettaDati()

        If Not IsNothing(xmlElem) Then
            caricaDati()
        End If


    End Sub

    Private Sub cboCategoria_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCategoria.SelectionChanged

    End Sub

    ''' <summary>
    ''' The dialog result is a Nullable(Of Boolean). A closed or cancelled dialog gives False or
    ''' Nothing, and both skip the assignment. ValoreP is used directly as a 0-based index here,
    ''' unlike the 1-based Codice in the XML.
    ''' </summary>
    Private Sub btnProspetto6_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto6.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_6.htm"
        frm.dimensionaFrm()
        Dim ris As Nullable(Of Boolean)
        ris = frm.ShowDialog()
        If ris = True Then
            cboCategoria.SelectedIndex = LoadNum(frm.ValoreP)
        End If

    End Sub

    Private Sub chkCollegati_Checked(sender As Object, e As RoutedEventArgs) Handles chkCollegati.Checked

    End Sub

    Private Sub chkCollegati_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCollegati.Unchecked

    End Sub

    ''' <summary>
    ''' Maps the confirmed dialog value to a default average-travel percentage: 0 gives 100, 1 gives
    ''' 67, and 2 depends on the category already chosen. Any other value leaves the field
    ''' unchanged. Example: value 2 with category "5A" (index 4) gives 44; with "6A" or "7A" it
    ''' gives 39; with 1A–4A, or no category (-1), it gives 49. Choose the category first for the
    ''' value-2 case.
    ''' </summary>
    Private Sub btnProspetto7_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto7.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_7.htm"
        frm.dimensionaFrm()
        Dim ris As Nullable(Of Boolean)
        ' The value is a Double but is compared exactly with 0, 1 and 2, so a fractional value
        ' matches no branch.
        Dim numelev As Double = 0
        ris = frm.ShowDialog()
        If ris = True Then
            numelev = LoadNum(frm.ValoreP)
            If numelev = 0 Then
                txtCorsamedia.Text = "100"
            ElseIf numelev = 1 Then
                txtCorsamedia.Text = "67"
            ElseIf numelev = 2 Then
                If cboCategoria.SelectedIndex > 4 Then
                    txtCorsamedia.Text = "39"
                ElseIf cboCategoria.SelectedIndex = 4 Then
                    txtCorsamedia.Text = "44"
                Else
                    txtCorsamedia.Text = "49"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The index order comes from popolaCombo. Index 0 (rope with counterweight) uses cboCHI and a
    ''' k of 0,45, and disables and clears cboZPerCento. Indexes 1 and 2 use cboZPerCento and set k
    ''' to 0. That k must be edited before ValidateForm passes, because it requires 0 &lt; k ≤ 1.
    ''' cboCHI is disabled here but keeps its selection, which is still saved. An index of -1, as
    ''' set by resettaDati, matches no case and changes nothing.
    ''' </summary>
    Private Sub cboTipoImpianto_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoImpianto.SelectionChanged
        Select Case cboTipoImpianto.SelectedIndex
            Case 0
                cboZPerCento.IsEnabled = False
                cboZPerCento.SelectedIndex = -1
                cboCHI.IsEnabled = True
                ' This literal uses a comma as the decimal separator, as the other numeric fields
                ' in this control do.
                txtk.Text = "0,45"
            Case 1
                cboCHI.IsEnabled = False
                cboZPerCento.IsEnabled = True
                txtk.Text = "0"
            Case 2
                cboCHI.IsEnabled = False
                cboZPerCento.IsEnabled = True
                txtk.Text = "0"
        End Select
    End Sub

    ''' <summary>
    ''' Setting cboTipoImpianto.SelectedIndex raises its SelectionChanged handler. That handler then
    ''' sets k and the enabled state of cboZPerCento and cboCHI.
    ''' </summary>
    Private Sub btnProspetto8_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto8.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_8.htm"
        frm.dimensionaFrm()
        Dim ris As Nullable(Of Boolean)
        ris = frm.ShowDialog()
        If ris = True Then
            cboTipoImpianto.SelectedIndex = LoadNum(frm.ValoreP)
        End If
    End Sub

    Private Sub cboZPerCento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboZPerCento.SelectionChanged

    End Sub

    Private Sub cboCHI_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCHI.SelectionChanged

    End Sub

    Private Sub cboQuadroComando_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboQuadroComando.SelectionChanged

    End Sub

    ''' <summary>
    ''' The speed choice and its help button are usable only while the inverter box is checked.
    ''' ValidateForm requires a speed only in that state.
    ''' </summary>
    Private Sub chkInverter_Checked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Checked
        cboVelocita.IsEnabled = True
        btnInverter.IsEnabled = True

    End Sub

    Private Sub chkInverter_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Unchecked
        cboVelocita.IsEnabled = False
        btnInverter.IsEnabled = False
        ' Clearing the selection makes the saved Velocita Codice 0 (-1 + 1), so a speed chosen
        ' earlier is not kept once the inverter is unchecked.
        cboVelocita.SelectedIndex = -1

    End Sub

    Private Sub cboVelocita_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVelocita.SelectionChanged

    End Sub

    ''' <summary>
    ''' Works like the other Prospetto buttons: a confirmed dialog value becomes the 0-based speed
    ''' index.
    ''' </summary>
    Private Sub btnInverter_Click(sender As Object, e As RoutedEventArgs) Handles btnInverter.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_Inverter.htm"
        frm.dimensionaFrm()
        Dim ris As Nullable(Of Boolean)
        ris = frm.ShowDialog()
        If ris = True Then
            cboVelocita.SelectedIndex = LoadNum(frm.ValoreP)
        End If
    End Sub

    ''' <summary>
    ''' Index 0 (incandescent) and index 1 (traditional fluorescent) disable and uncheck
    ''' chkSpegnimento. An index of -1 is also below 2, so a reset leaves the box disabled and
    ''' unchecked.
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
    ''' This handler has no Handles clause in this class. When it runs, it lets a digit through
    ''' unchanged, swallows every other character, and turns "." or "," into separatoreDecimale. So
    ''' a minus sign, and therefore a negative value, cannot be typed. Char.IsNumber accepts any
    ''' Unicode numeric character, not only 0–9.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As Windows.Input.TextCompositionEventArgs)

        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txt As TextBox = DirectCast(sender, TextBox)
            ' Assigning SelectedText replaces the current selection with the separator, so typing
            ' over a selected range also works.
            txt.SelectedText = separatoreDecimale
            ' After the assignment the inserted separator is left selected. Placing the caret at
            ' its end lets the next keystroke follow it instead of replacing it.
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' The item order here defines every index used elsewhere: the 1-based Codice values in the
    ''' XML, the category thresholds in btnProspetto7_Click, the cases in
    ''' cboTipoImpianto_SelectionChanged and the "&lt; 2" test for lighting. Reordering or inserting
    ''' items changes the meaning of saved codes. Each list is cleared first, so a repeated Loaded
    ''' event does not duplicate the items.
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
            ' Item text only. The stored value is the 1-based Codice, not this string.
            .Items.Add("1,5")
            .Items.Add("2")
        End With
    End Sub

    ''' <summary>
    ''' Restores the defaults: day counts of a non-leap year (February 28), one lift, no selections,
    ''' and a thousandths share of 1000. It is also the body of Azzera.
    ''' </summary>
    Private Sub resettaDati()
        txtDescrizione.Text = ""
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

        cboCategoria.SelectedIndex = -1

        txtP.Text = ""
        txtNumAscensori.Text = "1"
        chkCollegati.IsChecked = False

        txtNumCorse.Text = ""
        txtCorsa.Text = ""
        txtCorsamedia.Text = ""

        cboTipoImpianto.SelectedIndex = -1
        cboZPerCento.SelectedIndex = -1
        txtk.Text = ""
        cboCHI.SelectedIndex = -1

        cboQuadroComando.SelectedIndex = -1

        chkInverter.IsChecked = False
        ' Setting IsChecked to False when it is already False raises no Unchecked event, so the
        ' dependent controls are disabled here explicitly.
        cboVelocita.IsEnabled = False
        cboVelocita.SelectedIndex = -1
        btnInverter.IsEnabled = False

        cboTipoIlluminazione.SelectedIndex = -1
        chkSpegnimento.IsChecked = False

        txtEAltri.Text = ""
        txtFc.Text = "1000"
    End Sub

    ''' <summary>
    ''' Works only when the element has at least one child. Each Codice is reduced by 1 to become an
    ''' index, so a stored 0 gives -1, meaning no selection. Example: Categoria Codice 5 selects
    ''' index 4, "5A".
    ''' </summary>
    Private Sub caricaDati()
        If Not IsNothing(xmlElem) AndAlso xmlElem.NumChildren <> 0 Then
            ' In VB, numgg(12) creates 13 elements, indexes 0–12. Only 0–11 are used here, January
            ' to December.
            Dim numgg(12) As Double
            txtDescrizione.Text = XMLValueFromPath(xmlElem, "Descrizione")

            ' numgg starts all zero and is passed with the Numero_Giorni child. Its first twelve
            ' entries are then copied to the month fields in calendar order.
            XMLIncrementArrayByAttributes12(numgg, xmlElem.FindChild("Numero_Giorni"))
            txtGiorniGen.Text = numgg(0).ToString
            txtGiorniFeb.Text = numgg(1).ToString
            txtGiorniMar.Text = numgg(2).ToString
            txtGiorniApr.Text = numgg(3).ToString
            txtGiorniMag.Text = numgg(4).ToString
            txtGiorniGiu.Text = numgg(5).ToString
            txtGiorniLug.Text = numgg(6).ToString
            txtGiorniAgo.Text = numgg(7).ToString
            txtGiorniSet.Text = numgg(8).ToString
            txtGiorniOtt.Text = numgg(9).ToString
            txtGiorniNov.Text = numgg(10).ToString
            txtGiorniDic.Text = numgg(11).ToString

            cboCategoria.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Categoria|Codice")) - 1

            txtNumAscensori.Text = LoadNum(XMLValueFromPath(xmlElem, "Numero_Ascensori")).ToString
            chkCollegati.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "Collegati"))
            txtP.Text = LoadNum(XMLValueFromPath(xmlElem, "Portata")).ToString("F2")

            txtNumCorse.Text = LoadNum(XMLValueFromPath(xmlElem, "Numero_Corse")).ToString
            txtCorsa.Text = LoadNum(XMLValueFromPath(xmlElem, "Corsa")).ToString
            txtCorsamedia.Text = LoadNum(XMLValueFromPath(xmlElem, "Corsa_Media")).ToString

            cboTipoImpianto.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Tipo_Impianto|Codice")) - 1
            cboZPerCento.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Z_Per_Cento|Codice")) - 1
            ' "N02" shows k with two decimals in the current culture, for example 0,45.
            txtk.Text = LoadNum(XMLValueFromPath(xmlElem, "K")).ToString("N02")
            cboCHI.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Chi|Codice")) - 1

            cboQuadroComando.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Quadro_Comando|Codice")) - 1

            ' chkInverter is set before cboVelocita. If the stored inverter flag is False and the
            ' box is already unchecked, no event fires, so the disabled combo still receives its
            ' stored index.
            chkInverter.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "Inverter"))
            cboVelocita.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Velocita|Codice")) - 1

            ' The lighting index is set before spegnimento because its handler unchecks the box
            ' for indexes below 2. Setting the box afterwards restores the stored flag.
            cboTipoIlluminazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Illuminazione|Codice")) - 1
            chkSpegnimento.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "spegnimento"))

            txtEAltri.Text = LoadNum(XMLValueFromPath(xmlElem, "Altri_Sistemi")).ToString
            ' FC is stored as a fraction and shown in thousandths. Example: a stored 0.25 shows as
            ' 250. SalvaXMLMontacarichi divides by 1000 to reverse this.
            txtFc.Text = (LoadNum(XMLValueFromPath(xmlElem, "FC")) * 1000).ToString
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found, and False when the form is valid. Applica
    ''' inverts this result. Every check runs without returning early, so all messages and
    ''' highlights appear together. The twelve day fields are checked only if every other check
    ''' passed.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim daReturn As Boolean = False
        Dim datoNum As Single
        ' Earlier messages and highlights are cleared first, so a field fixed since the last
        ' attempt no longer shows as wrong.
        mVariabili.ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        txtP.Background = Brushes.White
        txtNumAscensori.Background = Brushes.White
        txtCorsamedia.Background = Brushes.White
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

        ' Combos are reset to a grey border with the style's default thickness. The error branches
        ' below set a salmon border 4 units thick, and ClearValue removes that local value.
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
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            daReturn = True
        End If

        If cboTipoImpianto.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo di impianto!")
            cboTipoImpianto.BorderBrush = Brushes.Salmon
            cboTipoImpianto.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        If cboCategoria.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Categoria d'uso!")
            cboCategoria.BorderBrush = Brushes.Salmon
            cboCategoria.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        datoNum = LoadNum(txtP.Text)
        If datoNum <= 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Portata!")
            txtP.Background = Brushes.Salmon
            daReturn = True
        End If

        datoNum = LoadNum(txtNumAscensori.Text)
        If datoNum <= 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Numero di ascensori con uguali caratteristiche!")
            txtNumAscensori.Background = Brushes.Salmon
            daReturn = True
        End If

        datoNum = LoadNum(txtCorsamedia.Text)
        ' The average travel is a percentage of the maximum travel, so the valid range is greater
        ' than 0 and at most 100.
        If datoNum <= 0 Or datoNum > 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Corsa media in percentuale rispetto alla corsa massima!")
            txtCorsamedia.Background = Brushes.Salmon
            daReturn = True
        End If

        datoNum = LoadNum(txtCorsa.Text)
        ' The maximum travel uses the same range, greater than 0 and at most 100.
        If datoNum <= 0 Or datoNum > 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Corsa massima!")
            txtCorsa.Background = Brushes.Salmon
            daReturn = True
        End If

        ' The balanced fraction is required only while the combo is enabled, which
        ' cboTipoImpianto_SelectionChanged allows only for plant types 1 and 2.
        If cboZPerCento.IsEnabled AndAlso cboZPerCento.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Frazione bilanciata della massa del supporto del carico!")
            cboZPerCento.BorderBrush = Brushes.Salmon
            cboZPerCento.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If


        datoNum = LoadNum(txtk.Text)
        ' k must be greater than 0 and at most 1. Example: 0,45 passes, while the 0 prefilled for
        ' plant types 1 and 2 is flagged.
        If datoNum <= 0 Or datoNum > 1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di bilanciamento della portata dell'impianto!")
            txtk.Background = Brushes.Salmon
            daReturn = True
        End If

        ' The efficiency choice is required only while enabled, which is only for plant type 0.
        If cboCHI.IsEnabled AndAlso cboCHI.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare l' Efficienza globale di sistema nella fase di movimento!")
            cboCHI.BorderBrush = Brushes.Salmon
            cboCHI.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        If cboQuadroComando.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Quadro di comando!")
            cboQuadroComando.BorderBrush = Brushes.Salmon
            cboQuadroComando.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        ' IsChecked is a Nullable(Of Boolean). In this test, an unchecked box skips the
        ' requirement just as a disabled combo does.
        If chkInverter.IsChecked AndAlso cboVelocita.IsEnabled AndAlso cboVelocita.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Fabbisogno aggiuntivo in presenza di inverter!")
            cboVelocita.BorderBrush = Brushes.Salmon
            cboVelocita.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        If cboTipoIlluminazione.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo di illuminazione!")
            cboTipoIlluminazione.BorderBrush = Brushes.Salmon
            cboTipoIlluminazione.BorderThickness = New Thickness(4.0)
            daReturn = True
        End If

        ' A share of zero or below is not an error: it is silently replaced with 1000, the whole
        ' share. Only values above 1000 are flagged.
        datoNum = LoadNum(txtFc.Text)
        If datoNum <= 0 Then
            txtFc.Text = "1000"
        ElseIf datoNum > 1000 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Quota millesimale!")
            txtFc.Background = Brushes.Salmon
            daReturn = True
        End If

        If Not daReturn Then
            ' Each month must be from 0 up to the limit GGMese gives for that month index, 0 for
            ' January to 11 for December. Zero days is allowed.
            If LoadNum(txtGiorniGen.Text) < 0 Or LoadNum(txtGiorniGen.Text) > GGMese(0) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Gennaio!")
                txtGiorniGen.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniFeb.Text) < 0 Or LoadNum(txtGiorniFeb.Text) > GGMese(1) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Febbraio!")
                txtGiorniFeb.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniMar.Text) < 0 Or LoadNum(txtGiorniMar.Text) > GGMese(2) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Marzo!")
                txtGiorniMar.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniApr.Text) < 0 Or LoadNum(txtGiorniApr.Text) > GGMese(3) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Aprile!")
                txtGiorniApr.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniMag.Text) < 0 Or LoadNum(txtGiorniMag.Text) > GGMese(4) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Maggio!")
                txtGiorniMag.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniGiu.Text) < 0 Or LoadNum(txtGiorniGiu.Text) > GGMese(5) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Giugno!")
                txtGiorniGiu.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniLug.Text) < 0 Or LoadNum(txtGiorniLug.Text) > GGMese(6) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Luglio!")
                txtGiorniLug.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniAgo.Text) < 0 Or LoadNum(txtGiorniAgo.Text) > GGMese(7) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Agosto!")
                txtGiorniAgo.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniSet.Text) < 0 Or LoadNum(txtGiorniSet.Text) > GGMese(8) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Settembre!")
                txtGiorniSet.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniOtt.Text) < 0 Or LoadNum(txtGiorniOtt.Text) > GGMese(9) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Ottobre!")
                txtGiorniOtt.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniNov.Text) < 0 Or LoadNum(txtGiorniNov.Text) > GGMese(10) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Novembre!")
                txtGiorniNov.Background = Brushes.Salmon
                daReturn = True
            End If

            If LoadNum(txtGiorniDic.Text) < 0 Or LoadNum(txtGiorniDic.Text) > GGMese(11) Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i mesi di Dicembre!")
                txtGiorniDic.Background = Brushes.Salmon
                daReturn = True
            End If
        End If

        Return daReturn
    End Function


    ''' <summary>
    ''' All existing children are removed and rebuilt in a fixed order, so nothing from an earlier
    ''' save survives. xmlElem must not be Nothing. Each coded choice is written as a child holding
    ''' Codice (index + 1) and Descrizione (the visible item text), so no selection is stored as
    ''' Codice 0.
    ''' </summary>
    Private Sub SalvaXMLMontacarichi()
        Dim numgg(12) As Double

        If xmlElem.NumChildren > 0 Then
            xmlElem.RemoveAllChildren()
        End If



        xmlElem.NewChild("Descrizione", txtDescrizione.Text)

        numgg(0) = LoadNum(txtGiorniGen.Text)
        numgg(1) = LoadNum(txtGiorniFeb.Text)
        numgg(2) = LoadNum(txtGiorniMar.Text)
        numgg(3) = LoadNum(txtGiorniApr.Text)
        numgg(4) = LoadNum(txtGiorniMag.Text)
        numgg(5) = LoadNum(txtGiorniGiu.Text)
        numgg(6) = LoadNum(txtGiorniLug.Text)
        numgg(7) = LoadNum(txtGiorniAgo.Text)
        numgg(8) = LoadNum(txtGiorniSet.Text)
        numgg(9) = LoadNum(txtGiorniOtt.Text)
        numgg(10) = LoadNum(txtGiorniNov.Text)
        numgg(11) = LoadNum(txtGiorniDic.Text)

        ' Writes the twelve day counts under Numero_Giorni. caricaDati reads them back through
        ' XMLIncrementArrayByAttributes12.
        XMLSaveArray12N(xmlElem, "Numero_Giorni", numgg)

        Dim nodoCategoria As Chilkat.Xml = xmlElem.NewChild("Categoria", "")
        ' The Integer Codice is converted implicitly to the string content of the new child.
        nodoCategoria.NewChild("Codice", cboCategoria.SelectedIndex + 1)
        nodoCategoria.NewChild("Descrizione", cboCategoria.Text)

        xmlElem.NewChild("Numero_Ascensori", ReplaceComma(txtNumAscensori.Text))
        ' Check boxes are written as the literal strings "True" or "False", which caricaDati reads
        ' back with LoadBool.
        xmlElem.NewChild("Collegati", IIf(chkCollegati.IsChecked, "True", "False"))
        xmlElem.NewChild("Portata", ReplaceComma(txtP.Text))

        ' "F02" and "N02" format with two decimals using the current culture's separators before
        ' ReplaceComma runs.
        xmlElem.NewChild("Numero_Corse", ReplaceComma(LoadNum(txtNumCorse.Text).ToString("F02")))
        ' ValidateForm limits Corsa and Corsa_Media to 100, so the "N02" format cannot add a
        ' thousands group separator here.
        xmlElem.NewChild("Corsa", ReplaceComma(LoadNum(txtCorsa.Text).ToString("N02")))
        xmlElem.NewChild("Corsa_Media", ReplaceComma(LoadNum(txtCorsamedia.Text).ToString("N02")))

        Dim nodoTipoImpianto As Chilkat.Xml = xmlElem.NewChild("Tipo_Impianto", "")
        nodoTipoImpianto.NewChild("Codice", cboTipoImpianto.SelectedIndex + 1)
        nodoTipoImpianto.NewChild("Descrizione", cboTipoImpianto.Text)

        Dim nodoZPerCento As Chilkat.Xml = xmlElem.NewChild("Z_Per_Cento", "")
        nodoZPerCento.NewChild("Codice", cboZPerCento.SelectedIndex + 1)
        nodoZPerCento.NewChild("Descrizione", cboZPerCento.Text)

        ' k is written as typed, with only ReplaceComma applied, unlike Corsa, which is
        ' reformatted first.
        xmlElem.NewChild("K", ReplaceComma(txtk.Text))

        Dim nodoCHI As Chilkat.Xml = xmlElem.NewChild("Chi", "")
        nodoCHI.NewChild("Codice", cboCHI.SelectedIndex + 1)
        nodoCHI.NewChild("Descrizione", cboCHI.Text)

        Dim nodoQuadroComando As Chilkat.Xml = xmlElem.NewChild("Quadro_Comando", "")
        nodoQuadroComando.NewChild("Codice", cboQuadroComando.SelectedIndex + 1)
        nodoQuadroComando.NewChild("Descrizione", cboQuadroComando.Text)

        xmlElem.NewChild("Inverter", IIf(chkInverter.IsChecked, "True", "False"))

        Dim nodoVelocita As Chilkat.Xml = xmlElem.NewChild("Velocita", "")
        nodoVelocita.NewChild("Codice", cboVelocita.SelectedIndex + 1)
        nodoVelocita.NewChild("Descrizione", cboVelocita.Text)

        Dim nodoTipoIlluminazione As Chilkat.Xml = xmlElem.NewChild("Illuminazione", "")
        nodoTipoIlluminazione.NewChild("Codice", cboTipoIlluminazione.SelectedIndex + 1)
        nodoTipoIlluminazione.NewChild("Descrizione", cboTipoIlluminazione.Text)

        xmlElem.NewChild("spegnimento", IIf(chkSpegnimento.IsChecked, "True", "False"))

        xmlElem.NewChild("Altri_Sistemi", ReplaceComma(txtEAltri.Text))
        ' The thousandths value is stored as a fraction. Example: 250 is written as 0.25 after
        ' ReplaceComma, and caricaDati multiplies it back to 250.
        xmlElem.NewChild("FC", ReplaceComma((LoadNum(txtFc.Text) / 1000).ToString))
    End Sub

    ''' <summary>
    ''' The XML is written only when Applica reports a valid form. Otherwise the messages and
    ''' highlights from ValidateForm stay visible and xmlElem is left untouched.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLMontacarichi()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when ValidateForm found no error. This function only validates and highlights;
    ''' it does not write to xmlElem.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim daReturn As Boolean = False
        If Not ValidateForm() Then
            daReturn = True 'chiude cmq
        End If
        Return daReturn
    End Function

    ''' <summary>
    ''' Only the fields are reset. xmlElem keeps its children until the next successful Salva.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
