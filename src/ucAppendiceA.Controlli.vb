' Validates the pipe-section inputs on this partial ucAppendiceA control and reports each problem
' as a warning through ucMsg. Fields and combo boxes are first reset to their neutral look, then
' every failing check paints its control salmon and sets a shared error flag instead of stopping.
' Once a group of checks has passed, accepted values are written into appA and the derived
' calculations run, so the order of checks decides which side effects happen. Option Compare Text
' makes the string comparisons against "Inserimento manuale" case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports IXDEZA.MsgType

Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

#Region "CONTROLLI"

    ''' <summary>
    ''' Returns True when at least one check failed and False when the form is acceptable. It
    ''' reports every problem it finds in a single pass. Callers must read a True result as
    ''' "invalid". Even on success it changes state: it fills appA fields, runs the transmittance
    ''' and equivalent-length calculations, and rewrites several text boxes.
    ''' </summary>
    Public Function ValidateForm() As Boolean


        ' Cumulative error flag. Once set it stays True. Every later "If ret = False" side effect
        ' is therefore skipped whenever any earlier check failed.
        Dim ret As Boolean = False
        ' Shared scratch value, reused for each numeric field in turn. Because it is a Single,
        ' integer counts and decimal lengths go through the same comparisons.
        Dim n As Single
        ' Clears the salmon highlights left by a previous validation so that only the current
        ' problems stay marked.
        txtDiametroEst.Background = Brushes.White
        txtNumStrati.Background = Brushes.White
        txtZ.Background = Brushes.White
        txtLambdaG.Background = Brushes.White
        txtInterasse.Background = Brushes.White
        txtTrasmittanze.Background = Brushes.White
        txtLunghezze.Background = Brushes.White
        txtBtrx.Background = Brushes.White
        txtPercentualeRec.Background = Brushes.White
        TxtTAvg.Background = Brushes.White
        txtPompe.Background = Brushes.White
        txtValvole.Background = Brushes.White
        txtFlange.Background = Brushes.White
        txtMandataCostante.Background = Brushes.White
        txtPortata.Background = Brushes.White
        txtEsponenteCurva.Background = Brushes.White
        txtPotenzaTerminali.Background = Brushes.White
        txtTempSetPoint.Background = Brushes.White
        txtSaltoTermicoRif.Background = Brushes.White
        txtSaltoTermicoPrj.Background = Brushes.White
        txtSovratemperaturaMandata.Background = Brushes.White
        txtTMediaTeorica.Background = Brushes.White
        txtTempValvola.Background = Brushes.White

        ' Combo boxes are reset by restoring the grey border colour. ClearValue then removes the
        ' local thickness of 4, so the style's default thickness applies again.
        cboOrigineDatiTrasmittanza.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboOrigineDatiTrasmittanza.ClearValue(Control.BorderThicknessProperty)
        cboTipoTubazioni.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboTipoTubazioni.ClearValue(Control.BorderThicknessProperty)
        cboOrigineDatiLambdaG.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboOrigineDatiLambdaG.ClearValue(Control.BorderThicknessProperty)
        cboOrigineDatiZ.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboOrigineDatiZ.ClearValue(Control.BorderThicknessProperty)
        cboPosTubazioni.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboPosTubazioni.ClearValue(Control.BorderThicknessProperty)
        cboTipoCalcolo.BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(172, 172, 172))
        cboTipoCalcolo.ClearValue(Control.BorderThicknessProperty)


        ' With no data origin chosen, neither the computed branch (index 0) nor the direct-entry
        ' branch (index 1) below runs.
        If cboOrigineDatiTrasmittanza.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(WARNING, "Indicare l' Origine dei dati!")
            cboOrigineDatiTrasmittanza.BorderBrush = Brushes.Salmon
            cboOrigineDatiTrasmittanza.BorderThickness = New Thickness(4)
            ret = True
        End If
        ' Origin index 0 means the transmittance is calculated from pipe geometry and insulation,
        ' so those inputs are required here.
        If cboOrigineDatiTrasmittanza.SelectedIndex = 0 Then
            If cboTipoTubazioni.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(WARNING, "Indicare l' Installazione!")
                cboTipoTubazioni.BorderBrush = Brushes.Salmon
                cboTipoTubazioni.BorderThickness = New Thickness(4)
                ret = True
            End If

            ' Zero is reported as missing, and values below 1 or above 9999999 as invalid. For
            ' example, 0.5 fails with the "valid value" message, while 1 and 9999999 both pass.
            n = LoadNum(txtDiametroEst.Text)
            If n = 0 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire il Diametro esterno della tubazione!")
                txtDiametroEst.Background = Brushes.Salmon
                ret = True
            ElseIf n < 1 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Diametro esterno della tubazione!")
                txtDiametroEst.Background = Brushes.Salmon
                ret = True
            ElseIf n > 9999999 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Diametro esterno della tubazione!")
                txtDiametroEst.Background = Brushes.Salmon
                ret = True
            End If

            ' Value is nullable. An empty control therefore yields 0 and gives the "insert"
            ' message. Only 1 to 5 layers are accepted.
            n = txtNumStrati.Value.GetValueOrDefault()
            If n = 0 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire il Numero di strati isolanti significativi!")
                txtNumStrati.Background = Brushes.Salmon
                ret = True
            ElseIf n > 5 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Numero di strati isolanti significativi!")
                txtNumStrati.Background = Brushes.Salmon
                ret = True
            End If

            ' Embedded-pipe data (Lambda G, depth Z) is only required when SceltaTubazione is
            ' greater than ISO_ARIA.
            If SceltaTubazione > ISO_ARIA Then
                If cboOrigineDatiLambdaG.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(WARNING, "Indicare Origine dei dati Lambda G!")
                    cboOrigineDatiLambdaG.BorderBrush = Brushes.Salmon
                    cboOrigineDatiLambdaG.BorderThickness = New Thickness(4)
                    ret = True
                End If
                ' The Lambda G origin is stored only if nothing so far has failed, including the
                ' installation and layer checks above.
                If ret = False Then
                    appA.calcTrasm.originedatiLambdaG = cboOrigineDatiLambdaG.SelectedIndex
                End If

                If cboOrigineDatiZ.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(WARNING, "Indicare Origine dei dati Profondità di incasso riferita all'asse della tubazione!")
                    cboOrigineDatiZ.BorderBrush = Brushes.Salmon
                    cboOrigineDatiZ.BorderThickness = New Thickness(4)
                    ret = True
                End If

                n = LoadNum(txtZ.Text)
                If n = 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire la Profondità di incasso riferita all'asse della tubazione!")
                    txtZ.Background = Brushes.Salmon
                    ret = True
                ElseIf n > 999999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Profondità di incasso riferita all'asse della tubazione!")
                    txtZ.Background = Brushes.Salmon
                    ret = True
                End If


                ' Lambda G must be nonzero and at most 999. Zero counts as missing rather than
                ' invalid.
                n = LoadNum(txtLambdaG.Text)
                If n = 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore per il Lambda G!")
                    txtLambdaG.Background = Brushes.Salmon
                    ret = True
                ElseIf n > 999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Lambda G!")
                    txtLambdaG.Background = Brushes.Salmon
                    ret = True
                End If

            End If


            ' Pipe spacing only matters for the two paired-pipe cases, in a wall or in the ground.
            If SceltaTubazione = COPPIA_MURO Or SceltaTubazione = COPPIA_TERRA Then
                n = LoadNum(txtInterasse.Text)
                If n = 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire l' Interasse delle tubazioni!")
                    txtInterasse.Background = Brushes.Salmon
                    ret = True
                ElseIf n > 999999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per l' Interasse delle tubazioni!")
                    txtInterasse.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            ' CaricaDatiAppendiceA runs only when every check of the computed branch passed. It is
            ' not called again later in this method.
            If ret = False Then
                CaricaDatiAppendiceA()
            End If

        End If

        ' Origin index 1 means the linear transmittance is typed in directly. Zero counts as
        ' missing and anything above 99 as invalid.
        If cboOrigineDatiTrasmittanza.SelectedIndex = 1 Then
            n = LoadNum(txtTrasmittanze.Text)
            If n = 0 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire la Trasmittanza lineica degli elementi del tratto!")
                txtTrasmittanze.Background = Brushes.Salmon
                ret = True
            ElseIf n > 99 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Trasmittanza lineica degli elementi del tratto!")
                txtTrasmittanze.Background = Brushes.Salmon
                ret = True
            End If
            If ret = False Then
                ' The accepted value is handed to AssegnaCostanteAdArray together with
                ' appA.calcTrasm.kappa. Any earlier error, even one unrelated to transmittance,
                ' blocks this.
                AssegnaCostanteAdArray(n, appA.calcTrasm.kappa)
            End If
        End If
        ' Length is checked whatever the data origin. It must be nonzero and at most 999999.
        n = LoadNum(txtLunghezze.Text)
        If n = 0 Then
            ucMsg.NuovoMessaggio(WARNING, "Inserire la Lunghezza degli elementi del tratto!")
            txtLunghezze.Background = Brushes.Salmon
            ret = True
        ElseIf n > 999999 Then
            ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Lunghezza degli elementi del tratto!")
            txtLunghezze.Background = Brushes.Salmon
            ret = True
        End If
        ' appA.lunghezza is updated only when the whole form is still error-free at this point.
        ' The bracket equivalent length is recalculated from the same text and shown in
        ' txtLunghEqStaffe.
        If ret = False Then
            appA.lunghezza = n
            If chkStaff.IsChecked Then
                'calcola lunghezza equivalente staffe
                appA.lunghezzaEqSf = CalcoloLunghezzaEqStaffe(LoadNum(txtLunghezze.Text))
                txtLunghEqStaffe.Text = appA.lunghezzaEqSf.ToString
            End If
        End If


        If cboPosTubazioni.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(WARNING, "Indicare Tubazioni!")
            cboPosTubazioni.BorderBrush = Brushes.Salmon
            cboPosTubazioni.BorderThickness = New Thickness(4)
            ret = True
        End If
        ' For embedded pipes btr,x must lie between 0 and 1 inclusive, so both 0 and 1 are
        ' accepted.
        If cboPosTubazioni.SelectedIndex = 2 Then 'Posizione tubazioni: Tubazioni annegate
            n = LoadNum(txtBtrx.Text)
            If n < 0 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire il Fattore di correzione btr,x!")
                txtBtrx.Background = Brushes.Salmon
                ret = True
            ElseIf n > 1 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Fattore di correzione btr,x!")
                txtBtrx.Background = Brushes.Salmon
                ret = True
            End If
        End If

        ' The recoverability percentage is accepted from 0 to 100 inclusive.
        n = LoadNum(txtPercentualeRec.Text)
        If n < 0 Then
            ucMsg.NuovoMessaggio(WARNING, "Inserire il Fattore di recuperabilità!")
            txtPercentualeRec.Background = Brushes.Salmon
            ret = True
        ElseIf n > 100 Then
            ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Fattore di recuperabilità!")
            txtPercentualeRec.Background = Brushes.Salmon
            ret = True
        End If

        If cboTipoCalcolo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(WARNING, "Indicare Origine dei dati Temperatura media dell'acqua!")
            cboTipoCalcolo.BorderBrush = Brushes.Salmon
            cboTipoCalcolo.BorderThickness = New Thickness(4)
            ret = True
        End If
        ' Read before the mode test, but checked and rewritten only in manual mode.
        n = LoadNum(TxtTAvg.Text)

        If cboTipoCalcolo.SelectedValue = "Inserimento manuale" Then
            ' The lower bound depends on the operating mode. Heating-only needs a strictly
            ' positive temperature. Other modes accept anything above -10, so -9.5 passes and -10
            ' is rejected.
            If modFunzionamento = MODALITA_FUNZIONAMENTO.SOLO_RISCALDAMENTO Then
                If n <= 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura media dell'acqua nelle tubazioni!")
                    TxtTAvg.Background = Brushes.Salmon
                    ret = True
                End If
            Else
                If n <= -10 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura media dell'acqua nelle tubazioni!")
                    TxtTAvg.Background = Brushes.Salmon
                    ret = True
                End If
            End If
            If n > 9999 Then
                ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura media dell'acqua nelle tubazioni!")
                TxtTAvg.Background = Brushes.Salmon
                ret = True
            End If
            ' Writes the parsed number back, so the box shows the value exactly as it was read,
            ' for example "45" after valid input.
            If ret = False Then
                TxtTAvg.Text = n.ToString
            End If
        End If

        ' Equivalent lengths for pumps, valves and flanges are only considered for the computed
        ' origin and for non-exposed pipes (position index other than 8).
        If cboOrigineDatiTrasmittanza.SelectedIndex = 0 Then
            If cboPosTubazioni.SelectedIndex <> 8 Then 'tubazioni non a vista
                ' Pumps and flanges come from nullable numeric controls, where empty becomes 0.
                ' Valves are parsed from text instead. Zero is allowed for all three.
                n = txtPompe.Value.GetValueOrDefault()
                If n < 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Numero di pompe di circolazione!")
                    txtPompe.Background = Brushes.Salmon
                    ret = True
                End If
                n = LoadNum(txtValvole.Text)
                If n < 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Numero di valvole miscelatrici!")
                    txtValvole.Background = Brushes.Salmon
                    ret = True
                End If
                n = txtFlange.Value.GetValueOrDefault()
                If n < 0 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Numero di flange, bocchettoni!")
                    txtFlange.Background = Brushes.Salmon
                    ret = True
                End If

                ' CalcoloLunghezzaEqCT receives values parsed again from the Text of each control,
                ' not the n values just checked.
                If ret = False Then
                    CalcoloLunghezzaEqCT(LoadNum(txtPompe.Text), LoadNum(txtValvole.Text), LoadNum(txtFlange.Text))
                End If

            End If
        End If


        ' The transmittance is computed only for the calculated origin and only after the whole
        ' form has passed so far.
        If ret = False AndAlso cboOrigineDatiTrasmittanza.SelectedIndex = 0 Then 'Calcolo
            ' Not applies to the comparison, so this runs when SceltaTubazione is neither
            ' NON_ISO_ARIA nor 0.
            If Not SceltaTubazione = NON_ISO_ARIA And SceltaTubazione <> 0 Then
                For i = 0 To appA.calcTrasm.strato.Count - 1
                    ControllaStratiTrasmittanza(i)
                Next
                ' Each layer is checked first. The calculation is skipped when no layers exist,
                ' and txtTrasmittanze then keeps its previous text.
                If appA.calcTrasm.strato.Count > 0 Then
                    Dim val_ As Single
                    ' Position index 8 marks exposed pipes, the same index that skips the fittings
                    ' block above.
                    Dim Interno As Boolean = IIf(cboPosTubazioni.SelectedIndex = 8, True, False)
                    CalcolaTrasmittanzaTubazioni(appA, cboTipoTubazioni.SelectedIndex, Interno, val_)
                    ' val_ is filled by CalcolaTrasmittanzaTubazioni and shown as the computed
                    ' transmittance.
                    txtTrasmittanze.Text = val_
                End If
            End If
        End If

        ' Terminal-unit data is validated only when the temperature is not entered manually and no
        ' earlier error exists. Problems in these fields are therefore reported only after the
        ' earlier ones are fixed.
        If ret = False AndAlso cboTipoCalcolo.Text <> "Inserimento manuale" Then
            Dim var As Single
            ' Constant supply temperature is required only when the circuit index is not 0, 1 or 2
            ' and regulation is not ticked. When IsChecked is Nothing, Not gives Nothing, which If
            ' treats as False, so the check is skipped.
            If cboCircuito.SelectedIndex <> 0 Then
                If Not cboCircuito.SelectedIndex = 2 And Not cboCircuito.SelectedIndex = 1 Then
                    If Not chkRegolazione.IsChecked Then
                        var = LoadNum(txtMandataCostante.Text)
                        If var <= 0 Or var > 999 Then
                            ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura mandata di progetto costante!")
                            txtMandataCostante.Background = Brushes.Salmon
                            ret = True
                        End If
                    End If
                End If
            End If
            ' Each remaining field depends on the circuit index. Flow is needed unless the index
            ' is 1. Exponent, power, set-point and reference temperature drop are needed unless
            ' the index is 3. Each uses an exclusive lower bound of 0.
            If cboCircuito.SelectedIndex <> 1 Then
                var = LoadNum(txtPortata.Text)
                If var <= 0 Or var > 99999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Portata d'acqua attraverso l'unità terminale!")
                    txtPortata.Background = Brushes.Salmon
                    ret = True
                End If
            End If
            If cboCircuito.SelectedIndex <> 3 Then
                var = LoadNum(txtEsponenteCurva.Text)
                If var <= 0 Or var > 10 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per Esponente caratteristico dell'unità terminale!")
                    txtEsponenteCurva.Background = Brushes.Salmon
                    ret = True
                End If
            End If
            If cboCircuito.SelectedIndex <> 3 Then
                var = LoadNum(txtPotenzaTerminali.Text)
                If var <= 0 Or var > 99999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Potenza dei terminali in condizioni di riferimento!")
                    txtPotenzaTerminali.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            If cboCircuito.SelectedIndex <> 3 Then
                var = LoadNum(txtTempSetPoint.Text)
                If var <= 0 Or var > 999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura di set-point nel locale di installazione dell'unità terminali!")
                    txtTempSetPoint.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            If cboCircuito.SelectedIndex <> 3 Then
                var = LoadNum(txtSaltoTermicoRif.Text)
                If var <= 0 Or var > 999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Salto termico dell'unità terminale in condizioni di riferimento!")
                    txtSaltoTermicoRif.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            ' Design supply/return temperature drop is required only for circuit index 1 with
            ' regulation ticked.
            If cboCircuito.SelectedIndex = 1 Then
                If chkRegolazione.IsChecked Then
                    var = LoadNum(txtSaltoTermicoPrj.Text)
                    If var <= 0 Or var > 999 Then
                        ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per il Salto termico di progetto mandata/ritorno!")
                        txtSaltoTermicoPrj.Background = Brushes.Salmon
                        ret = True
                    End If
                End If
            End If

            ' Supply overtemperature and theoretical mean temperature are both required only for
            ' circuit index 2 with regulation ticked. Each is capped at 99.
            If chkRegolazione.IsChecked AndAlso cboCircuito.SelectedIndex = 2 Then
                var = LoadNum(txtSovratemperaturaMandata.Text)
                If var <= 0 Or var > 99 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Sovratemperatura di mandata!")
                    txtSovratemperaturaMandata.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            If chkRegolazione.IsChecked AndAlso cboCircuito.SelectedIndex = 2 Then
                var = LoadNum(txtTMediaTeorica.Text)
                If var <= 0 Or var > 99 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Temperatura media teorica!")
                    txtTMediaTeorica.Background = Brushes.Salmon
                    ret = True
                End If
            End If

            ' The minimum mixing-valve overtemperature is checked whenever the valve box is
            ' ticked, whatever the circuit index.
            If chkValvolaMiscelatrice.IsChecked Then
                var = LoadNum(txtTempValvola.Text)
                If var <= 0 Or var > 999 Then
                    ucMsg.NuovoMessaggio(WARNING, "Inserire un valore valido per la Sovratemperatura di mandata minima per valvola miscelatrice!")
                    txtTempValvola.Background = Brushes.Salmon
                    ret = True
                End If
            End If

        End If

        ' True means at least one warning was issued and highlighted.
        Return ret
    End Function

#End Region

End Class
