' Edits the emission subsystem of a cooling ("Raffrescamento") system as a WPF form backed by a
' Chilkat XML tree. The host assigns xmlElemento. On Loaded the control moves to its
' Raffrescamento node, fills the combos, clears the fields and loads any Emissione child into
' them. Salva validates through Applica and, only if that passes, rewrites the Emissione node from
' the controls. Combo indexes are stored as 1-based codes, so the item order in popolaCombo is
' part of the stored format. Option Compare Text makes the string comparisons below, including the
' tag checks, case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports IXDEZA.mVariabili

Partial Public Class ucRaffEmissione
    Inherits UserControl

    ''' <summary>
    ''' Set by the host before Loaded, either to the node that owns Raffrescamento or to
    ''' Raffrescamento itself. Loaded and SalvaXMLEmissione may move it down to the Raffrescamento
    ''' node, so afterwards it can refer to a different node than the one passed in.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' The Emissione node being edited. It stays Nothing until Loaded finds one or
    ''' SalvaXMLEmissione creates it.
    ''' </summary>
    Dim xmlEmissione As Chilkat.Xml

    Private Sub ucRaffEmissione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not xmlElemento Is Nothing Then
            ' When the host passes a parent node, step into its Raffrescamento child. Its
            ' Emissione child may still be absent, which leaves xmlEmissione Nothing and the form
            ' blank.
            If xmlElemento.HasChildWithTag("Raffrescamento") Then
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If Not xmlElemento Is Nothing Then xmlEmissione = xmlElemento.GetChildWithTag("Emissione")
            ElseIf xmlElemento.Tag <> "Raffrescamento" Then
                ' With no Raffrescamento child and a different tag, an empty Raffrescamento child
                ' is added right away, so a later save has a node to put Emissione under.
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
            End If
        End If

        ' Order matters here. The combos need items before resettaDati can set SelectedIndex, and
        ' resettaDati blanks the form so it stays empty when there is no Emissione node to read.
        popolaCombo()
        resettaDati()
        LeggiDati()
    End Sub

    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        ' Index 0 is the standard method: the efficiency comes from the terminal table, so the box
        ' is locked and row 2 of grdDati is shown. Index 1 is manual entry, which unlocks the box
        ' and collapses that row to zero height. Index -1 changes neither.
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                txtRendimento.IsEnabled = False
                grdDati.RowDefinitions(2).Height = GridLength.Auto
            Case 1
                txtRendimento.IsEnabled = True
                grdDati.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Pixel)
        End Select

    End Sub

    Private Sub cboTipoTerminali_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoTerminali.SelectionChanged
        Dim iRend As Single
        ' Maps the terminal type to its tabulated efficiency; for example, index 3 gives 0.97 and
        ' index 5 gives 0.98. No selection writes 0, which ValidateForm rejects in standard mode.
        Select Case cboTipoTerminali.SelectedIndex
            Case 0
                iRend = 0.98
            Case 1, 2, 3, 4
                iRend = 0.97
            Case 5
                iRend = 0.98
            Case Else
                iRend = 0
        End Select
        txtRendimento.Text = iRend.ToString("N02")

    End Sub

    Private Sub cboFunzionamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFunzionamento.SelectionChanged

    End Sub

    Private Sub btnProspetto6_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto6.Click
        Dim nt As New frmProspettoNew
        nt.NomeFile = "11300-3_Prospetto_6.htm"
        nt.dimensionaFrm()
        ' ShowDialog returns a nullable Boolean, and only an explicit True applies the pick.
        ' ValoreP is parsed into a 0-based index of cboTipoTerminali, which fires that combo's
        ' handler and so also sets the efficiency.
        Dim dr = nt.ShowDialog
        If dr Then
            Dim iInd As String = nt.ValoreP
            cboTipoTerminali.SelectedIndex = LoadNum(iInd)
        End If

    End Sub

    Private Sub btnProspetto8_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto8.Click
        Dim nt As New frmProspettoNew
        nt.NomeFile = "11300-3_Prospetto_8.htm"
        nt.dimensionaFrm()
        Dim dr = nt.ShowDialog
        If dr Then
            ' N00 shows the picked value rounded to a whole number with group separators.
            txtFabbisogniEle.Text = LoadNum(nt.ValoreP).ToString("N00")
        End If
    End Sub


    ''' <summary>
    ''' Only digits and the two separators pass; a minus sign is rejected, so negative values
    ''' cannot be typed. A typed separator is entered as separatoreDecimale at the caret.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As Input.TextCompositionEventArgs)
        ' Only the first character of the composition is checked. Char.IsNumber also accepts
        ' non-ASCII numeric characters.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            If e.Text = "." Or e.Text = "," Then
                Dim tb As TextBox = CType(sender, TextBox)
                ' Assigning SelectedText inserts the separator at the caret, overwriting any
                ' selected text, and the caret is then moved past it. Setting Handled keeps the
                ' typed character itself from also being inserted.
                tb.SelectedText = separatoreDecimale
                tb.CaretIndex = tb.SelectionStart + tb.SelectionLength
                e.Handled = True
            Else
                e.Handled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' SalvaXMLEmissione writes index + 1 as Codice, LeggiDati subtracts 1, and the
    ''' cboTipoTerminali handler keys its efficiencies by the same indexes. Clearing first avoids
    ''' duplicate items if Loaded fires again.
    ''' </summary>
    Private Sub popolaCombo()
        With cboOrigineDati
            .Items.Clear()
            .Items.Add("UNI/TS 11300-3:2010 5.2.3")
            .Items.Add("Inserimento manuale")
        End With

        With cboTipoTerminali
            .Items.Clear()
            .Items.Add("Ventilconvettori idronici")
            .Items.Add("Terminali ad espansione diretta, unità interne sistemi split,ecc.")
            .Items.Add("Armadi autonomi, ventilconvettori industriali posti in ambiente, travi fredde")
            .Items.Add("Bocchette in sistemi ad aria canalizzata,anemostati, diffusori lineari a soffitto, terminali sistemi a dislocamento")
            .Items.Add("Pannelli isolati annegati a pavimento")
            .Items.Add("Pannelli isolati annegati a soffitto")
        End With

        With cboFunzionamento
            .Items.Clear()
            ' Index 0 means no fan; ValidateForm selects it when the electric demand is zero.
            .Items.Add("(Assente)")
            .Items.Add(gArrayFunzVentilatore(0))
            .Items.Add(gArrayFunzVentilatore(1))
        End With

    End Sub

    Private Sub resettaDati()
        txtDescrizione.Text = ""
        ' Selecting the standard origin fires its handler, which locks the efficiency box. The
        ' efficiency text is cleared only after the terminal combo is reset, so nothing its
        ' handler wrote survives.
        cboOrigineDati.SelectedIndex = 0
        cboTipoTerminali.SelectedIndex = -1
        txtRendimento.Text = ""
        txtFabbisogniEle.Text = ""
        cboFunzionamento.SelectedIndex = -1
        txtPotenzaTotaleTerminali.Text = ""
    End Sub

    Private Sub LeggiDati()
        If Not xmlEmissione Is Nothing Then
            txtDescrizione.Text = XMLValueFromPath(xmlEmissione, "Descrizione")
            ' Codes are stored 1-based, so a code of 0 yields index -1, meaning no selection. The
            ' origin is restored first so its handler lays out the grid before the dependent
            ' fields are filled.
            cboOrigineDati.SelectedIndex = LoadNum(XMLValueFromPath(xmlEmissione, "Origine_Dei_Dati|Codice")) - 1
            ' Tipo_Terminali is written only in standard mode, so it is read back only then.
            If cboOrigineDati.SelectedIndex = 0 Then cboTipoTerminali.SelectedIndex = LoadNum(XMLValueFromPath(xmlEmissione, "Tipo_Terminali|Codice")) - 1
            ' Restoring the terminal type fires its handler, which overwrites the efficiency with
            ' the table value. Reading Rendimento_Emissione afterwards puts the stored value back.
            txtRendimento.Text = LoadNum(XMLValueFromPath(xmlEmissione, "Rendimento_Emissione")).ToString("N02")
            ' F2 gives two decimals without group separators, unlike the N formats used elsewhere.
            txtFabbisogniEle.Text = LoadNum(XMLValueFromPath(xmlEmissione, "Fabbisogni_Elettrici")).ToString("F2")
            txtPotenzaTotaleTerminali.Text = LoadNum(XMLValueFromPath(xmlEmissione, "Potenza_Totale_Terminali")).ToString("F2")
            cboFunzionamento.SelectedIndex = LoadNum(XMLValueFromPath(xmlEmissione, "Funzionamento_Ventilatore|Codice")) - 1
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found. Every check runs even after a failure, so
    ''' all messages and highlights appear together.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErrore As Boolean = False
        Dim dFloatVal As Single
        ' Upper limit accepted for the electric demand of the terminals.
        Dim dIntegerVal As Long = 9999999

        ' Messages and highlights left from a previous run are cleared before checking again.
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtRendimento.Background = Brushes.White
        txtPotenzaTotaleTerminali.Background = Brushes.White
        txtFabbisogniEle.Background = Brushes.White


        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderThickness = New Thickness(1)
        cboTipoTerminali.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoTerminali.BorderThickness = New Thickness(1)

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione del sottosistema!")
            txtDescrizione.Background = Brushes.Salmon
            bErrore = True
        End If

        If cboOrigineDati.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            bErrore = True
        End If

        If cboOrigineDati.SelectedIndex = 0 AndAlso cboTipoTerminali.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di terminali!")
            cboTipoTerminali.BorderBrush = Brushes.Salmon
            cboTipoTerminali.BorderThickness = New Thickness(4)
            bErrore = True
        End If

        ' Manual mode: the efficiency must lie in (0, 1]. Standard mode only requires a
        ' non-zero value from the table.
        If Not cboOrigineDati.SelectedIndex = 0 Then
            dFloatVal = LoadNum(txtRendimento.Text)
            ' For example, 0.95 passes, while 0, a negative number or 1.05 is an error.
            If dFloatVal <= 0 Or dFloatVal > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento!")
                txtRendimento.Background = Brushes.Salmon
                bErrore = True
            End If
        Else
            If LoadNum(txtRendimento.Text) = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Prospetto!")
                txtRendimento.Background = Brushes.Salmon
                bErrore = True
            End If
        End If

        ' Terminal power may be zero; only negative values are errors.
        dFloatVal = LoadNum(txtPotenzaTotaleTerminali.Text)
        If dFloatVal < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica complessiva dei terminali di emissione!")
            txtPotenzaTotaleTerminali.Background = Brushes.Salmon
            bErrore = True
        End If

        dFloatVal = LoadNum(txtFabbisogniEle.Text)

        ' Accepts values from 0 to 9999999.
        If dFloatVal < 0 Or dFloatVal > dIntegerVal Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fabbisogni elettrici dei terminali!")
            txtFabbisogniEle.Background = Brushes.Salmon
            bErrore = True
        End If

        ' Zero electric demand forces the fan combo to (Assente), even when other checks have
        ' failed.
        If dFloatVal = 0 Then
            cboFunzionamento.SelectedIndex = 0
        End If

        Return bErrore

    End Function
    ''' <summary>
    ''' Finds or creates the Emissione node when none is held yet. When one already exists, its
    ''' children are removed so the save replaces the content rather than appending duplicates.
    ''' </summary>
    Private Sub SalvaXMLEmissione()
        If xmlEmissione Is Nothing Then
            If Not xmlElemento Is Nothing Then
                ' A node tagged Impianto is first replaced by its Raffrescamento child, which is
                ' created if missing. Any other node is used directly as the parent of Emissione.
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Raffrescamento") Then
                        xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")

                    End If
                End If
                If xmlElemento.HasChildWithTag("Emissione") Then
                    xmlEmissione = xmlElemento.GetChildWithTag("Emissione")
                Else
                    xmlEmissione = xmlElemento.NewChild("Emissione", "")
                End If

            End If
        Else
            If xmlEmissione.NumChildren > 0 Then xmlEmissione.RemoveAllChildren()
        End If

        If Not xmlEmissione Is Nothing Then

            xmlEmissione.NewChild("Descrizione", txtDescrizione.Text)
            Dim xmlOrigine As Chilkat.Xml = xmlEmissione.NewChild("Origine_Dei_Dati", "")
            ' Codes are SelectedIndex + 1, so a combo with no selection is stored as 0, which
            ' LeggiDati reads back as no selection.
            xmlOrigine.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
            xmlOrigine.NewChild("Descrizione", cboOrigineDati.Text)
            ' The terminal type is saved only in standard mode, matching LeggiDati.
            If cboOrigineDati.SelectedIndex = 0 Then
                Dim xmlTipoT As Chilkat.Xml = xmlEmissione.NewChild("Tipo_Terminali", "")
                xmlTipoT.NewChild("Codice", cboTipoTerminali.SelectedIndex + 1)
                xmlTipoT.NewChild("Descrizione", cboTipoTerminali.Text)
            End If
            xmlEmissione.NewChild("Rendimento_Emissione", ReplaceComma(txtRendimento.Text))
            xmlEmissione.NewChild("Fabbisogni_Elettrici", ReplaceComma(txtFabbisogniEle.Text))
            xmlEmissione.NewChild("Potenza_Totale_Terminali", ReplaceComma(txtPotenzaTotaleTerminali.Text))
            Dim xmlFunz As Chilkat.Xml = xmlEmissione.NewChild("Funzionamento_Ventilatore", Nothing)
            xmlFunz.NewChild("Codice", cboFunzionamento.SelectedIndex + 1)
            xmlFunz.NewChild("Descrizione", cboFunzionamento.Text)

        End If
    End Sub
    Public Sub Salva()

        ' Applica returns True only when validation found no error, so the XML is rewritten only
        ' for a valid form. The success message uses level 2, while errors use level 0.
        If Applica() Then
            SalvaXMLEmissione()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Inverts ValidateForm, so True means the form is valid. Because it is public, the host can
    ''' validate without saving.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bErr As Boolean = False
        If Not ValidateForm() Then bErr = True

        Return bErr
    End Function

    ''' <summary>
    ''' Clears the controls only; the XML keeps its content until the next Salva.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
