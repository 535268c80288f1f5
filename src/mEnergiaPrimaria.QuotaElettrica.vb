' Works out an electric quota for one zone from the zone table mCalcolo.DatiC.ZoneT. With
' suddivisione equal to 3 it returns the zone's own QMXEL divided by 1000. Otherwise it sums six
' per-service values over every zone into QMtot, sums the same six for the chosen zone into QMelZ,
' and returns QMelZ / QMtot as that zone's share of the total.
Partial Module mEnergiaPrimaria
   '-------------------------------------------------------------------
   Private Function CalcoloQMElettrico(ByVal guidzona As String, ByVal suddivisione As Integer) As Double
      Dim QM As Double = 0
      Dim QMtot As Double = 0
      Dim QMelZ As Double = 0
      ' Only the selected zone is read here; for example, a QMXEL of 2500 gives 2.5.
      If suddivisione = 3 Then
         QM = mCalcolo.DatiC.ZoneT(guidzona).QMXEL
         CalcoloQMElettrico = QM / 1000
      Else
         ' Each zone adds six terms to QMtot: FabbRisc, FabbRaff, FabbACS, FabbVent, Fill and
         ' FTrasp.
         For Each zz In mCalcolo.DatiC.ZoneT
            ' With the autonomous flag set, QMEl is used directly; otherwise QM is used, falling
            ' back to QMEl only when QM is exactly zero.
            If zz.Value.FabbRisc.Impianto_Autonomo Then
               QM = zz.Value.FabbRisc.QMill.QMEl
            Else
               QM = zz.Value.FabbRisc.QMill.QM
               If QM = 0 Then QM = zz.Value.FabbRisc.QMill.QMEl
            End If
            QMtot += QM

            If zz.Value.FabbRaff.Impianto_Autonomo Then
               QM = zz.Value.FabbRaff.QMill.QMEl
            Else
               QM = zz.Value.FabbRaff.QMill.QM
               If QM = 0 Then QM = zz.Value.FabbRaff.QMill.QMEl
            End If
            QMtot += QM
            If zz.Value.FabbACS.Impianto_Autonomo Then
               QM = zz.Value.FabbACS.QMill.QMEl
            Else
               QM = zz.Value.FabbACS.QMill.QM
               If QM = 0 Then QM = zz.Value.FabbACS.QMill.QMEl
            End If
            QMtot += QM
            ' The ventilation branch is chosen by the ImpiantoAutonomoV flag on FabbRisc, not by
            ' any flag on FabbVent.
            If zz.Value.FabbRisc.ImpiantoAutonomoV Then
               QM = zz.Value.FabbVent.QMill.QMEl
            Else
               QM = zz.Value.FabbVent.QMill.QM
               If QM = 0 Then QM = zz.Value.FabbVent.QMill.QMEl
            End If
            QMtot += QM
            ' Fill and FTrasp have no autonomous branch, so they always try QM first.
            QM = zz.Value.Fill.QMill.QM
            If QM = 0 Then QM = zz.Value.Fill.QMill.QMEl
            QMtot += QM
            QM = zz.Value.FTrasp.QMill.QM
            If QM = 0 Then QM = zz.Value.FTrasp.QMill.QMEl
            QMtot += QM
         Next
         ' The same six-term selection is repeated for the requested zone alone. For example, zone
         ' terms summing to 30 against a total of 120 give 0.25.
         If mCalcolo.DatiC.ZoneT(guidzona).FabbRisc.Impianto_Autonomo Then
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRisc.QMill.QMEl
         Else
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRisc.QMill.QM
            If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRisc.QMill.QMEl
         End If
         QMelZ += QM

         If mCalcolo.DatiC.ZoneT(guidzona).FabbRaff.Impianto_Autonomo Then
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRaff.QMill.QMEl
         Else
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRaff.QMill.QM
            If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).FabbRaff.QMill.QMEl
         End If
         QMelZ += QM
         If mCalcolo.DatiC.ZoneT(guidzona).FabbACS.Impianto_Autonomo Then
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbACS.QMill.QMEl
         Else
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbACS.QMill.QM
            If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).FabbACS.QMill.QMEl
         End If
         QMelZ += QM
         If mCalcolo.DatiC.ZoneT(guidzona).FabbRisc.ImpiantoAutonomoV Then
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbVent.QMill.QMEl
         Else
            QM = mCalcolo.DatiC.ZoneT(guidzona).FabbVent.QMill.QM
            If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).FabbVent.QMill.QMEl
         End If
         QMelZ += QM
         QM = mCalcolo.DatiC.ZoneT(guidzona).Fill.QMill.QM
         If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).Fill.QMill.QMEl
         QMelZ += QM
         QM = mCalcolo.DatiC.ZoneT(guidzona).FTrasp.QMill.QM
         If QM = 0 Then QM = mCalcolo.DatiC.ZoneT(guidzona).FTrasp.QMill.QMEl
         QMelZ += QM

         ' When QMtot is zero or negative, the return value is never assigned, so the function
         ' returns the Double default of 0.
         If QMtot > 0 Then
            CalcoloQMElettrico = QMelZ / QMtot
         End If
      End If
   End Function


End Module
