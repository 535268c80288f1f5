' Edits a single value between 0 and 1, stored as Rendimento_Erogazione, together with a data
' origin chosen in a combo, inside a Chilkat XML tree. On load the control moves xmlElemento to
' the Acqua_Calda_Sanitaria node, fills the combo with defaults, and then overwrites them with any
' saved Erogazione values. Salva validates through Applica and ValidateForm and only then rebuilds
' the Erogazione node. Azzera clears the inputs, and both the load and reset paths set the shared
' common.NWE to 1.0.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucAcsErogazione
    ''' <summary>
    ''' Loaded and the save routine reassign this field to the Acqua_Calda_Sanitaria child, so
    ''' afterwards it no longer refers to the node it held before.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml

    Private xmlErogazione As Chilkat.Xml

#Region "EVENTI"

    Private Sub ucErogazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If Not xmlElemento Is Nothing Then
            If xmlElemento.HasChildWithTag("Acqua_Calda_Sanitaria") Then
                xmlElemento = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")

                If Not xmlElemento Is Nothing Then
                    ' Without an Erogazione child, xmlErogazione stays Nothing, caricaDati keeps
                    ' the defaults, and the node is created on save.
                    xmlErogazione = xmlElemento.GetChildWithTag("Erogazione")
                End If

            ElseIf xmlElemento.Tag <> "Acqua_Calda_Sanitaria" Then
                ' Any other node gets a new, empty Acqua_Calda_Sanitaria child. A node that
                ' already is Acqua_Calda_Sanitaria is kept, and its Erogazione child is looked up
                ' only at save time.
                xmlElemento = xmlElemento.NewChild("Acqua_Calda_Sanitaria", "")
            End If
        End If

        ' Defaults must come first so that caricaDati can overwrite them; reversing the calls
        ' would reset loaded data to 1.00 and origin index 1.
        inizializza()

        caricaDati()

    End Sub

    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        Dim selezione As Integer = cboOrigineDati.SelectedIndex

        Select Case selezione
            Case 0
                ' Index 0 forces 1.00 and locks the box. The -1 set by resettaDati matches no case
                ' and leaves the enabled state as it was.
                txtErogazione.Text = (1).ToString("N02")
                txtErogazione.IsEnabled = False

            Case 1
                'calcolata'
                txtErogazione.IsEnabled = True

        End Select
    End Sub

    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        ' Sono accettati solo numeri, '.' ',' 
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            With CType(sender, TextBox)
                .SelectedText = common.separatoreDecimale
                .CaretIndex = .SelectionStart + .SelectionLength
            End With
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub

#End Region 'EVENTI

#Region "FUNZIONI E PROCEDURE"

    Private Sub resettaDati()
        cboOrigineDati.SelectedIndex = -1
        txtErogazione.Text = String.Empty

        common.NWE = 1.0
    End Sub

    Private Sub inizializza()
        Me.txtErogazione.Text = (1).ToString("N02")
        common.NWE = 1.0

        'ORIGINE DEI DATI'
        With cboOrigineDati
            .Items.Clear()

            ' UBound is the last index, so every entry is added; the Items.Clear above prevents
            ' duplicates on reload.
            For i = 0 To UBound(common.gArrayACSOrigineDatiErogazione)
                .Items.Add(common.gArrayACSOrigineDatiErogazione(i))
            Next

            .SelectedIndex = 1
        End With

    End Sub

#Region "salvataggio e caricamento dei dati"

    Private Sub caricaDati()

        ' The efficiency is read after the origin, so the 1.00 forced by selecting index 0 is then
        ' replaced by the stored value.
        If Not xmlErogazione Is Nothing Then
            Dim xmlTemp1 As Chilkat.Xml
            'caso semplice'

            'ORIGINE DEI DATI'
            xmlTemp1 = xmlErogazione.GetChildWithTag("Origine_Dei_Dati")
            If Not xmlTemp1 Is Nothing Then
                ' Codes are stored one-based: Codice 2 selects index 1, mirroring the +1 applied
                ' when saving.
                cboOrigineDati.SelectedIndex = mGlobalFunctions.LoadNum(xmlTemp1.GetChildContent("Codice")) - 1
            End If

            'EROGAZIONE'
            txtErogazione.Text = mGlobalFunctions.LoadNum(xmlErogazione.GetChildContent("Rendimento_Erogazione")).ToString("N02")

            xmlTemp1 = Nothing
        End If

    End Sub

    Private Sub SalvaXMLErogazioneACS()

        If xmlErogazione Is Nothing Then
            If Not xmlElemento Is Nothing Then
                ' Only an Impianto node is moved down to its Acqua_Calda_Sanitaria child; any
                ' other node is used directly as the parent of Erogazione.
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Acqua_Calda_Sanitaria") Then
                        xmlElemento = xmlElemento.NewChild("Acqua_Calda_Sanitaria", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Erogazione") Then
                    xmlErogazione = xmlElemento.GetChildWithTag("Erogazione")
                Else
                    xmlErogazione = xmlElemento.NewChild("Erogazione", "")
                End If
            End If
        End If

        ' The node is rebuilt on every save, so earlier children are discarded.
        If xmlErogazione.NumChildren > 0 Then
            xmlErogazione.RemoveAllChildren()
        End If

        Dim xmlTemp1 As Chilkat.Xml

        'caso semplice'

        'ORIGINE DEI DATI'
        xmlTemp1 = xmlErogazione.NewChild("Origine_Dei_Dati", "")
        ' With no selection (-1), this writes Codice 0 and an empty Descrizione.
        xmlTemp1.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)

        If cboOrigineDati.SelectedIndex = -1 Then
            xmlTemp1.NewChild("Descrizione", "")
        Else
            xmlTemp1.NewChild("Descrizione", common.gArrayACSOrigineDatiErogazione(cboOrigineDati.SelectedIndex))
        End If

        'EROGAZIONE'
        xmlErogazione.NewChild("Rendimento_Erogazione", ReplaceComma(Me.txtErogazione.Text))

        xmlTemp1 = Nothing

    End Sub

#End Region 'salvataggio e caricamento dei dati

#Region "controlli"

    Private Function ValidateForm() As Boolean
        Dim ChkError As Boolean = False

        ' Earlier highlights and messages are reset so that only this run's errors stay marked.
        ucMsg.CancellaMessaggi()
        Me.txtErogazione.Background = Brushes.White
        Me.cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboOrigineDati.ClearValue(Control.BorderThicknessProperty)

        'ORIGINE DEI DATI'
        If cboOrigineDati.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati dell'erogazione!")
            Me.cboOrigineDati.BorderBrush = Brushes.Salmon
            Me.cboOrigineDati.BorderThickness = New Thickness(4)
            ChkError = True
        End If

        'EROGAZIONE'
        Dim Temp As Single

        ' Zero, which includes an empty box, gets its own message; values below 0 or above 1 get
        ' the range message.
        Temp = mGlobalFunctions.LoadNum(txtErogazione.Text)
        'CHECK: obbligatorio inserire un valore tra 0 e 1'
        If Temp = 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire l'erogazione!")
            txtErogazione.Background = Brushes.Salmon
            ChkError = True

            'CHECK 2: se il valore e' diverso da zero, allora controllo che sia nel range [0,1]
        ElseIf Temp < 0 Or Temp > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'erogazione!")
            txtErogazione.Background = Brushes.Salmon
            ChkError = True
        End If

        If Not ChkError Then
            ' A valid entry is rewritten with three decimals in the current culture, e.g. 0.95
            ' becomes 0.950 where '.' is the separator.
            txtErogazione.Text = Temp.ToString("N03")
        End If

        Return ChkError
    End Function

#End Region 'controlli

#End Region 'FUNZIONI E PROCEDURE

#Region "FUNZIONI CHIAMABILI PER I BOTTONI ESTERNI"

    Public Sub Salva()
        ' Applica returns True when ValidateForm found no error, so the XML is written only for
        ' valid input.
        If Applica() Then

            SalvaXMLErogazioneACS()

            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")

        End If
    End Sub

    Public Function Applica() As Boolean
        Dim ChkError As Boolean = False

        If Not ValidateForm() Then
            ChkError = True
        End If

        Return ChkError
    End Function

    Public Sub Azzera()
        ' Only the inputs are cleared; the XML keeps its content until the next Salva.
        resettaDati()
    End Sub
#End Region 'FUNZIONI CHIAMABILI PER I BOTTONI ESTERNI

End Class
