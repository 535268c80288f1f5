' Checks the entries of a WPF form before it is accepted and reports every problem in one pass. It
' first clears the shared message list in mVariabili.ucMsg and resets every highlighted control to
' its neutral look. It then runs a fixed series of checks. Each failed check posts a message
' through NuovoMessaggio, marks its control in salmon and sets an error flag. Some checks apply
' only when an option button is checked, when a combo box is enabled, or when the energy figures
' shown in paired labels are above zero.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Returns True when at least one check failed and False when all passed, so callers must read
    ''' True as invalid. Clearing the messages first means only the failures from this call are
    ''' shown.
    ''' </summary>
    Public Function ValidateForm() As Boolean
        ' k is a scratch number reused by the numeric checks below. It is reassigned before each
        ' use, so no value carries from one check to the next.
        Dim k As Single
        Dim errore As Boolean = False
        mVariabili.ucMsg.CancellaMessaggi()

        ' Every text box that a check can mark is reset to white first. Without this, a field
        ' fixed since the last call would stay salmon.
        txtNumUnita.Background = Brushes.White
        txtAltro.Background = Brushes.White
        txtIndirizzo.Background = Brushes.White
        txtPiano.Background = Brushes.White
        txtInterno.Background = Brushes.White
        txtLatGis.Background = Brushes.White
        txtLongGIS.Background = Brushes.White
        txtAnno.Background = Brushes.White
        txtCAP.Background = Brushes.White
        txtComune.Background = Brushes.White
        txtSezione.Background = Brushes.White
        txtfoglio.Background = Brushes.White
        txtParticella.Background = Brushes.White
        txtDataSopral.Background = Brushes.White
        txtData.Background = Brushes.White
        txtValidita.Background = Brushes.White
        txtRen1.Background = Brushes.White
        txtTempo1.Background = Brushes.White
        txtEpglnrenRacc1.Background = Brushes.White
        txtEpglRacc.Background = Brushes.White
        txtAnnoInst1.Background = Brushes.White

        ' Combo boxes are marked by their border rather than their background. A failure sets a
        ' salmon border 4 thick, so the reset restores the grey 172,172,172 border at thickness 1.
        cmbRen1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbRen1.BorderThickness = New Thickness(1)
        cmbRacc1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbRacc1.BorderThickness = New Thickness(1)
        cmbClasseRen1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbClasseRen1.BorderThickness = New Thickness(1)
        cmbClasseRen7.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbClasseRen7.BorderThickness = New Thickness(1)
        cmbTipoImp1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp1.BorderThickness = New Thickness(1)
        cmbVettore1.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbVettore1.BorderThickness = New Thickness(1)
        cmbTipoImp3.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp3.BorderThickness = New Thickness(1)
        cmbTipoImp5.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp5.BorderThickness = New Thickness(1)
        cmbTipoImp9.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp9.BorderThickness = New Thickness(1)
        cmbTipoImp10.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp10.BorderThickness = New Thickness(1)
        cmbTipoImp11.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172)) : cmbTipoImp11.BorderThickness = New Thickness(1)

        ' The number of units is required only when optOggetto3 is checked. GetValueOrDefault
        ' turns an empty numeric box into 0, which fails the same way as an explicit 0.
        If optOggetto3.IsChecked Then
            k = txtNumUnita.Value.GetValueOrDefault()
            If k = 0 Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Numero di unità immobiliari!") : txtNumUnita.Background = Brushes.Salmon : errore = True
        End If

        ' Altro is required only while optMotivazione6 is checked.
        If optMotivazione6.IsChecked Then
            If txtAltro.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire Altro!") : txtAltro.Background = Brushes.Salmon : errore = True
        End If

        ' These are presence checks only. Any non-empty text passes, including spaces or
        ' coordinates that are not numbers.
        If txtIndirizzo.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire l'Indirizzo!") : txtIndirizzo.Background = Brushes.Salmon : errore = True
        If txtPiano.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Piano!") : txtPiano.Background = Brushes.Salmon : errore = True
        If txtInterno.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire l'Interno!") : txtInterno.Background = Brushes.Salmon : errore = True
        If txtLatGis.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Latidudine coordinate GIS!") : txtLatGis.Background = Brushes.Salmon : errore = True
        If txtLongGIS.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Longitudine coordinate GIS!") : txtLongGIS.Background = Brushes.Salmon : errore = True

        ' The year must fall in 1000..2100 inclusive. For example, 1985 passes and 999 fails. Any
        ' text that LoadNum turns into 0 also fails, because 0 is below 1000.
        k = CSng(LoadNum(txtAnno.Text))
        If k < 1000 Or k > 2100 Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'Anno!") : txtAnno.Background = Brushes.Salmon : errore = True

        ' The postal code is rejected only when it converts to 0. Any non-zero number passes,
        ' whatever its digit count.
        k = CSng(LoadNum(txtCAP.Text))
        If k = 0 Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il CAP!") : txtCAP.Background = Brushes.Salmon : errore = True


        If txtComune.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Comune catasto!") : txtComune.Background = Brushes.Salmon : errore = True
        If txtSezione.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Sezione catasto!") : txtSezione.Background = Brushes.Salmon : errore = True
        If txtfoglio.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Foglio catasto!") : txtfoglio.Background = Brushes.Salmon : errore = True
        If txtParticella.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Particella catasto!") : txtParticella.Background = Brushes.Salmon : errore = True

        ' The inspection date is checked only when the first entry of cmbSopralluoghi is selected.
        If cmbSopralluoghi.SelectedIndex = 0 Then
            ' The date test only looks for a "/" anywhere in the text, since InStr returns 0 when
            ' none is found. So "12/2020" passes and "12-05-2020" fails.
            If (InStr(1, txtDataSopral.Text, "/") = 0) Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!") : txtDataSopral.Background = Brushes.Salmon
        End If

        If InStr(1, txtData.Text, "/") = 0 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!") : txtData.Background = Brushes.Salmon

        If InStr(1, txtValidita.Text, "/") = 0 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!") : txtValidita.Background = Brushes.Salmon

        ' A SelectedIndex of -1 means nothing is selected in the combo box. The recommendation
        ' fields for the first intervention are always required.
        If cmbRen1.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Codice della prima Raccomandazione!") : cmbRen1.BorderBrush = Brushes.Salmon : cmbRen1.BorderThickness = New Thickness(4)
        If txtRen1.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Tipo di intervento 1!") : txtRen1.Background = Brushes.Salmon : errore = True
        If txtTempo1.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire il Tempo di ritorno intervento 1!") : txtTempo1.Background = Brushes.Salmon : errore = True
        If txtEpglnrenRacc1.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire Epglnren intervento 1!") : txtEpglnrenRacc1.Background = Brushes.Salmon : errore = True
        If txtEpglRacc.Text = "" Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire Epgl Raccomandazioni!") : txtEpglRacc.Background = Brushes.Salmon : errore = True

        If cmbRacc1.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Indicare se la prima Raccomandazione comporta una ristrutturazione!") : cmbRacc1.BorderBrush = Brushes.Salmon : cmbRacc1.BorderThickness = New Thickness(4)
        If cmbClasseRen1.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Classe per la prima Raccomandazione!") : cmbClasseRen1.BorderBrush = Brushes.Salmon : cmbClasseRen1.BorderThickness = New Thickness(4)
        If cmbClasseRen7.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Classe energetica raggiungibile!") : cmbClasseRen7.BorderBrush = Brushes.Salmon : cmbClasseRen7.BorderThickness = New Thickness(4)

        ' The heating checks run only while cmbTipoImp1 is enabled. When it is disabled, its type,
        ' carrier and installation year are all skipped.
        If cmbTipoImp1.IsEnabled = True Then
            If cmbTipoImp1.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto riscaldamento!") : cmbTipoImp1.BorderBrush = Brushes.Salmon : cmbTipoImp1.BorderThickness = New Thickness(4)
            If cmbVettore1.SelectedIndex = -1 Then errore = True : mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Vettore impianto riscaldamento!") : cmbVettore1.BorderBrush = Brushes.Salmon : cmbVettore1.BorderThickness = New Thickness(4)

            ' This uses the same 1000..2100 range as the building year above.
            k = CSng(LoadNum(txtAnnoInst1.Text))
            If k < 1000 Or k > 2100 Then mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per Anno installazione riscaldamento!") : txtAnnoInst1.Background = Brushes.Salmon : errore = True
        End If
        ' Each remaining system type (cooling, hot water, ventilation, lighting, transport) is
        ' required only when the two label values for that service add up to more than zero. For
        ' example, 0 and 0 skip the check, while 0 and 3.5 require a selection. Each label's
        ' Content is converted with CStr before LoadNum parses it.
        If (LoadNum(CStr(lblEPnRenC.Content)) + LoadNum(CStr(lblEPRenC.Content))) > 0 Then
            If cmbTipoImp3.SelectedIndex = -1 Then mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto raffrescamento!") : cmbTipoImp3.BorderBrush = Brushes.Salmon : cmbTipoImp3.BorderThickness = New Thickness(4) : errore = True
        End If
        If (LoadNum(CStr(lblEPnRenW.Content)) + LoadNum(CStr(lblEpRenW.Content))) > 0 Then
            If cmbTipoImp5.SelectedIndex = -1 Then mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto acs!") : cmbTipoImp5.BorderBrush = Brushes.Salmon : cmbTipoImp5.BorderThickness = New Thickness(4) : errore = True
        End If
        If (LoadNum(CStr(lblEPnRenVent.Content)) + LoadNum(CStr(lblEpRenVent.Content))) > 0 Then
            If cmbTipoImp9.SelectedIndex = -1 Then mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto ventilazione!") : cmbTipoImp9.BorderBrush = Brushes.Salmon : cmbTipoImp9.BorderThickness = New Thickness(4) : errore = True
        End If
        If (LoadNum(CStr(lblEPnRenIll.Content)) + LoadNum(CStr(lblEpRenIll.Content))) > 0 Then
            If cmbTipoImp10.SelectedIndex = -1 Then mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto illuminazione!") : cmbTipoImp10.BorderBrush = Brushes.Salmon : cmbTipoImp10.BorderThickness = New Thickness(4) : errore = True
        End If
        If (LoadNum(CStr(lblEPnRenT.Content)) + LoadNum(CStr(lblEPRenT.Content))) > 0 Then
            If cmbTipoImp11.SelectedIndex = -1 Then mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo impianto trasporto!") : cmbTipoImp11.BorderBrush = Brushes.Salmon : cmbTipoImp11.BorderThickness = New Thickness(4) : errore = True
        End If

        ' No check stops early, so every failed field is highlighted and listed at once. The flag
        ' is returned as is.
        ValidateForm = errore
    End Function


End Class
