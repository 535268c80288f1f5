Option Compare Text

Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit

Partial Public Class ucAppendiceA
    Inherits UserControl
    ' Tubazioni ----------------------------------------------------
    ' variabile che tiene traccia dello stato di impostazione...

    ''' <summary>
    ''' Copies the form entries into appA. Fields a branch does not assign keep whatever value appA
    ''' already held, so the order and coverage of these branches decide which old values survive.
    ''' </summary>
    Private Sub CaricaDatiAppendiceA()

        With appA

            ' Rete di distribuzione
            '..lunghezza.............................[m]
            .lunghezza = LoadNum(txtLunghezze.Text)
            .trasmittanza = LoadNum(txtTrasmittanze.Text)
            '..posizione della tubazione.............[ ]
            .posizioneTubazioni = cboPosTubazioni.SelectedIndex
            '..percentuale di recupero...............[%]
            .percentualeRec = LoadNum(txtPercentualeRec.Text)
            '..regolazione di zona (T.Media min/max).[TRUE/FALSE]
            .regolazioneZona = CBool(IIf(chkRecupero.IsChecked, True, False))
            '..temperatura ambiente..................[°C]
            '..freccia media interrati...............[°C]
            If .posizioneTubazioni = 6 Or .posizioneTubazioni = 7 Then
                ' btrx is read only for positions 6 and 7. Every other position zeroes it so an
                ' earlier entry is not carried over.
                .btrx = LoadNum(txtBtrx.Text)
            Else
                .btrx = 0
            End If
            '...se "vano scale", "vano tecnico lavanderia", "esterno"
            If .posizioneTubazioni = 0 Or .posizioneTubazioni = 1 Or .posizioneTubazioni = 4 Then
                ' tAmb is forced to 20 only for positions 0, 1 and 4. Other positions leave tAmb
                ' unchanged.
                .tAmb = 20
            End If
            '..variabile di stato al calcolo delle staffe
            .staffePresenti = chkStaff.IsChecked
            ' lunghezzaEqSf is updated only when brackets are ticked. Otherwise the previous value
            ' stays.
            If .staffePresenti = True Then
                '..lungh. equiv. staffe...[m]
                .lunghezzaEqSf = LoadNum(txtLunghEqStaffe.Text)
            End If
            '..n° pompe..............................[ ]
            .numPompe = LoadNum(txtPompe.Text)
            '..n° valvole............................[ ]
            .numValvole = LoadNum(txtValvole.Text)
            '..n° flange.............................[ ]
            .numFlange = LoadNum(txtFlange.Text)
            '..lunghezza equiv.......................[m]
            .lunghezzaEqCT = LoadNum(txtLunghEq.Text)
            '..trasmissione equiv....................[W/m²]
            .trasmEq = LoadNum(txtTrasmEq.Text)
            '..tipologia di determ. temp. media......[ ]
            With .tempMedia
                '...origine del dato
                .origineDati = cboTipoCalcolo.SelectedIndex
                '...origine del dato stringa
                .origineDatiDescr = cboTipoCalcolo.Text
                ' Manual entry is recognised by the displayed text, not the index. Any other text
                ' falls through to the index switch below.
                If cboTipoCalcolo.Text = "Inserimento manuale" Then
                    '...temperatura media
                    .tAvg = LoadNum(TxtTAvg.Text)
                    '...tipologia dei terminali
                    .tipoTerminali = -1
                    '...temperatura di mandata
                    .tempMandata = 0
                    '...temperatura di ritorno
                    .tempRitorno = 0
                    '...potenza termica dei terminali
                    .potenzaTerminali = 0
                    '...esponente della curva caratteristica
                    .esponenteCurva = 0
                Else
                    ' Only indices 0 and 1 are handled. Any other index changes nothing here
                    ' except origineDati and origineDatiDescr.
                    Select Case .origineDati
                        ' Only tipoTerminali and tAvg are reset here. The supply, return, power
                        ' and exponent values keep their earlier values.
                        Case 0
                            '...tipologia dei terminali
                            .tipoTerminali = -1
                            '...temperatura media
                            .tAvg = 0
                        Case 1
                            '...temperatura media (se TC) {[°C] T.Mandata (Lp2) + T.Ritorno (Lp1)/2}
                            .tAvg = LoadNum(TxtTAvg.Text)
                            '...tipologia dei terminali
                            .tipoTerminali = -1
                            '...temperatura di mandata (se TC)
                            .tempMandata = 0
                            '...temperatura di ritorno (se TC)
                            .tempRitorno = 0
                            '...potenza termica dei terminali (se TC)
                            .potenzaTerminali = 0
                            '...esponente della curva caratteristica (se TC)
                            .esponenteCurva = 0
                    End Select
                End If
            End With
            With .calcTrasm
                '...origine dei dati del calcolo della trasmittanza
                .origineDati = cboOrigineDatiTrasmittanza.SelectedIndex
                '...tipologia di isolamento dei corpi scaldanti (Valore inserito)
                If .origineDati = 0 Then
                    '...tipologia delle tubazioni per isolamento
                    .tipoTubazioni = cboTipoTubazioni.SelectedIndex
                    '...diametro esterno tubazioni
                    .diametroEstTubo = LoadNum(txtDiametroEst.Text) / 1000
                    '...numero degli strati di isolante scelto
                    .numStratiIso = LoadNum(txtNumStrati.Text)
                    '...schede informzioni tubazioni
                    .strato = New System.Collections.Generic.List(Of Strati)()
                    ' The layer loop below runs over .strato.Count. Whatever this call leaves in
                    ' the new list sets how many layers are read. If the list stays empty, no
                    ' layer is read.
                    gestTabellaStrati(CInt(.numStratiIso))
                    '...se tubazioni non isolate
                    .interasseTubo = 0
                    ' A value outside 1..6 matches no case. lambdaG, Z, aAir and their origins
                    ' then stay as they were, and only interasseTubo is zeroed.
                    Select Case SceltaTubazione
                        Case NON_ISO_ARIA
                            ' This overrides the layer count read above. Together with the
                            ' SceltaTubazione <> 1 test, it means case 1 never carries insulation
                            ' layers.
                            .numStratiIso = 0
                            .originedatiLambdaG = 0
                            .origineDatiZ = 0
                            .lambdaG = LAMBDA_G
                            .Z = PROFONDITA_Z
                            ' Any IntEst other than "Interno", including an unset one, gives 10.
                            .aAir = IIf(IntEst = INTERNO, 4, 10)
                        Case ISO_ARIA
                            .aAir = IIf(IntEst = INTERNO, 4, 10)
                            .originedatiLambdaG = 0
                            .origineDatiZ = 0
                            .lambdaG = LAMBDA_G
                            .Z = PROFONDITA_Z
                        Case SING_MURO, SING_TERRA
                            '...origine dei dati per la lamdaG
                            .originedatiLambdaG = cboOrigineDatiLambdaG.SelectedIndex
                            '...origine dati della Z
                            .origineDatiZ = cboOrigineDatiZ.SelectedIndex
                            '...conduttività aria immobile
                            .lambdaG = LoadNum(txtLambdaG.Text)
                            '...spazio tra tubazione e isolante (valore)
                            .Z = LoadNum(txtZ.Text) / 1000
                        ' Only cases 4 and 6 set a centre distance. All other cases keep the 0
                        ' assigned above.
                        Case COPPIA_MURO, COPPIA_TERRA
                            '...origine dei dati per la lamdaG
                            .originedatiLambdaG = cboOrigineDatiLambdaG.SelectedIndex
                            '...origine dati della Z
                            .origineDatiZ = cboOrigineDatiZ.SelectedIndex
                            '...conduttività aria immobile
                            .lambdaG = LoadNum(txtLambdaG.Text)
                            '...spazio tra tubazione e isolante (valore)
                            .Z = LoadNum(txtZ.Text) / 1000
                            '...interasse
                            .interasseTubo = LoadNum(txtInterasse.Text) / 1000
                    End Select
                    '...spessori e lambda degli isolanti se tubazione isolata
                    If SceltaTubazione <> NON_ISO_ARIA Then
                        ' With no pipe type selected, the layers are not read and the list stays
                        ' as gestTabellaStrati left it.
                        If cboTipoTubazioni.SelectedIndex <> -1 Then
                            ' Only indices 0 to 4 map to form fields. A sixth or later entry gets
                            ' a Strati with only numStrato set.
                            For i As Integer = 0 To .strato.Count - 1
                                '...creazione di nuova riga con dati/campi dipendenti da i
                                Dim d As New Strati
                                d.numStrato = i + 1
                                Select Case i
                                    Case 0
                                        d.spessoreIso = LoadNum(txtSpesStrato1.Text) / 1000
                                        d.origineDatiLambda = cboOrigineStrato1.SelectedValue
                                        d.lambda = LoadNum(txtCondutStrato1.Text)
                                    Case 1
                                        d.spessoreIso = LoadNum(txtSpesStrato2.Text) / 1000
                                        d.origineDatiLambda = cboOrigineStrato2.SelectedValue
                                        d.lambda = LoadNum(txtCondutStrato2.Text)
                                    Case 2
                                        d.spessoreIso = LoadNum(txtSpesStrato3.Text) / 1000
                                        d.origineDatiLambda = cboOrigineStrato3.SelectedValue
                                        d.lambda = LoadNum(txtCondutStrato3.Text)
                                    Case 3
                                        d.spessoreIso = LoadNum(txtSpesStrato4.Text) / 1000
                                        d.origineDatiLambda = cboOrigineStrato4.SelectedValue
                                        d.lambda = LoadNum(txtCondutStrato4.Text)
                                    Case 4
                                        d.spessoreIso = LoadNum(txtSpesStrato5.Text) / 1000
                                        d.origineDatiLambda = cboOrigineStrato5.SelectedValue
                                        d.lambda = LoadNum(txtCondutStrato5.Text)
                                End Select
                                ' Indexed assignment replaces an existing element. It needs the
                                ' list to already hold i+1 items, which the Count bound
                                ' guarantees.
                                .strato(i) = d
                            Next
                        End If
                    End If
                Else
                    ' The strato list is not cleared in this branch, so any previous layers
                    ' remain. lambdaG 0.7 and Z 0.1 match the defaults of cases 1 and 2.
                    .tipoTubazioni = -1
                    .diametroEstTubo = 0
                    .numStratiIso = 0
                    .numStratiIso = 0
                    .originedatiLambdaG = 0
                    .origineDatiZ = 0
                    .lambdaG = LAMBDA_G
                    .Z = PROFONDITA_Z
                    .interasseTubo = 0
                End If
            End With
            ' The flag tells the calculation that the transmittance field holds the marker "CALC"
            ' rather than a number. The same text has already been passed to LoadNum above.
            If txtTrasmittanze.Text = "CALC" Then
                .txtTrasmCalc = True
            Else
                .txtTrasmCalc = False
            End If
        End With

    End Sub


End Class
