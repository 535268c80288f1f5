' Dialog that edits the general calculation data of the shared project XML (xmlProgetto):
' calculation method, calculation surfaces, building type, construction type and a building code.
' On load it fills the four combo boxes from global arrays, then selects entries from the
' Dati_Generali node. OK runs validateForm, and only if every combo has a selection does salvaXML
' write the values back into Dati_Generali in place, updating existing children or creating them,
' before closing with DialogResult True. Close sets DialogResult False and leaves the XML
' untouched.
Imports System.Windows

Public Class wndDatiAPE


    Private Sub wndDatiAPE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' inizializza must run first: it clears and refills the combos and resets every selection
        ' to -1, so caricaDati's indices then point into the refilled lists.
        inizializza()
        caricaDati()
    End Sub 'wndDatiAPE_Loaded

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        If validateForm() Then
            Call salvaXML()
            Me.DialogResult = True
        Else
            MessageBox.Show("Inserire tutti i campi.", "IXDEZAnet", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub 'btnOk_Click

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.DialogResult = False
    End Sub 'btnClose_Click

    ''' <summary>
    ''' Items follow array order, so a combo index equals the array index and that mapping is what
    ''' gets stored in the XML.
    ''' </summary>
    Private Sub inizializza()
        Dim i As Integer

        cboMetodoDiCalcolo.Items.Clear()
        For i = 0 To UBound(gMetodoDiCalcolo)
            cboMetodoDiCalcolo.Items.Add(gMetodoDiCalcolo(i))
        Next i

        cboSuperficiDiCalcolo.Items.Clear()
        For i = 0 To UBound(gSuperficiDiCalcolo)
            cboSuperficiDiCalcolo.Items.Add(gSuperficiDiCalcolo(i))
        Next i

        cboTipologiaEdilizia.Items.Clear()
        For i = 0 To UBound(gArrayTipologiaEdilizia)
            cboTipologiaEdilizia.Items.Add(gArrayTipologiaEdilizia(i))
        Next i

        cboTipologiaCostruttiva.Items.Clear()
        For i = 0 To UBound(gArrayTipologiaCostruttiva)
            cboTipologiaCostruttiva.Items.Add(gArrayTipologiaCostruttiva(i))
        Next i

        ' With no stored data, the combos start empty, so validateForm fails until the user picks
        ' each one.
        cboMetodoDiCalcolo.SelectedIndex = -1
        cboSuperficiDiCalcolo.SelectedIndex = -1
        cboTipologiaEdilizia.SelectedIndex = -1
        cboTipologiaCostruttiva.SelectedIndex = -1
        txtCodiceEdificioE7.Text = ""
    End Sub 'inizializza

    Private Sub caricaDati()
        Dim xTemp As Chilkat.Xml

        ' Nothing is loaded unless Dati_Generali exists and already holds Metodo_Di_Calcolo;
        ' otherwise the blank state from inizializza stays.
        If xmlProgetto IsNot Nothing Then
            xTemp = xmlProgetto.FindChild("Dati_Generali")

            If xTemp IsNot Nothing Then
                If xTemp.HasChildWithTag("Metodo_Di_Calcolo") Then
                    ' Method and surfaces are stored as 1-based Codice values, e.g. Codice 2
                    ' selects index 1; the two building types are stored as the raw 0-based index
                    ' and used unchanged.
                    cboMetodoDiCalcolo.SelectedIndex = LoadNum(XMLValueFromPath(xTemp, "Metodo_Di_Calcolo|Codice")) - 1
                    cboSuperficiDiCalcolo.SelectedIndex = LoadNum(XMLValueFromPath(xTemp, "Superfici_Di_Calcolo|Codice")) - 1
                    cboTipologiaEdilizia.SelectedIndex = LoadNum(xTemp.GetChildContent("Tipologia_Edilizia"))
                    cboTipologiaCostruttiva.SelectedIndex = LoadNum(xTemp.GetChildContent("Tipologia_Costruttiva"))
                    txtCodiceEdificioE7.Text = XMLValueFromPath(xTemp, "Codice_Edificio_E7")
                End If 'Metodo di calcolo esiste in xml
            End If

        End If
        xTemp = Nothing
    End Sub 'caricaDati

    ''' <summary>
    ''' Writes into xmlProgetto in memory only; with no Dati_Generali node nothing is saved.
    ''' </summary>
    Private Sub salvaXML()
        Dim xTemp As Chilkat.Xml
        Dim xTemp1 As Chilkat.Xml

        If xmlProgetto IsNot Nothing Then
            xTemp = xmlProgetto.FindChild("Dati_Generali")

            If xTemp IsNot Nothing Then
                ' When Metodo_Di_Calcolo exists the other children are assumed present and
                ' updated; otherwise all five are created, which is the first save for this
                ' project.
                If xTemp.HasChildWithTag("Metodo_Di_Calcolo") Then
                    xTemp1 = xTemp.GetChildWithTag("Metodo_Di_Calcolo")
                    ' Saved as index + 1 to match the 1-based Codice read back in caricaDati;
                    ' Descrizione keeps the visible item text beside it.
                    xTemp1.UpdateChildContent("Codice", cboMetodoDiCalcolo.SelectedIndex + 1)
                    xTemp1.UpdateChildContent("Descrizione", cboMetodoDiCalcolo.Text)

                    xTemp1 = xTemp.GetChildWithTag("Superfici_Di_Calcolo")
                    xTemp1.UpdateChildContent("Codice", cboSuperficiDiCalcolo.SelectedIndex + 1)
                    xTemp1.UpdateChildContent("Descrizione", cboSuperficiDiCalcolo.Text)

                    xTemp.UpdateChildContent("Tipologia_Edilizia", cboTipologiaEdilizia.SelectedIndex)
                    xTemp.UpdateChildContent("Tipologia_Costruttiva", cboTipologiaCostruttiva.SelectedIndex)
                    xTemp.UpdateChildContent("Codice_Edificio_E7", Trim(txtCodiceEdificioE7.Text))
                Else
                    xTemp1 = xTemp.NewChild("Metodo_Di_Calcolo", Nothing)
                    xTemp1.NewChild("Codice", cboMetodoDiCalcolo.SelectedIndex + 1)
                    xTemp1.NewChild("Descrizione", cboMetodoDiCalcolo.Text)

                    xTemp1 = xTemp.NewChild("Superfici_Di_Calcolo", Nothing)
                    xTemp1.NewChild("Codice", cboSuperficiDiCalcolo.SelectedIndex + 1)
                    xTemp1.NewChild("Descrizione", cboSuperficiDiCalcolo.Text)

                    xTemp.NewChild("Tipologia_Edilizia", cboTipologiaEdilizia.SelectedIndex)
                    xTemp.NewChild("Tipologia_Costruttiva", cboTipologiaCostruttiva.SelectedIndex)
                    xTemp.NewChild("Codice_Edificio_E7", Trim(txtCodiceEdificioE7.Text))
                End If
            End If


        End If
        xTemp = Nothing
    End Sub 'salvaXML

    ''' <summary>
    ''' Only the four combos are checked; the building code text box may be saved empty.
    ''' </summary>
    Private Function validateForm() As Boolean
        validateForm = True

        ' Every border is first reset to the normal grey, thin style so a field fixed since the
        ' last attempt loses its red highlight.
        cboMetodoDiCalcolo.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboMetodoDiCalcolo.BorderThickness = New System.Windows.Thickness(1)
        cboSuperficiDiCalcolo.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboSuperficiDiCalcolo.BorderThickness = New System.Windows.Thickness(1)
        cboTipologiaEdilizia.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboTipologiaEdilizia.BorderThickness = New System.Windows.Thickness(1)
        cboTipologiaCostruttiva.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboTipologiaCostruttiva.BorderThickness = New System.Windows.Thickness(1)


        ' Each check is independent, so all missing fields are highlighted at once rather than
        ' stopping at the first one.
        If cboMetodoDiCalcolo.SelectedIndex = -1 Then
            cboMetodoDiCalcolo.BorderBrush = Media.Brushes.Salmon
            cboMetodoDiCalcolo.BorderThickness = New Thickness(4)
            validateForm = False
        End If

        If cboSuperficiDiCalcolo.SelectedIndex = -1 Then
            cboSuperficiDiCalcolo.BorderBrush = Media.Brushes.Salmon
            cboSuperficiDiCalcolo.BorderThickness = New Thickness(4)
            validateForm = False
        End If

        If cboTipologiaEdilizia.SelectedIndex = -1 Then
            cboTipologiaEdilizia.BorderBrush = Media.Brushes.Salmon
            cboTipologiaEdilizia.BorderThickness = New Thickness(4)
            validateForm = False
        End If

        If cboTipologiaCostruttiva.SelectedIndex = -1 Then
            cboTipologiaCostruttiva.BorderBrush = Media.Brushes.Salmon
            cboTipologiaCostruttiva.BorderThickness = New Thickness(4)
            validateForm = False
        End If
    End Function 'validateForm
End Class 'wndDatiAPE
