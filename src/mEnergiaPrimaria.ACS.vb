' Computes domestic hot water (ACS) energy indicators for either one zone or the whole building
' and stores them in the shared calculation data under `mCalcolo.DatiC`. `wProcACS` reads totals
' already produced elsewhere in `DatiC`, converts them by dividing by 1000, and derives per-area
' and ratio values from a useful surface taken from the plant XML or from the zone or building
' dimensions. Those totals must be filled before it runs. `Option Compare Text` makes the `sezione
' = "Zona"` checks case-insensitive.
Option Compare Text

Imports IXDEZA.mGlobalEnum

Partial Module mEnergiaPrimaria

    Public Enum SISTEMA_CLASSIFICAZIONE_EDIFICIO
        RESIDENZIALE = 1
        NON_RESIDENZIALE = 2
    End Enum

#Region "ACS"

    ''' <summary>
    ''' Does nothing when `richiesto` is False. Any `sezione` other than "Zona" selects the
    ''' building-wide data, and `id_zona` is then not read.
    ''' </summary>
    Public Sub wProcACS(ByVal xmlIn As Chilkat.Xml, ByVal xmlImpiantoIn As Chilkat.Xml, ByVal richiesto As Boolean, ByVal sezione As String, ByVal id_zona As String)

        If richiesto = True Then
            Dim QeffDev As Single = 0
            Dim QPnDev As Double = 0
            Dim SUeffDev As Single = 0
            Dim EpeffDev As Single = 0
            Dim EppnDev As Single = 0
            Dim Mill_QM As Double = 0
            Dim SUDev As Single = 0




            ' The surface declared in the plant XML wins only when it parses to a positive number.
            ' Otherwise the zone's or building's `SUEP` is used. A zero result disables every
            ' per-area value below.
            If mGlobalFunctions.LoadNum(xmlImpiantoIn.FindChild("Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Superficie_Utile").Content) > 0 Then
                SUDev = mGlobalFunctions.LoadNum(xmlImpiantoIn.FindChild("Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Superficie_Utile").Content)
            Else
                If sezione = "Zona" Then
                    SUDev = mCalcolo.DatiC.ZoneT(id_zona).DDim.SUEP
                Else
                    SUDev = mCalcolo.DatiC.IDim.SUEP
                End If
            End If

            Dim EPgl As Double
            Dim EpgInv As Double
            Dim Qren As Double
            Dim QR As Double
            Dim QRenDev As Double
            Dim QRel As Double
            ' Both branches read the same set of totals, from the zone's `EPW` or from the
            ' building's `IEPglW`. `Mill_QM` falls back to `QMCalc` when `QM` is zero.
            If sezione = "Zona" Then
                QeffDev = mCalcolo.DatiC.ZoneT(id_zona).EPW.Qt
                QPnDev = mCalcolo.DatiC.ZoneT(id_zona).EPW.QNrenT
                EPgl = SumRange(mCalcolo.DatiC.ZoneT(id_zona).EPW.QP_Eres, 0, 12)
                Qren = mCalcolo.DatiC.ZoneT(id_zona).EPW.QrenT
                QR = mCalcolo.DatiC.ZoneT(id_zona).EPW.QR
                QRenDev = mCalcolo.DatiC.ZoneT(id_zona).EPW.Qren
                QRel = mCalcolo.DatiC.ZoneT(id_zona).EPW.Qelren
                Mill_QM = mCalcolo.DatiC.ZoneT(id_zona).FabbACS.QMill.QM
                If Mill_QM = 0 Then Mill_QM = mCalcolo.DatiC.ZoneT(id_zona).FabbACS.QMill.QMCalc
            Else
                QeffDev = mCalcolo.DatiC.IEPglW.Qt
                QPnDev = mCalcolo.DatiC.IEPglW.QNrenT
                EPgl = SumRange(mCalcolo.DatiC.IEPglW.QP_Eres, 0, 12)
                Qren = mCalcolo.DatiC.IEPglW.QrenT
                QR = mCalcolo.DatiC.IEPglW.QR
                QRenDev = mCalcolo.DatiC.IEPglW.Qren
                QRel = mCalcolo.DatiC.IEPglW.Qelren
                Mill_QM = mCalcolo.DatiC.IACS.QMill.QM
                If Mill_QM = 0 Then Mill_QM = mCalcolo.DatiC.IACS.QMill.QMCalc

            End If


            ' Totals are divided by 1000 and rounded to four decimals. For example, `Qt` 12345678
            ' becomes 12345.678, and with a 150 surface `SUeffDev` becomes 82.3045.
            QeffDev = Math.Round(QeffDev / 1000, 4)
            If SUDev > 0 Then
                SUeffDev = Math.Round(QeffDev / SUDev, 4)


            End If


            QPnDev = Math.Round(QPnDev / 1000, 4)
            Qren = Math.Round(Qren / 1000, 4)
            ' `EPgl` is the `SumRange` of `QP_Eres` over indices 0 to 12. It is scaled but, unlike
            ' the other totals, not rounded.
            EPgl = EPgl / 1000.0R

            ' Primary energy net of `EPgl`. For example, `QPnDev` 200, `Qren` 50 and `EPgl` 30
            ' give 220, so a `QeffDev` of 110 yields an `EpeffDev` of 0.5. The ratio stays 0
            ' unless this net value is positive.
            EpgInv = QPnDev + Qren - EPgl
            If EpgInv > 0 Then
                EpeffDev = Math.Round(QeffDev / EpgInv, 4)
            End If


            ' Non-renewable primary energy per unit of surface. It stays 0 when the surface is not
            ' positive.
            If SUDev > 0 Then
                EppnDev = Math.Round(QPnDev / SUDev, 4)
            End If


            If SUDev > 0 Then
                ' This overwrites EpgInv with renewable energy per area. When the area is zero,
                ' EpgInv is set to 0.
                EpgInv = Math.Round(Qren / SUDev, 4)
            Else
                EpgInv = 0
            End If

            ' Only the zone branch adds a second `QM` fallback, to the heating `QMCalc`, and
            ' writes `QM`. The building branch leaves `fACS.QM` untouched. `Q` and `Qeff` receive
            ' the same value.
            If sezione = "Zona" Then
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.presente = richiesto
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.SuperficieUtile = Math.Round(SUDev, 4)
                If Mill_QM = 0 Then Mill_QM = mCalcolo.DatiC.ZoneT(id_zona).FabbRisc.QMill.QMCalc
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.QM = Mill_QM
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Q = Math.Round(QeffDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Qeff = Math.Round(QeffDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Epinvol = Math.Round(SUeffDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Qren = Math.Round(QRenDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Qelren = Math.Round(QRel, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Qpnren = Math.Round(QPnDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Epnren = Math.Round(EppnDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Etagms = Math.Round(EpeffDev, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.QPren = Math.Round(Qren, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Epren = EpgInv
                ' `QPtot` adds non-renewable and renewable primary energy. `Eptot` adds their
                ' per-area counterparts, because `EpgInv` now holds renewable energy per area.
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.QPtot = Math.Round(QPnDev + Qren, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.Eptot = Math.Round(EppnDev + EpgInv, 4)
                mCalcolo.DatiC.ZoneT(id_zona).EPcalc.fACS.QR = Math.Round(QR, 4)
            Else
                mCalcolo.DatiC.IEPcalc.fACS.presente = richiesto
                mCalcolo.DatiC.IEPcalc.fACS.SuperficieUtile = Math.Round(SUDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Q = Math.Round(QeffDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Qeff = Math.Round(QeffDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Epinvol = Math.Round(SUeffDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Qren = Math.Round(QRenDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Qelren = Math.Round(QRel, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Qpnren = Math.Round(QPnDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Epnren = Math.Round(EppnDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Etagms = Math.Round(EpeffDev, 4)
                mCalcolo.DatiC.IEPcalc.fACS.QPren = Math.Round(Qren, 4)
                ' `EpgInv` was already rounded when computed. So this rounding gives the same
                ' stored value as the unrounded assignment in the zone branch.
                mCalcolo.DatiC.IEPcalc.fACS.Epren = Math.Round(EpgInv, 4)
                mCalcolo.DatiC.IEPcalc.fACS.QPtot = Math.Round(QPnDev + Qren, 4)
                mCalcolo.DatiC.IEPcalc.fACS.Eptot = Math.Round(EppnDev + EpgInv, 4)
                mCalcolo.DatiC.IEPcalc.fACS.QR = Math.Round(QR, 4)
            End If
        End If
    End Sub




#End Region

End Module
