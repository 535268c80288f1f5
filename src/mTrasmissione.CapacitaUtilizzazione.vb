' Computes thermal-calculation inputs from an XML project and from 12-entry arrays held in
' mCalcolo. wCm sums capacity times surface of the thermal-capacity elements into a heating total
' and a cooling total. wetagnH and wetagnC derive a per-entry ratio gamma and a factor EtaGn:
' wetagnH works on the heating record it is passed, and wetagnC works on the shared
' mCalcolo.mCooling record. CalcoloSuperficieUtileAuto registers every zone in DatiC.ZoneT, then
' writes per-zone and building-wide area totals. Option Compare Text makes every = "True" test
' below case-insensitive, so "true" or "TRUE" also count.
Option Compare Text

Partial Module mTrasmissione

    ''' <summary>
    ''' Always returns True. Both totals are reset to 0 first, so with no Elemento nodes the caller
    ''' gets 0 and 0. An element flagged for both services adds its product to each: Capacita 50 and
    ''' Superficie 10 adds 500 to both totals.
    ''' </summary>
    Private Function wCm(xmlIn As Chilkat.Xml, _
                         ByRef pCmH As Double, _
                         ByRef pCmC As Double) As Boolean
        Dim xmlChild As Chilkat.Xml
        Dim Superficie, Capacita As Double
        pCmH = 0
        pCmC = 0

        xmlChild = XMLPointerToPath(xmlIn, "Capacita_Termica|Elemento")
        While Not xmlChild Is Nothing
            Superficie = LoadNum(XMLValueFromPath(xmlChild, "Superficie"))
            Capacita = LoadNum(XMLValueFromPath(xmlChild, "Capacita"))

            If XMLValueFromPath(xmlChild, "Riscaldamento") = "True" Then pCmH += Capacita * Superficie
            If XMLValueFromPath(xmlChild, "Raffrescamento") = "True" Then pCmC += Capacita * Superficie
            xmlChild = xmlChild.NextSibling
        End While

        Return True
    End Function

    ''' <summary>
    ''' For each of the 12 entries, gamma is the sum of Qint, QsolTR, Qsol_U and Qint_U, divided by
    ''' the sum of Qd through Qxs_U minus QsolOP.
    ''' </summary>
    Private Sub wetagnH(mheatingZ As mDatiCalcolo)

        Dim Kn, tgn As Single

        For J As Integer = 0 To 11

            mheatingZ.gamma(J) = 0
            Dim dAB As Single = mheatingZ.Qd(J) + mheatingZ.Qg(J) + mheatingZ.Qu(J) + mheatingZ.Qa(J) + mheatingZ.Qve(J)
            dAB += mheatingZ.QxsOP(J) + mheatingZ.QxsTR(J) + mheatingZ.Qxs_U(J)

            dAB -= mheatingZ.QsolOP(J)
            ' When the divisor is 0, gamma stays at the 0 set above.
            If dAB <> 0 Then
                Dim dALL As Single = mheatingZ.Qint(J) + mheatingZ.QsolTR(J) + mheatingZ.Qsol_U(J) + mheatingZ.Qint_U(J)
                mheatingZ.gamma(J) = dALL / dAB
            End If

            Kn = mheatingZ.gamma(J)
            ' Example: Tau 30 gives tgn 3, and with Kn 0.5 EtaGn = (1-0.125)/(1-0.0625) ≈ 0.9333.
            ' At Kn exactly 1 the general formula would give 0/0, so the separate branch gives 3/4
            ' = 0.75 instead.
            tgn = 1 + mheatingZ.Tau(J) / 15
            If Kn < 0 Then
                mheatingZ.EtaGn(J) = 1 / Kn
            ElseIf Kn = 1 Then
                mheatingZ.EtaGn(J) = tgn / (tgn + 1)
            Else
                ' When gamma is exactly 0, no branch assigns EtaGn, so the entry keeps whatever
                ' value it already held.
                If mheatingZ.gamma(J) > 0 Then mheatingZ.EtaGn(J) = (1 - (Kn ^ tgn)) / (1 - (Kn ^ (tgn + 1)))
            End If
            ' Rounding to 4 decimals happens after EtaGn is computed, so EtaGn is based on the
            ' unrounded ratio.
            mheatingZ.gamma(J) = Math.Round(mheatingZ.gamma(J), 4)
            mheatingZ.EtaGn(J) = Math.Round(mheatingZ.EtaGn(J), 4)

        Next
    End Sub
    ''' <summary>
    ''' Reads gamma inputs from the shared mCalcolo.mCooling record but writes the factor into the
    ''' caller's EtaGn array. Entries whose gg_attivazione is 0 or less keep gamma and EtaGn at 0.
    ''' </summary>
    Private Sub wetagnC(qht As Double(), EtaGn As Single(), gg_attivazione() As Integer)
        Dim Kn, tgn, tau_ca As Single
        For J As Integer = 0 To 11
            mCalcolo.mCooling.gamma(J) = 0
            EtaGn(J) = 0
            If gg_attivazione(J) > 0 Then
                ' The Double qht(J) is converted to Boolean, so any nonzero value passes. A zero
                ' qht leaves gamma at 0, and therefore EtaGn at 0.
                If qht(J) Then mCalcolo.mCooling.gamma(J) = mCalcolo.mCooling.Qgn(J) / qht(J)
                Kn = mCalcolo.mCooling.gamma(J)
                tgn = mCalcolo.mCooling.Tau(J) / 17
                Dim cca As Single = 0
                If mCalcolo.mCooling.Af > 0 Then cca = 13 * (mCalcolo.mCooling.Aw / mCalcolo.mCooling.Af)

                ' Example: Tau 17 gives tgn 1, and Aw/Af 0.1 gives cca 1.3, so tau_ca = 7.8. With
                ' Kn 2, EtaGn = (1-2^-7.8)/(1-2^-8.8) ≈ 0.9978. A negative tau_ca is clamped to 0
                ' below.
                tau_ca = 8.1F + tgn - cca

                If tau_ca < 0 Then tau_ca = 0
                If Kn < 0 Then
                    EtaGn(J) = 1

                ElseIf Kn = 1 Then
                    EtaGn(J) = tau_ca / (tau_ca + 1)
                Else
                    If mCalcolo.mCooling.gamma(J) > 0 Then EtaGn(J) = (1 - (Kn ^ (-tau_ca))) / (1 - (Kn ^ (-(tau_ca + 1))))
                End If
                mCalcolo.mCooling.gamma(J) = Math.Round(mCalcolo.mCooling.gamma(J), 4)
                EtaGn(J) = Math.Round(EtaGn(J), 4)
            End If

        Next

    End Sub

    ''' <summary>
    ''' SU and SuTOT_AreaTerz hold one zone's room areas and are cleared after each zone. SuH and
    ''' SuC are never reset and receive the same areas, so they always end up equal.
    ''' </summary>
    Public Function CalcoloSuperficieUtileAuto(xmlIn As Chilkat.Xml) As Double
        Dim xmlChild, xmlEnv As Chilkat.Xml
        Dim SU, Area As Single
        Dim SuTOT_AreaTerz, Riscaldamento, Raffrescamento, Termici, Illuminazione, Trasporto, Acqua_Calda, Ventilazione As Single
        Dim SuH, SuC, ApeconvSU As Single
        Dim zonaKey As String
        Dim isApertura As Boolean

        Riscaldamento = 0
        Raffrescamento = 0
        Acqua_Calda = 0
        Ventilazione = 0
        Illuminazione = 0
        Trasporto = 0
        SU = 0
        SuTOT_AreaTerz = 0
        ApeconvSU = 0
        Area = 0
        xmlChild = XMLPointerToPath(xmlIn, "Zone|Zona")
        While Not xmlChild Is Nothing
            isApertura = IIf(XMLValueFromPath(xmlChild, "Dati_Generali|ApeConvenzionale") = "True", True, False)

            zonaKey = xmlChild.GetAttrValue("guid")
            Dim z As New Fzone
            z.Guid = zonaKey
            z.Id = xmlChild.GetAttrValue("id")
            ' Keyed by the zone's guid attribute; the writes below look the zone up by that same
            ' key.
            DatiC.ZoneT.Add(zonaKey, z)

            xmlEnv = XMLPointerToPath(xmlChild, "Ambienti|Ambiente")
            While Not xmlEnv Is Nothing
                Area = LoadNum(XMLValueFromPath(xmlEnv, "Dati_Generali|Area"))

                SU += Area
                SuTOT_AreaTerz += Area
                SuH += Area
                SuC += Area
                ' Service flags are read from the zone, not the room, so every room in a zone that
                ' has the service adds its full area.
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Presente") = "True" Then Riscaldamento += Area
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True" Then Raffrescamento += Area
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Presente") = "True" Then Acqua_Calda += Area
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Ventilazione|Presente") = "True" Then Ventilazione += Area
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Illuminazione|Presente") = "True" Then Illuminazione += Area
                If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Trasporto|Presente") = "True" Then Trasporto += Area

                xmlEnv = xmlEnv.NextSibling
            End While

            ' ApeconvSU collects the area of zones whose ApeConvenzionale flag is not "True".
            If Not isApertura Then ApeconvSU += SuTOT_AreaTerz


            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUHnd = Math.Round(SuTOT_AreaTerz, 4)
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUCnd = Math.Round(SuTOT_AreaTerz, 4)
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUEP = Math.Round(SuTOT_AreaTerz, 4)

            ' Each per-zone service area is either the whole zone area or 0. For example, rooms of
            ' 20 and 30 in a zone with heating but no cooling give SUH 50 and SUC 0.
            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUH = Math.Round(Termici, 4)
            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUC = Math.Round(Termici, 4)

            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUW = Math.Round(Termici, 4)
            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Ventilazione|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUV = Math.Round(Termici, 4)
            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Illuminazione|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUL = Math.Round(Termici, 4)
            If XMLValueFromPath(xmlChild, "Dati_Generali|Servizi_Inclusi|Trasporto|Presente") = "True" Then Termici = SU Else Termici = 0
            mCalcolo.DatiC.ZoneT(zonaKey).DDim.SUT = Math.Round(Termici, 4)

            SU = 0
            SuTOT_AreaTerz = 0

            xmlChild = xmlChild.NextSibling
        End While

        mCalcolo.DatiC.IDim.SUHnd = Math.Round(SuH, 5) ' servono per IF and Solar DATA
        mCalcolo.DatiC.IDim.SUCnd = Math.Round(SuC, 5) ' servono per IF and Solar DATA
        ' Because SuH and SuC always match, SUEP equals both of them.
        mCalcolo.DatiC.IDim.SUEP = Math.Round(IIf(SuH > SuC, SuH, SuC), 5)
        mCalcolo.DatiC.IDim.SUH = Math.Round(Riscaldamento, 5)
        mCalcolo.DatiC.IDim.SUC = Math.Round(Raffrescamento, 5)
        mCalcolo.DatiC.IDim.SUV = Math.Round(Ventilazione, 5)
        mCalcolo.DatiC.IDim.SUL = Math.Round(Illuminazione, 5)
        mCalcolo.DatiC.IDim.SUW = Math.Round(Acqua_Calda, 5)
        mCalcolo.DatiC.IDim.SUT = Math.Round(Trasporto, 5)
        mCalcolo.DatiC.IDim.ApeconvSU = Math.Round(ApeconvSU, 5)
        ' Returns the building's total heated area, the same sum stored in IDim.SUH but unrounded.
        Return Riscaldamento

    End Function


End Module
