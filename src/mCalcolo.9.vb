Option Compare Text

Partial Module mCalcolo

    ''' <summary>
    ''' Stagione di riscaldamento di una zona (UNI/TS 11300-1, 10.1) dal bilancio mensile già
    ''' calcolato in mHeatingZ (MJ): il riscaldamento serve nei giorni in cui la temperatura esterna
    ''' giornaliera è sotto la temperatura limite θi - (η·apporti - extraflussi + apporti solari
    ''' opachi) / (H·t), interpolate giorno per giorno dai valori mensili. L'accensione è il primo
    ''' giorno di riscaldamento dopo il 30 giugno, lo spegnimento l'ultimo fino al 30 giugno (0 se
    ''' nessuno). Una zona senza dispersioni prende il periodo del DPR 412/93. Scrive mHeatingZ.ds.
    ''' </summary>
    Public Sub cLimitiFunzionamentoZona(ByVal mHeatingZ As mDatiCalcolo)
        Const F As Double = 0.0864
        Dim Tlim(11) As Double
        Dim Te(11) As Double
        Dim TlimG(364) As Double
        Dim TeG(364) As Double
        Dim H, t, Ti, dispersioni, bilancio As Double
        Dim valido As Boolean = False

        For m As Integer = 0 To 11
            Te(m) = DClimaticiH.Tmae(m)
            H = mHeatingZ.Htradj(m) + mHeatingZ.hveadj(m)
            t = F * GGMese(m)
            Tlim(m) = Te(m)
            If H > 0 AndAlso t > 0 AndAlso mHeatingZ.Htradj(m) > 0 Then
                ' temperatura interna ricavata dalle dispersioni per trasmissione del mese
                dispersioni = mHeatingZ.Qd(m) + mHeatingZ.Qg(m) + mHeatingZ.Qu(m) + mHeatingZ.Qa(m)
                Ti = Te(m) + dispersioni / (mHeatingZ.Htradj(m) * t)
                bilancio = mHeatingZ.QxsOP(m) + mHeatingZ.QxsTR(m) + mHeatingZ.Qxs_U(m) - mHeatingZ.QsolOP(m) -
                           mHeatingZ.EtaGn(m) * (mHeatingZ.Qint(m) + mHeatingZ.Qint_U(m) + mHeatingZ.QsolTR(m) + mHeatingZ.Qsol_U(m))
                Tlim(m) = Ti + bilancio / (H * t)
                valido = True
            End If
        Next

        With mHeatingZ.ds
            If Not valido Then
                .gOn = mHeatingP412.ds.gOn : .mOn = mHeatingP412.ds.mOn
                .gOff = mHeatingP412.ds.gOff : .mOff = mHeatingP412.ds.mOff
                .ng = mHeatingP412.ds.ng
                Exit Sub
            End If

            mTrasmissione.cInterpolazione_GiorniAnno(TeG, Te)
            mTrasmissione.cInterpolazione_GiorniAnno(TlimG, Tlim)

            Dim d As Integer
            Dim ultimoPrimavera As Integer = -1
            Dim primoAutunno As Integer = -1
            Dim finePrimoSemestre As Integer = DateSerial(2010, 6, 30).DayOfYear - 1
            For d = 0 To 364
                If TeG(d) < TlimG(d) Then
                    If d <= finePrimoSemestre Then
                        ultimoPrimavera = d
                    ElseIf primoAutunno < 0 Then
                        primoAutunno = d
                    End If
                End If
            Next

            Dim giorno As Date
            .gOff = 0 : .mOff = 0 : .gOn = 0 : .mOn = 0 : .ng = 0
            If ultimoPrimavera >= 0 Then
                giorno = DateSerial(2010, 1, 1).AddDays(ultimoPrimavera)
                .gOff = giorno.Day : .mOff = giorno.Month
                .ng += ultimoPrimavera + 1
            End If
            If primoAutunno >= 0 Then
                giorno = DateSerial(2010, 1, 1).AddDays(primoAutunno)
                .gOn = giorno.Day : .mOn = giorno.Month
                .ng += 365 - primoAutunno
            End If
            If ultimoPrimavera < 0 AndAlso primoAutunno < 0 Then
                .gOn = mHeatingP412.ds.gOn : .mOn = mHeatingP412.ds.mOn
                .gOff = mHeatingP412.ds.gOff : .mOff = mHeatingP412.ds.mOff
                .ng = 0
            End If
        End With
    End Sub

End Module
