' Checks the conventional APE form before it is used and builds one XML block per zone for the
' document being produced. ValidateForm clears earlier messages and highlights, then runs every
' field check and every generator-list check. It collects a message for each failure instead of
' stopping at the first one. CaricaUnitaImmobiliari reads the zones under Requisiti_Minimi in
' xmlResPEr and appends a unitaImmobiliare child to the node it is given. With Option Compare
' Text, all string comparisons here, including the "True" tests, ignore case.
Option Compare Text

Imports Chilkat

Imports System.Windows
Imports System.Windows.Media
Imports System.Collections.ObjectModel

Imports IXDEZA.mVariabili
Imports IXDEZA.mGlobalFunctions
Imports IXDEZA.mFunctionXml

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Returns True when at least one check failed, so a caller should continue only on False; the
    ''' messages and Salmon highlights stay on screen to guide the user.
    ''' </summary>
    Public Function ValidateForm() As Boolean
        Dim errore As Boolean = False
        Dim num As Single

        ' Every highlight is reset first, so fields corrected since the previous run are no longer
        ' marked.
        ucMsg.CancellaMessaggi()
        txtNumUnita.Background = Brushes.White
        txtIndirizzo.Background = Brushes.White
        txtPiano.Background = Brushes.White
        txtInterno.Background = Brushes.White
        txtLatGis.Background = Brushes.White
        txtLongGIS.Background = Brushes.White
        txtAnno.Background = Brushes.White
        txtCAP.Background = Brushes.White
        txtComune.Background = Brushes.White
        txtDataSopral.Background = Brushes.White
        txtData.Background = Brushes.White

        ' txtAltro is marked through its border rather than its background, so the reset restores
        ' the grey 1-pixel border that the error path thickens to 4.
        txtAltro.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        txtAltro.BorderThickness = New Thickness(1.0)

        ' The number of units is required only when optOggetto3 is checked; an empty value counts
        ' as 0 and fails.
        If optOggetto3.IsChecked Then
            num = txtNumUnita.Value.GetValueOrDefault()
            If num = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire il Numero di unità immobiliari!")
                txtNumUnita.Background = Brushes.Salmon
                errore = True
            End If
        End If
        ' The free-text reason is required only when optMotivazione6 is selected.
        If optMotivazione6.IsChecked AndAlso txtAltro.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire Altro!")
            txtAltro.BorderBrush = Brushes.Salmon
            txtAltro.BorderThickness = New Thickness(4.0)
            errore = True
        End If
        If txtIndirizzo.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire l'Indirizzo!")
            txtIndirizzo.Background = Brushes.Salmon
            errore = True
        End If
        If txtPiano.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire il Piano!")
            txtPiano.Background = Brushes.Salmon
            errore = True
        End If
        If txtInterno.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire l'Interno!")
            txtInterno.Background = Brushes.Salmon
            errore = True
        End If
        If txtLatGis.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Latidudine coordinate GIS!")
            txtLatGis.Background = Brushes.Salmon
            errore = True
        End If
        If txtLongGIS.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Longitudine coordinate GIS!")
            txtLongGIS.Background = Brushes.Salmon
            errore = True
        End If

        ' The year must lie in 1000..2100 inclusive, so "2024" passes while "999" or "2101" fails.
        num = LoadNum(txtAnno.Text)
        If num < 1000 Or num > 2100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'Anno!")
            txtAnno.Background = Brushes.Salmon
            errore = True
        End If

        ' The postcode is only checked to be nonzero, not checked for length or format.
        num = LoadNum(txtCAP.Text)
        If num = 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il CAP!")
            txtCAP.Background = Brushes.Salmon
            errore = True
        End If
        If txtComune.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire il Comune catasto!")
            txtComune.Background = Brushes.Salmon
            errore = True
        End If

        ' The survey date is checked only when the first entry of cmbSopralluoghi is selected.
        ' Like txtData below, the test only looks for a "/", so "1/2" passes and "12-03-2020"
        ' fails.
        If cmbSopralluoghi.SelectedIndex = 0 Then
            Dim s As String = txtDataSopral.Text
            If InStr(1, s, "/") = 0 Then
                ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!")
                txtDataSopral.Background = Brushes.Salmon
                errore = True
            End If
        End If

        If InStr(1, txtData.Text, "/") = 0 Then
            ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!")
            txtData.Background = Brushes.Salmon
            errore = True
        End If

        ' Each service's generator list is checked only when its flag in common is set. An empty
        ' list is an error. The loop reports the first incomplete generator with one message and
        ' exits. Because Or does not short-circuit, all four fields are read for each entry.
        If common.APECH Then
            If lstRiscaldamento.Count > 0 Then
                For i As Integer = 0 To lstRiscaldamento.Count - 1
                    If lstRiscaldamento(i).ServizioH = "" Or lstRiscaldamento(i).Impianto = "" Or lstRiscaldamento(i).Vettore = "" Or lstRiscaldamento(i).PotNom = 0 Then
                        ucMsg.NuovoMessaggio(0, "Attenzione: i generatori per il riscaldamento non sono stati correttamente definiti!")
                        errore = True
                        Exit For
                    End If
                Next
            Else
                ucMsg.NuovoMessaggio(0, "Attenzione: non sono stati inseriti generatori per il riscaldamento!")
                errore = True
            End If
        End If

        If common.APECW Then
            If lstAcs.Count > 0 Then
                For i As Integer = 0 To lstAcs.Count - 1
                    If lstAcs(i).ServizioW = "" Or lstAcs(i).Impianto = "" Or lstAcs(i).Vettore = "" Or lstAcs(i).PotNom = 0 Then
                        ucMsg.NuovoMessaggio(0, "Attenzione: i generatori per l'acqua calda sanitaria non sono stati correttamente definiti!")
                        errore = True
                        Exit For
                    End If
                Next
            Else
                ucMsg.NuovoMessaggio(0, "Attenzione: non sono stati inseriti generatori per l'acqua calda sanitaria!")
                errore = True
            End If
        End If

        If common.APECC Then
            If lstRaffrescamento.Count > 0 Then
                For i As Integer = 0 To lstRaffrescamento.Count - 1
                    If lstRaffrescamento(i).ServizioC = "" Or lstRaffrescamento(i).Impianto = "" Or lstRaffrescamento(i).Vettore = "" Or lstRaffrescamento(i).PotNom = 0 Then
                        ucMsg.NuovoMessaggio(0, "Attenzione: i generatori per il raffrescamento non sono stati correttamente definiti!")
                        errore = True
                        Exit For
                    End If
                Next
            Else
                ucMsg.NuovoMessaggio(0, "Attenzione: non sono stati inseriti generatori per il raffrescamento!")
                errore = True
            End If
        End If

        Return errore
    End Function

    ''' <summary>
    ''' The zone's id becomes the unit description, and the service flags and energy figures are
    ''' copied from the zone's subnodes into the new element.
    ''' </summary>
    Private Sub CaricaUnitaImmobiliari(xn As Chilkat.Xml)
        Dim xmlzone, xmlSotto As Chilkat.Xml
        xmlzone = XMLPointerToPath(xmlResPEr, "Requisiti_Minimi")

        xmlSotto = XMLPointerToPath(xmlzone, "Zona")
        ' The loop visits every following sibling of the first Zona through NextSibling, whatever
        ' its tag, until none remains.
        Do Until xmlSotto Is Nothing
            Dim node, nodeSub As Chilkat.Xml

            node = xn.NewChild("unitaImmobiliare", "")

            node.NewChild("descrizione", xmlSotto.GetAttrValue("id"))
            nodeSub = node.NewChild("serviziEnergeticiPresenti", "")
            ' Winter heating is always written as "1". Each other service is "1" only when its
            ' Incluso text equals "True", compared case-insensitively; any other or empty value
            ' gives "0".
            nodeSub.NewChild("climatizzazioneInvernale", "1")
            nodeSub.NewChild("climatizzazioneEstiva", IIf(XMLValueFromPath(xmlSotto, "Raffrescamento|Incluso") = "True", "1", "0"))
            nodeSub.NewChild("ventilazioneMeccanica", IIf(XMLValueFromPath(xmlSotto, "Ventilazione|Incluso") = "True", "1", "0"))
            nodeSub.NewChild("produzioneAcquaCaldaSanitaria", IIf(XMLValueFromPath(xmlSotto, "Acqua_Calda_Sanitaria|Incluso") = "True", "1", "0"))
            nodeSub.NewChild("illuminazione", IIf(XMLValueFromPath(xmlSotto, "Illuminazione|Incluso") = "True", "1", "0"))
            nodeSub.NewChild("trasportoPersoneCose", IIf(XMLValueFromPath(xmlSotto, "Trasporto|Incluso") = "True", "1", "0"))

            ' Each value goes through LoadNum and then ReplaceComma before being written, so the
            ' element holds the parsed number rather than the raw node text.
            node.NewChild("EPglren", ReplaceComma(LoadNum(XMLValueFromPath(xmlSotto, "ApeConvenzionale|EPglren"))))
            node.NewChild("EPglnrenRifStandard", ReplaceComma(LoadNum(XMLValueFromPath(xmlSotto, "Globale|EpRif"))))
            node.NewChild("superficieUtile", ReplaceComma(LoadNum(XMLValueFromPath(xmlSotto, "ApeConvenzionale|Superficie"))))

            xmlSotto = xmlSotto.NextSibling()
        Loop
        ' The loop ends with xmlSotto already Nothing; the assignment just makes the release of
        ' the reference explicit.
        xmlSotto = Nothing
    End Sub

End Class
