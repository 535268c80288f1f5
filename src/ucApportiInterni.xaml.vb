' Edits one internal heat-gain entry stored under the "Apporti_Termici_Interni" child of
' xmlElemento. On load the control fills both combos from global arrays, resets the fields, reads
' any saved entry, and then applies the defaults that depend on destination of use. The bCarica
' flag is set during that sequence. Internal gains come from floor area and unit count, using
' either a quadratic formula or a per-area global value. Salva validates through Applica and
' ValidateForm, and only when validation passes does it rewrite the Apporto node from the
' controls.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Chilkat
Public Class ucApportiInterni
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Upper bound used by ValidateForm: area must be above 0 and at most this value, and latent
    ''' gains must stay below it.
    ''' </summary>
    Private Const MassimoNumeroConsentito = 9999999
    ''' <summary>
    ''' True only while Loaded runs, so origin changes made during loading do not trigger
    ''' calcolaApportiInterni directly.
    ''' </summary>
    Private bCarica As Boolean

    Private Sub ucApportiInterni_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        bCarica = True
        popolaCombo()
        resetta()
        caricaDati()
        cmbDestinazioneUsoClick()
        bCarica = False
    End Sub

    Private Sub cboDestinazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDestinazione.SelectionChanged
        ' Any index below 2 triggers this, including -1 when resetta clears the selection. In
        ' caricaDati the saved latent value is assigned after the combo, so the stored value
        ' replaces this default.
        If cboDestinazione.SelectedIndex < 2 Then
            txtApportiLatenti.Text = "250,00"
        End If
        cmbDestinazioneUsoClick()
    End Sub

    Private Sub cboOrigine_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigine.SelectionChanged
        cmbDestinazioneUsoClick()
        If bCarica Then Exit Sub
        calcolaApportiInterni()
    End Sub

    Private Sub btnFindApportiLat_Click(sender As Object, e As RoutedEventArgs) Handles btnFindApportiLat.Click
        ' Takes a per-area value from the prospect dialog and scales it by floor area. For
        ' example, 2.5 × 100 m² gives 250.
        Dim frmT As New frmProspettoNew()
        frmT.NomeFile = "11300-1_Prospetto_E3.htm"
        frmT.dimensionaFrm()
        Dim ris As Boolean? = frmT.ShowDialog()
        If ris Then
            Dim valore As Single = LoadNum(frmT.ValoreP)
            Dim area As Single = LoadNum(txtArea.Text)
            txtApportiLatenti.Text = valore * area
        End If
    End Sub

    Private Sub txtNumUnita_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtNumUnita.ValueChanged
        calcolaApportiInterni()
    End Sub

    ''' <summary>
    ''' Digits pass through unchanged. Either "." or "," is replaced by separatoreDecimale at the
    ''' caret and the keystroke is swallowed. Every other character is blocked.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf (e.Text = "." Or e.Text = ",") Then
            Dim txt As TextBox = DirectCast(sender, TextBox)
            txt.SelectedText = separatoreDecimale
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Global gains are editable only in an NC zone, and are always disabled when origin index 0 is
    ''' selected. For origin 0, a default per-area value is chosen by destination. For example,
    ''' destination 5 gives 8, shown as 8.00. Destinations 0 and 1 leave Appo at 0, which blanks the
    ''' field so the area formula applies.
    ''' </summary>
    Private Sub cmbDestinazioneUsoClick()
        Dim Appo As Integer
        If xmlzona Is Nothing Then Exit Sub
        If SiamoInZonaNC(xmlzona) Then
            txtApportiGlobali.IsEnabled = True
        Else
            txtApportiGlobali.IsEnabled = False
        End If
        If cboOrigine.SelectedIndex = 0 Then
            txtApportiGlobali.IsEnabled = False
            Select Case cboDestinazione.SelectedIndex
                Case 2, 3, 13
                    Appo = 6
                Case 4, 5, 6, 8
                    Appo = 8
                Case 7, 9
                    Appo = 10
                Case 10
                    Appo = 5
                Case 11, 12
                    Appo = 4
                Case 0 : 'finestre
                Case 1 : 'locali commerciali
            End Select
            If Appo <> 0 Then
                txtApportiGlobali.Text = Format(Appo, "0.00")
            Else
                txtApportiGlobali.Text = ""
            End If
            calcolaApportiInterni()
        Else
            Select Case cboDestinazione.SelectedIndex
                Case 0 : 'finestre
                Case 1 : 'locali commerciali
            End Select
        End If
    End Sub

    ''' <summary>
    ''' In the GOCE (NC) case the control hides two grid rows, forces origin index 1 and locks it,
    ''' and makes internal gains read-only so they come only from global gains. Otherwise the
    ''' destination is restored from RecuperaDestinazioneUso, with 99 mapped to 0.
    ''' </summary>
    Private Sub resetta()
        Dim nuovaGOCE As Boolean = SiamoInZonaNC(xmlElemento)
        txtDescrizione.Text = ""
        cboOrigine.SelectedIndex = 0
        cboDestinazione.SelectedIndex = -1

        txtApportiGlobali.Text = ""
        txtNumUnita.Value = 1
        txtArea.Text = ""

        txtApportiInterni.Text = (0).ToString("0.00")
        txtApportiLatenti.Text = ""
        Dim app As Integer = RecuperaDestinazioneUso()
        If Not nuovaGOCE Then
            If cboDestinazione.SelectedIndex = -1 Then
                ' Only fills an empty selection.
                cboDestinazione.SelectedIndex = IIf(app = 99, 0, app)
            End If
            txtApportiGlobali.IsReadOnly = True
        Else
            grdPrima.RowDefinitions(2).Height = New GridLength(0)
            grdSeconda.RowDefinitions(1).Height = New GridLength(0)
            cboOrigine.SelectedIndex = 1
            cboOrigine.IsEnabled = False
            txtApportiGlobali.IsReadOnly = False
            txtApportiInterni.IsReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Item order defines the codes: the saved Codice is always the combo index plus 1.
    ''' </summary>
    Private Sub popolaCombo()
        cboOrigine.Items.Clear()
        cboDestinazione.Items.Clear()
        For i As Integer = 0 To garrayCampoApplicazione.Count - 1
            cboOrigine.Items.Add(garrayCampoApplicazione(i))
        Next
        For i As Integer = 0 To garrayDestUso.Count - 1
            cboDestinazione.Items.Add(garrayDestUso(i))
        Next
    End Sub

    ''' <summary>
    ''' A unit count of 0 is treated as 1.
    ''' </summary>
    Private Sub calcolaApportiInterni()
        Dim area As Single = LoadNum(txtArea.Text)
        Dim valore As Single
        Dim n_unita As Integer = CInt(LoadNum(txtNumUnita.Text))
        If n_unita = 0 Then
            n_unita = 1
        End If
        If cboOrigine.SelectedIndex = 0 Then
            If cboDestinazione.SelectedIndex = 0 Or
                cboDestinazione.SelectedIndex = 1 Then
                ' Per-unit gains are 7.987A − 0.0353A² up to 120 m², and a flat 450 above that.
                ' For A = 100 this gives 798.7 − 353 = 445.70. With 2 units the total is 891.40,
                ' and the global value is 891.40 / 200 = 4.46.
                If area <= 120 Then
                    txtApportiInterni.Text = (7.987 * area - 0.0353 * area ^ 2).ToString("N02")
                Else
                    txtApportiInterni.Text = "450,00"
                End If
                ' With zero area the formula has already produced 0,00, so the function stops here
                ' instead of dividing by zero.
                If area = 0 Then Exit Sub
                txtApportiInterni.Text = Math.Round(LoadNum(txtApportiInterni.Text) * n_unita, 2).ToString("N02")
                txtApportiGlobali.Text = (LoadNum(txtApportiInterni.Text) / (area * n_unita)).ToString("N02")
            Else
                valore = LoadNum(txtApportiGlobali.Text)
                ' Otherwise gains are global × area × units. For example, 6 × 80 × 1 = 480.00.
                txtApportiInterni.Text = (valore * area * n_unita).ToString("N02")
            End If
        Else
            valore = LoadNum(txtApportiGlobali.Text)
            txtApportiInterni.Text = (valore * area * n_unita).ToString("N02")
        End If
    End Sub

    ''' <summary>
    ''' Every check runs even after a failure, so the user sees all messages at once, and each bad
    ''' field is shaded salmon.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErr As Boolean = False
        Dim nuovaGOCE As Boolean = SiamoInZonaNC(xmlElemento)
        ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        txtNumUnita.Background = Brushes.White
        txtArea.Background = Brushes.White
        txtApportiLatenti.Background = Brushes.White
        txtApportiInterni.Background = Brushes.White

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bErr = True
        End If

        Dim singolo As Single
        ' Units must be between 1 and 9999 outside GOCE. A bad value is reset to 1 but is still
        ' reported as an error.
        If Not nuovaGOCE Then       'GOCE non richiede un numero di unita'
            If txtNumUnita.Value <= 0 Or txtNumUnita.Value > 9999 Then
                ucMsg.NuovoMessaggio(0, "Inserire il numero di unità immobiliari!")
                txtNumUnita.Text = "1"
                txtNumUnita.Background = Brushes.Salmon
                bErr = True
            End If
        End If

        singolo = LoadNum(txtArea.Text)
        If singolo <= 0 Or singolo > MassimoNumeroConsentito Then
            ucMsg.NuovoMessaggio(0, "Inserire la superficie utile di pavimento!")
            txtArea.Background = Brushes.Salmon
            bErr = True
        End If

        singolo = LoadNum(txtApportiLatenti.Text)
        If singolo >= MassimoNumeroConsentito Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per gli apporti interni latenti!")
            txtApportiLatenti.Background = Brushes.Salmon
            bErr = True
        End If

        ' If no other errors were found, one recalculation is attempted. A result that is still
        ' zero fails validation with shading only and no message.
        If bErr = False Then
            If LoadNum(txtApportiInterni.Text) = 0 Then calcolaApportiInterni()
            If LoadNum(txtApportiInterni.Text) = 0 Then
                txtApportiInterni.Background = Brushes.Salmon
                bErr = True
            End If
        End If

        ValidateForm = Not bErr
    End Function

    ''' <summary>
    ''' Only the first child of the container is read. Codice values are 1-based and are converted
    ''' back to combo indexes.
    ''' </summary>
    Private Sub caricaDati()
        If xmlElemento Is Nothing Then Exit Sub
        Dim xmlT As Chilkat.Xml = xmlElemento.GetChildWithTag("Apporti_Termici_Interni")
        Dim xmlO As Chilkat.Xml
        If Not xmlT Is Nothing Then
            xmlT = xmlT.FirstChild()
            If Not xmlT Is Nothing Then
                txtDescrizione.Text = xmlT.GetChildContent("Descrizione")
                xmlO = xmlT.GetChildWithTag("Origine_Dei_Dati")
                If Not xmlO Is Nothing Then _
                    cboOrigine.SelectedIndex = LoadNum(xmlO.GetChildContent("Codice")) - 1
                xmlO = xmlT.GetChildWithTag("Destinazione_Uso")
                If Not xmlO Is Nothing Then _
                    cboDestinazione.SelectedIndex = LoadNum(xmlO.GetChildContent("Codice")) - 1
                txtApportiGlobali.Text = LoadNum(xmlT.GetChildContent("Apporti_Globali")).ToString("N02")
                txtNumUnita.Value = CInt(LoadNum(xmlT.GetChildContent("Numero_Unita")))
                txtArea.Text = LoadNum(xmlT.GetChildContent("Superficie_Utile_Di_Pavimento")).ToString("N02")
                txtApportiInterni.Text = LoadNum(xmlT.GetChildContent("Apporti_Interni")).ToString("N02")
                txtApportiLatenti.Text = LoadNum(xmlT.GetChildContent("Apporti_Latenti")).ToString("N02")
            End If
        End If
        xmlO = Nothing
        xmlT = Nothing
    End Sub

    ''' <summary>
    ''' Creates the container if it is missing. An existing Apporto is emptied and refilled, so at
    ''' most one entry is written.
    ''' </summary>
    Private Sub salvaXmlApporti()
        If xmlElemento Is Nothing Then Exit Sub
        If Not xmlElemento.HasChildWithTag("Apporti_Termici_Interni") Then _
            xmlElemento.NewChild("Apporti_Termici_Interni", "")
        Dim xmlT As Chilkat.Xml = xmlElemento.GetChildWithTag("Apporti_Termici_Interni")
        If Not xmlT Is Nothing Then
            If xmlT.HasChildWithTag("Apporto") Then
                xmlT = xmlT.GetChildWithTag("Apporto")
                xmlT.RemoveAllChildren()
            Else
                xmlT = xmlT.NewChild("Apporto", "")
            End If
            ' Heating and cooling flags are always written as True.
            xmlT.NewChild("Riscaldamento", "True")
            xmlT.NewChild("Raffrescamento", "True")
            Dim xmlO As Chilkat.Xml = xmlT.NewChild("Origine_Dei_Dati", "")
            xmlO.NewChild("Codice", cboOrigine.SelectedIndex + 1)
            xmlO.NewChild("Descrizione", cboOrigine.SelectedValue)
            xmlT.NewChild("Descrizione", txtDescrizione.Text)

            Dim xmlD As Chilkat.Xml = xmlT.NewChild("Destinazione_Uso", "")
            xmlD.NewChild("Codice", cboDestinazione.SelectedIndex + 1)
            xmlD.NewChild("Descrizione", cboDestinazione.SelectedValue)
            xmlT.NewChild("Apporti_Globali", ReplaceComma(txtApportiGlobali.Text))
            ' Numeric values are rounded to 2 decimals and passed through ReplaceComma before
            ' storage.
            xmlT.NewChild("Numero_Unita", ReplaceComma(txtNumUnita.Value))
            xmlT.NewChild("Superficie_Utile_Di_Pavimento", ReplaceComma(Math.Round(LoadNum(txtArea.Text), 2)))
            xmlT.NewChild("Apporti_Interni", ReplaceComma(Math.Round(LoadNum(txtApportiInterni.Text), 2)))
            xmlT.NewChild("Apporti_Latenti", ReplaceComma(Math.Round(LoadNum(txtApportiLatenti.Text), 2)))
        End If
        xmlT = Nothing
    End Sub

    ''' <summary>
    ''' The XML is changed only when validation passes, and success is reported with message type 2.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            salvaXmlApporti()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' bErr ends up True exactly when ValidateForm passes, so Applica returns True for valid input.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bErr As Boolean = False
        If ValidateForm() Then bErr = True
        Return bErr
    End Function

    ''' <summary>
    ''' Clears only the controls and leaves xmlElemento untouched. It always returns True.
    ''' </summary>
    Public Function Azzera() As Boolean
        resetta()
        Return True
    End Function

End Class
