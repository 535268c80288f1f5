' Checks the inputs of the distribution sub-form and posts one message per problem to ucMsg. Bad
' text boxes get a salmon background and bad combo boxes a thick salmon border. ValidateForm is
' the entry point: it clears earlier messages and highlights, then chooses which fields to check
' from the distribution type, the method and the ambient selections, and calls ValidateGridCanali
' for the per-duct rows. Checks do not stop at the first failure, so every problem is reported in
' one pass, and both functions return True when at least one check failed. ValidateForm may also
' rewrite inputs: the fan mode combo and the micro-pump power text.
Option Compare Text
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl

    ' *** sezione Validazione form

    Private Function ValidateGridCanali() As Boolean
        ' Validates up to five duct rows: row n is checked when the channel count exceeds n−1, so
        ' a count of 3 checks rows 1, 2 and 3 and leaves 4 and 5 alone. Length, inner diameter and
        ' insulation thickness must lie in (0, 999999], conductivity in (0, 999], and an origin
        ' must be chosen. Only messages are posted and no field is highlighted. It does not clear
        ' ucMsg, so it relies on ValidateForm having done so first.
        Dim mErrore As Boolean = False
        Dim mValoreNumerico As Single

        ' txtNumCanali.Value is nullable; when it is empty the comparison yields Nothing, which If
        ' treats as False, so no row is checked at all.
        If txtNumCanali.Value > 0 Then
            ' Each check overwrites mValoreNumerico, and mErrore is only ever set to True, so a
            ' later valid field cannot clear an earlier failure.
            mValoreNumerico = LoadNum(txtLungCanale1.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza Canale 1!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtDIntCanale1.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno Canale 1!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtSpesCanale1.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore isolante Canale 1!")
                mErrore = True
            End If
            If cboOrigineCanale1.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dati Conduttività Canale 1!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtCondutCanale1.Text)
            ' Conductivity has a much tighter upper bound (999) than the dimensional fields
            ' (999999).
            If mValoreNumerico <= 0 Or mValoreNumerico > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività Canale 1!")
                mErrore = True
            End If
        End If

        ' Same five checks for row 2, reached only when the count is at least 2; rows 3 to 5 below
        ' repeat the pattern with their own controls.
        If txtNumCanali.Value > 1 Then
            mValoreNumerico = LoadNum(txtLungCanale2.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza Canale 2!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtDIntCanale2.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno Canale 2!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtSpesCanale2.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore isolante Canale 2!")
                mErrore = True
            End If
            If cboOrigineCanale2.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dati Conduttività Canale 2!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtCondutCanale2.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività Canale 2!")
                mErrore = True
            End If
        End If

        If txtNumCanali.Value > 2 Then
            mValoreNumerico = LoadNum(txtLungCanale3.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza Canale 3!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtDIntCanale3.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno Canale 3!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtSpesCanale3.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore isolante Canale 3!")
                mErrore = True
            End If
            If cboOrigineCanale3.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dati Conduttività Canale 3!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtCondutCanale3.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività Canale 3!")
                mErrore = True
            End If
        End If

        If txtNumCanali.Value > 3 Then
            mValoreNumerico = LoadNum(txtLungCanale4.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza Canale 4!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtDIntCanale4.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno Canale 4!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtSpesCanale4.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore isolante Canale 4!")
                mErrore = True
            End If
            If cboOrigineCanale4.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dati Conduttività Canale 4!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtCondutCanale4.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività Canale 4!")
                mErrore = True
            End If
        End If

        ' A count above 5 still checks only these five rows here; ValidateForm reports the count
        ' itself as invalid.
        If txtNumCanali.Value > 4 Then
            mValoreNumerico = LoadNum(txtLungCanale5.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza Canale 5!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtDIntCanale5.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno Canale 5!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtSpesCanale5.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore isolante Canale 5!")
                mErrore = True
            End If
            If cboOrigineCanale5.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dati Conduttività Canale 5!")
                mErrore = True
            End If
            mValoreNumerico = LoadNum(txtCondutCanale5.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività Canale 5!")
                mErrore = True
            End If
        End If

        ' True means at least one row field failed.
        Return mErrore
    End Function

    ''' <summary>
    ''' Returns True when any field failed. All earlier messages and every highlight this method can
    ''' set are reset before any check runs, so a field corrected since the last run no longer shows
    ''' salmon.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim mErrore As Boolean = False
        Dim mValoreNumerico As Single
        ' Shared upper bound for the total length, fan power and micro-pump power checks.
        Dim Mlongcan As Long = 9999999

        ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        txtNumCanali.Background = Brushes.White
        txtBtrx.Background = Brushes.White
        txtAssorbimento.Background = Brushes.White
        txtLunghezzaTotale.Background = Brushes.White
        txtWvn.Background = Brushes.White
        txtTempMandata.Background = Brushes.White
        txtDiametroEq.Background = Brushes.White
        txtTrasmittanzaLineare.Background = Brushes.White
        txtWpo.Background = Brushes.White
        txtRendimentoProspetto.Background = Brushes.White
        txtRendimentoDistribuzione.Background = Brushes.White
        ' Combo boxes are flagged through their border, not their background; the reset restores a
        ' grey border and clears the local BorderThickness so the control's default replaces the 4
        ' set on error.
        cboAmbiente.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAmbiente.ClearValue(Control.BorderThicknessProperty)
        cboFunzionamentoVent.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboFunzionamentoVent.ClearValue(Control.BorderThicknessProperty)
        cboAltezza.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAltezza.ClearValue(Control.BorderThicknessProperty)
        cboVelocitaPompa.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVelocitaPompa.ClearValue(Control.BorderThicknessProperty)
        ' Trim makes a description of only spaces fail too.
        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            mErrore = True
        End If
        ' Indices 0 and 1 of the distribution type select two separate sets of checks; any other
        ' index reaches only the final Prospetto check.
        If cboTipoDistribuzione.SelectedIndex = 0 Then
            If cboMetodo.SelectedIndex = 0 Then
                ' When the group box is hidden the count itself is not checked.
                If gboxCanali.Visibility = Visibility.Visible Then
                    ' An empty up-down counts as 0. Valid counts are 1 to 5,
                    ' one for each row of duct fields.
                    mValoreNumerico = txtNumCanali.Value.GetValueOrDefault()
                    If mValoreNumerico <= 0 Or mValoreNumerico > 5 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Numero di canali!")
                        txtNumCanali.Background = Brushes.Salmon
                        mErrore = True
                    End If
                End If
                ' This repeats the enclosing condition, so under method 0 the grid is validated
                ' whether or not the group box is visible; with an empty count it checks no rows.
                If cboMetodo.SelectedIndex = 0 Then
                    If ValidateGridCanali() Then mErrore = True
                End If
            End If
            ' Method 2 skips the ambient-related checks but still runs the fan and
            ' supply-temperature checks below.
            If cboMetodo.SelectedIndex <> 2 Then
                'condizione surriscaldamento
                If cboAmbiente.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare l'Ambiente!")
                    cboAmbiente.BorderBrush = Brushes.Salmon
                    cboAmbiente.BorderThickness = New Thickness(4)
                    mErrore = True
                End If
                ' Here zero is rejected (range (0, 1]), while the absorption coefficient below
                ' accepts 0 (range [0, 1]).
                If cboAmbiente.SelectedIndex = 1 Then 'esterno
                    ' Fattore di correzione della temperatura
                    mValoreNumerico = LoadNum(txtBtrx.Text)
                    If mValoreNumerico <= 0 Or mValoreNumerico > 1 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di correzione della temperatura!")
                        txtBtrx.Background = Brushes.Salmon
                        mErrore = True
                    End If
                End If
                If cboAmbiente.SelectedIndex = 3 Then ' sottotetto non riscaldato
                    mValoreNumerico = LoadNum(txtAssorbimento.Text)
                    If mValoreNumerico < 0 Or mValoreNumerico > 1 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di assorbimento della superficie!")
                        txtAssorbimento.Background = Brushes.Salmon
                        mErrore = True
                    End If
                    mValoreNumerico = LoadNum(txtLunghezzaTotale.Text)
                    ' Total length accepts 0 and anything up to Mlongcan.
                    If mValoreNumerico < 0 Or mValoreNumerico > Mlongcan Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza totale rete di distribuzione!")
                        txtLunghezzaTotale.Background = Brushes.Salmon
                        mErrore = True
                    End If
                End If
            End If
            ' Fan power must be in [0, Mlongcan]; the same value then drives the fan mode
            ' adjustments below.
            mValoreNumerico = LoadNum(txtWvn.Text)
            If mValoreNumerico < 0 Or mValoreNumerico > Mlongcan Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza nominale della somma dei ventilatori!")
                txtWvn.Background = Brushes.Salmon
                mErrore = True
            ElseIf mValoreNumerico > 0 AndAlso cboFunzionamentoVent.SelectedIndex < 1 Then

                cboFunzionamentoVent.SelectedIndex = 2
                ucMsg.NuovoMessaggio(1, "Con potenza nominale maggiore di 0 il ventilatore non può essere indicato assente, viene impostato il funzionamento dipendente dal fattore di carico della macchina!")
            End If
            ' mValoreNumerico still holds the fan power here, so a zero power always forces mode
            ' 0, overriding the user's choice.
            If mValoreNumerico = 0 Then
                cboFunzionamentoVent.SelectedIndex = 0
            End If
            ' After the two adjustments, an unselected mode or a positive power with mode 0 can
            ' remain only when the power was out of range; e.g. 10000000 with mode 0 posts both
            ' the range error and this mode error.
            If cboFunzionamentoVent.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Funzionamento ventilatore!")
                cboFunzionamentoVent.BorderBrush = Brushes.Salmon
                cboFunzionamentoVent.BorderThickness = New Thickness(4)
                mErrore = True
            ElseIf LoadNum(txtWvn.Text) > 0 AndAlso cboFunzionamentoVent.SelectedIndex = 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per il Funzionamento ventilatore!")
                cboFunzionamentoVent.BorderBrush = Brushes.Salmon
                cboFunzionamentoVent.BorderThickness = New Thickness(4)
                mErrore = True
            End If

            'tm
            mValoreNumerico = LoadNum(txtTempMandata.Text)
            ' Both ends are inclusive: 0 and 50 are accepted.
            If mValoreNumerico < 0 Or mValoreNumerico > 50 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura di mandata!")
                txtTempMandata.Background = Brushes.Salmon
                mErrore = True
            End If

            ' For method 1 the checks depend on cboCalcoloPer: index 0 needs the equivalent
            ' diameter, index 1 the linear transmittance; the two Ifs are independent, so any
            ' other index needs neither.
            If cboMetodo.SelectedIndex = 1 Then
                If cboCalcoloPer.SelectedIndex = 0 Then ' diametro equivalente medio
                    ' diametro equivalente medio canali principali
                    mValoreNumerico = LoadNum(txtDiametroEq.Text)
                    If mValoreNumerico <= 0 Or mValoreNumerico > 100 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro equivalente medio canali principali!")
                        txtDiametroEq.Background = Brushes.Salmon
                        mErrore = True
                    End If
                End If

                ' Condizione surriscaldamento 2
                ' Asked only where the height row is shown and saved: indices 0 and 1.
                If cboAmbiente.SelectedIndex <= 1 Then
                    ' With no ambient chosen (index -1) the condition also holds, so the height is
                    ' required as well and both messages appear together.
                    If cboAltezza.SelectedIndex = -1 Then
                        ucMsg.NuovoMessaggio(0, "Indicare l' Altezza del locale!")
                        cboAltezza.BorderBrush = Brushes.Salmon
                        cboAltezza.BorderThickness = New Thickness(4)
                        mErrore = True
                    End If
                End If
                If cboCalcoloPer.SelectedIndex = 1 Then ' trasmittanza lineare
                    ' Trasmittanza lineare canale
                    mValoreNumerico = LoadNum(txtTrasmittanzaLineare.Text)
                    If mValoreNumerico <= 0 Or mValoreNumerico > 100 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Trasmittanza lineare canale!")
                        txtTrasmittanzaLineare.Background = Brushes.Salmon
                        mErrore = True
                    End If
                End If
            End If

        ElseIf cboTipoDistribuzione.SelectedIndex = 1 Then  'tipo distribuzione 'con ricircolo'

            'micro-pompe
            If chkPompe.IsChecked Then
                'Validazione Micropompe
                mValoreNumerico = LoadNum(txtWpo.Text)
                ' These micro-pump checks run only when chkPompe is checked; its nullable
                ' IsChecked counts as unchecked when Nothing.
                If mValoreNumerico < 0 Or mValoreNumerico > Mlongcan Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i Fabbisogni elettrici!")
                    txtWpo.Background = Brushes.Salmon
                    mErrore = True
                End If
                ' The text box is rewritten with the parsed number even when the range check
                ' failed, so afterwards it shows what LoadNum produced rather than what was typed.
                txtWpo.Text = mValoreNumerico.ToString
                If cboVelocitaPompa.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il Tipo di funzionamento!")
                    cboVelocitaPompa.BorderBrush = Brushes.Salmon
                    cboVelocitaPompa.BorderThickness = New Thickness(4)
                    mErrore = True
                End If
            End If
            If cboMetodo.SelectedIndex = 0 Then 'dettagliato
                If tabAppA.Visibility = Visibility.Visible Then
                    ' Or evaluates both operands, so the nested ucAppA validation runs and posts
                    ' its own messages whenever its tab is visible; its result is merged into
                    ' mErrore.
                    mErrore = ucAppA.ValidateForm() Or mErrore
                End If
            ElseIf cboMetodo.SelectedIndex = 1 Then 'semplificato
                'Validazione Metodo Semplificato
                If LoadNum(txtRendimentoProspetto.Text) = 0 Then
                    ' Only an exact zero is rejected here; this field has no range check, unlike
                    ' the Prospetto efficiency below.
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per il Rendimento di distribuzione!")
                    txtRendimentoProspetto.Background = Brushes.Salmon
                    mErrore = True
                End If
            End If
        End If

        ' Sits outside the distribution-type branches, so it applies to method 2 under any type;
        ' the efficiency must be in (0, 1], e.g. 0.9 passes while 0 and 1.2 fail.
        If cboMetodo.SelectedIndex = 2 Then 'Prospetto
            mValoreNumerico = LoadNum(txtRendimentoDistribuzione.Text)
            If mValoreNumerico <= 0 Or mValoreNumerico > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di distribuzione!")
                txtRendimentoDistribuzione.Background = Brushes.Salmon
                mErrore = True
            End If
        End If

        ' Messages for every failed check are already in ucMsg when this returns.
        Return mErrore
    End Function

End Class
