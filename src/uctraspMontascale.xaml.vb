' Provides a WPF input panel for a lift installation: monthly operating days, category, capacity,
' travel, stops, plant type, balancing coefficient, control panel, inverter, lighting, other
' systems and a thousandths share. On Loaded it fills the combo boxes, resets every field to its
' default, and then copies values from xmlElem if that element is set. Salva runs ValidateForm
' through Applica. Only when no errors are found does it rebuild xmlElem's children from the
' fields, so xmlElem is the state shared between loading and saving. Option Compare Text makes the
' string comparisons below case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Public Class ucTraspMontascale
    ''' <summary>
    ''' The element the panel reads on Loaded and fully rewrites on Salva. It must be assigned
    ''' before the control loads for its data to appear. SalvaXMLMontascale uses it without a null
    ''' check.
    ''' </summary>
    Public xmlElem As Chilkat.Xml
    ''' <summary>
    ''' The order matters. The combos get their items first so that the SelectedIndex assignments
    ''' have items to select. resettaDati runs before caricaDati, so an element with no children
    ''' leaves the defaults in place.
    ''' </summary>
    Private Sub ucTraspMontascale_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        popolaCombo()

        resettaDati()

        If xmlElem IsNot Nothing Then caricaDati()

    End Sub


    Private Sub cboCategoria_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCategoria.SelectionChanged

    End Sub

    ''' <summary>
    ''' Opens the table page in a modal dialog. Only a True result applies the choice. A False or
    ''' Nothing result from ShowDialog leaves the category unchanged. ValoreP is used directly as
    ''' the zero-based combo index, without the -1 offset that caricaDati applies to stored codes.
    ''' </summary>
    Private Sub btnProspetto9_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto9.Click

        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_9.htm"

        frm.dimensionaFrm()

        Dim res = frm.ShowDialog
        If res Then
            cboCategoria.SelectedIndex = LoadNum(frm.ValoreP)
        End If

    End Sub

    Private Sub cboTipoImpianto_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoImpianto.SelectionChanged

    End Sub

    ''' <summary>
    ''' Same flow as btnProspetto9_Click, using a different table page and the plant-type combo.
    ''' </summary>
    Private Sub btnProspetto10_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto10.Click

        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-6_Prospetto_10.htm"

        frm.dimensionaFrm()

        Dim res = frm.ShowDialog
        If res Then
            cboTipoImpianto.SelectedIndex = LoadNum(frm.ValoreP)
        End If

    End Sub

    Private Sub cboQuadroComando_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboQuadroComando.SelectionChanged

    End Sub

    Private Sub chkInverter_Checked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Checked

    End Sub

    Private Sub chkInverter_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkInverter.Unchecked

    End Sub

    ''' <summary>
    ''' Indices 0 and 1 are the two fluorescent options, and -1 is no selection. For these the
    ''' switch-off box is disabled and unchecked. Halogen (2) and LED (3) enable it but keep its
    ''' current state.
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
    ''' Filters typed text. Digits pass through unchanged. A '.' or ',' is replaced by
    ''' separatoreDecimale at the selection, and the caret moves after it. For example, typing ','
    ''' at the end of "12" inserts the separator after "12". The original keystroke is then marked
    ''' handled so it is not inserted as well. Every other character is blocked.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim t As TextBox = sender
            t.SelectedText = separatoreDecimale
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Each list is cleared before filling so that a repeated Loaded event does not duplicate
    ''' items. The item order defines the codes saved to XML, which are index + 1. Reordering the
    ''' items changes the meaning of stored data.
    ''' </summary>
    Private Sub popolaCombo()

        With cboCategoria
            .Items.Clear()
            .Items.Add("1H")
            .Items.Add("2H")
            .Items.Add("3H")
            .Items.Add("4H")
        End With

        With cboTipoImpianto
            .Items.Clear()
            .Items.Add("Impianti elettrici ad aderenza con argano")
            .Items.Add("Impianto elettrico ad argano agganciato")
            .Items.Add("Impianto elettrico con gruppo motoriduttore a bordo")
            .Items.Add("Impianti idraulici")
        End With

        With cboQuadroComando
            .Items.Clear()
            .Items.Add("a relè e relative segnalazioni")
            .Items.Add("con microprocessore e relative segnalazioni")
        End With

        With cboTipoIlluminazione
            .Items.Clear()
            .Items.Add("con lampade fluorescenti tradizionali")
            .Items.Add("con lampade fluorescenti ad alta efficienza")
            .Items.Add("con lampade alogene")
            .Items.Add("a led")
        End With
    End Sub

    ''' <summary>
    ''' The day defaults are month lengths with a 28-day February. Stops default to 2, the lowest
    ''' value ValidateForm accepts. Fc defaults to 1000, which is saved as 1 because
    ''' SalvaXMLMontascale divides by 1000.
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
        txtCorsa.Text = ""

        txtNumFermate.Text = "2"

        cboTipoImpianto.SelectedIndex = -1
        txtk.Text = ""

        cboQuadroComando.SelectedIndex = -1
        chkInverter.IsChecked = False

        cboTipoIlluminazione.SelectedIndex = -1
        chkSpegnimento.IsChecked = False

        txtEAltri.Text = ""

        txtFc.Text = "1000"

    End Sub

    ''' <summary>
    ''' NumChildren is used as a Boolean, so an element with zero children skips loading and the
    ''' defaults stay. Dim values(12) creates indices 0 to 12, and only 0 to 11 are shown.
    ''' </summary>
    Private Sub caricaDati()
        If xmlElem IsNot Nothing Then
            If xmlElem.NumChildren Then
                Dim values(12) As Double

                txtDescrizione.Text = XMLValueFromPath(xmlElem, "Descrizione")


                Dim xmlVal As Chilkat.Xml = xmlElem.FindChild("Numero_Giorni")
                ' values starts at all zeros, so the month boxes show whatever the helper adds
                ' from the Numero_Giorni node.
                XMLIncrementArrayByAttributes12(values, xmlVal)

                txtGiorniGen.Text = values(0).ToString
                txtGiorniFeb.Text = values(1).ToString
                txtGiorniMar.Text = values(2).ToString
                txtGiorniApr.Text = values(3).ToString
                txtGiorniMag.Text = values(4).ToString
                txtGiorniGiu.Text = values(5).ToString
                txtGiorniLug.Text = values(6).ToString
                txtGiorniAgo.Text = values(7).ToString
                txtGiorniSet.Text = values(8).ToString
                txtGiorniOtt.Text = values(9).ToString
                txtGiorniNov.Text = values(10).ToString
                txtGiorniDic.Text = values(11).ToString


                ' Codes are stored 1-based. For example, code 3 selects index 2 ("3H"), and a code
                ' of 0 gives -1, which means no selection.
                cboCategoria.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Categoria|Codice")) - 1

                txtP.Text = LoadNum(XMLValueFromPath(xmlElem, "Portata")).ToString
                ' "N02" gives two decimals with group separators. Portata and Numero_Fermate use
                ' the default number text instead.
                txtCorsa.Text = LoadNum(XMLValueFromPath(xmlElem, "Corsa")).ToString("N02")

                txtNumFermate.Text = LoadNum(XMLValueFromPath(xmlElem, "Numero_Fermate")).ToString

                cboTipoImpianto.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Tipo_Impianto|Codice")) - 1

                txtk.Text = LoadNum(XMLValueFromPath(xmlElem, "K")).ToString("N02")

                cboQuadroComando.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Quadro_Comando|Codice")) - 1
                chkInverter.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "Inverter"))

                ' The lighting type is set before spegnimento, so any clearing done by
                ' cboTipoIlluminazione_SelectionChanged happens before the stored switch-off value
                ' is applied.
                cboTipoIlluminazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlElem, "Illuminazione|Codice")) - 1
                chkSpegnimento.IsChecked = LoadBool(XMLValueFromPath(xmlElem, "spegnimento"))

                ' "F2" gives two decimals without group separators.
                txtEAltri.Text = LoadNum(XMLValueFromPath(xmlElem, "Altri_Sistemi")).ToString("F2")

                ' FC is stored as a fraction and shown in thousandths. For example, 0.25 is
                ' displayed as 250.
                txtFc.Text = (LoadNum(XMLValueFromPath(xmlElem, "FC")) * 1000).ToString

            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found, which is the inverse of a usual IsValid
    ''' result. Applica negates it. Each failing check adds a message to ucMsg and marks its control
    ''' in salmon. Later checks still run, so all errors in a pass are reported together.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        ValidateForm = False

        ' Clears the messages and highlights from the previous run first, so fields that are now
        ' correct lose their old mark.
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White

        txtP.Background = Brushes.White
        txtNumFermate.Background = Brushes.White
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


        ' Restores the combo borders to a grey brush. ClearValue lets the thickness return to its
        ' style or default value before any are re-marked.
        cboTipoImpianto.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoImpianto.ClearValue(Control.BorderThicknessProperty)
        cboCategoria.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboCategoria.ClearValue(Control.BorderThicknessProperty)

        cboQuadroComando.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboQuadroComando.ClearValue(Control.BorderThicknessProperty)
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

        ' A Single holds each parsed number in turn, and comparisons use it.
        Dim val As Single

        val = LoadNum(txtP.Text)
        If val <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Portata!")
            txtP.Background = Brushes.Salmon
            ValidateForm = True
        End If

        val = LoadNum(txtNumFermate.Text)
        ' Accepted ranges are: stops 2 to 100, travel above 0 up to 100, and coefficient k above 0
        ' up to 1.0 inclusive. For example, a k of 1.2 or 0 is rejected.
        If val < 2 Or val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Numero fermate!")
            txtNumFermate.Background = Brushes.Salmon
            ValidateForm = True
        End If

        val = LoadNum(txtCorsa.Text)
        If val <= 0 Or val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Corsa massima!")
            txtCorsa.Background = Brushes.Salmon
            ValidateForm = True
        End If

        val = LoadNum(txtk.Text)
        If val <= 0 Or val > 1.0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di bilanciamento della portata dell'impianto!")
            txtk.Background = Brushes.Salmon
            ValidateForm = True
        End If

        If cboQuadroComando.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Quadro di comando!")
            cboQuadroComando.BorderBrush = Brushes.Salmon
            cboQuadroComando.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If
        If cboTipoIlluminazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di illuminazione!")
            cboTipoIlluminazione.BorderBrush = Brushes.Salmon
            cboTipoIlluminazione.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        ' A zero, negative or unparsed share is not an error. It is silently reset to 1000. Only
        ' values above 1000 are flagged.
        val = LoadNum(txtFc.Text)
        If val <= 0 Then
            txtFc.Text = "1000"
        Else
            If val > 1000 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per al Quota millesimale!")
                txtFc.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If


        ' The month checks run only when every earlier check passed. A wrong day count is
        ' therefore reported only after the other errors are fixed. Each month must lie between 0
        ' and GGMese for that zero-based month index.
        If ValidateForm = False Then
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
        End If
    End Function

    ''' <summary>
    ''' Removes all existing children and writes them again in a fixed order, so nodes not written
    ''' here are lost. Combo codes are SelectedIndex + 1, matching the -1 that caricaDati applies.
    ''' Portata, K and Altri_Sistemi are stored from the raw text through ReplaceComma. Corsa and
    ''' Numero_Fermate are first reparsed and reformatted with two decimals.
    ''' </summary>
    Private Sub SalvaXMLMontascale()

        Dim values(12) As Double

        If xmlElem.NumChildren > 0 Then xmlElem.RemoveAllChildren()

        xmlElem.NewChild("Descrizione", txtDescrizione.Text)

        values(0) = LoadNum(txtGiorniGen.Text)
        values(1) = LoadNum(txtGiorniFeb.Text)
        values(2) = LoadNum(txtGiorniMar.Text)
        values(3) = LoadNum(txtGiorniApr.Text)
        values(4) = LoadNum(txtGiorniMag.Text)
        values(5) = LoadNum(txtGiorniGiu.Text)
        values(6) = LoadNum(txtGiorniLug.Text)
        values(7) = LoadNum(txtGiorniAgo.Text)
        values(8) = LoadNum(txtGiorniSet.Text)
        values(9) = LoadNum(txtGiorniOtt.Text)
        values(10) = LoadNum(txtGiorniNov.Text)
        values(11) = LoadNum(txtGiorniDic.Text)


        ' Stores the twelve day counts under Numero_Giorni. caricaDati reads them back from that
        ' node.
        XMLSaveArray12N(xmlElem, "Numero_Giorni", values)


        Dim xmlVal As Chilkat.Xml
        xmlVal = xmlElem.NewChild("Categoria", "")
        ' Codes are 1-based, and each Descrizione stores the visible item text next to its code.
        xmlVal.NewChild("Codice", cboCategoria.SelectedIndex + 1)
        xmlVal.NewChild("Descrizione", cboCategoria.Text)

        xmlElem.NewChild("Portata", ReplaceComma(txtP.Text))
        xmlElem.NewChild("Corsa", ReplaceComma(LoadNum(txtCorsa.Text).ToString("N02")))
        xmlElem.NewChild("Numero_Fermate", ReplaceComma(LoadNum(txtNumFermate.Text).ToString("N02")))

        xmlVal = xmlElem.NewChild("Tipo_Impianto", "")
        xmlVal.NewChild("Codice", cboTipoImpianto.SelectedIndex + 1)
        xmlVal.NewChild("Descrizione", cboTipoImpianto.Text)

        xmlElem.NewChild("K", ReplaceComma(txtk.Text))

        xmlVal = xmlElem.NewChild("Quadro_Comando", "")
        xmlVal.NewChild("Codice", cboQuadroComando.SelectedIndex + 1)
        xmlVal.NewChild("Descrizione", cboQuadroComando.Text)

        ' Written as the literal text "True" or "False", which caricaDati reads back with
        ' LoadBool.
        xmlElem.NewChild("Inverter", IIf(chkInverter.IsChecked, "True", "False"))

        xmlVal = xmlElem.NewChild("Illuminazione", "")
        xmlVal.NewChild("Codice", cboTipoIlluminazione.SelectedIndex + 1)
        xmlVal.NewChild("Descrizione", cboTipoIlluminazione.Text)
        xmlElem.NewChild("spegnimento", IIf(chkSpegnimento.IsChecked, "True", "False"))


        xmlElem.NewChild("Altri_Sistemi", ReplaceComma(txtEAltri.Text))
        ' Converts thousandths back to a fraction. For example, 250 is saved as 0.25, and the 1000
        ' default is saved as 1.
        xmlElem.NewChild("FC", ReplaceComma((LoadNum(txtFc.Text) / 1000).ToString))

    End Sub

    ''' <summary>
    ''' Writes to xmlElem only after validation succeeds. On failure, xmlElem is left as it was, and
    ''' ucMsg shows the errors with the offending fields highlighted.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            SalvaXMLMontascale()
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the form is valid. It can be called alone to validate, and to apply the FC
    ''' reset to 1000, without writing XML.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If ValidateForm() = False Then
            Applica = True
        End If

    End Function

    ''' <summary>
    ''' Restores the default field values only, without changing xmlElem.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub


End Class
