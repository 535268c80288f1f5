' Computes, month by month over twelve slots, the electricity that zones and the whole building
' use for hot water, heating, cooling, lighting, ventilation and transport, and how much of it
' on-site photovoltaic and cogeneration output covers. A first loop works one zone at a time. It
' sums auxiliary and electric-generator demand, takes the zone's photovoltaic share, then takes
' its cogeneration share from what is left, and stores the residual demand, the shares and the
' surplus on zona.Value.Enel. A second pass builds the same sums at building level, adding the
' DatiC.I* objects, allocates building production the same way and writes DatiC.IEnel. When the
' building has production, a last loop splits building totals and production across the zones and
' overwrites each zone's production, shares and surplus, so the passes must run in this order.
' Option Compare Text makes the string tests against "0" text comparisons.
Option Compare Text

Partial Module mEnergiaPrimaria


    ''' <summary>
    ''' Calcolo fabbisogno di energia elettrica per auxiliari
    ''' </summary>
    ''' <param name="xmlIn">nodo xml Involucro</param>
    Public Function cFabbisognoEnergiaElettrica(ByVal xmlIn As Chilkat.Xml, ByVal fDetrazioneAutoconsumo As Boolean, ByVal erif As Boolean) As Boolean

        ' Every monthly array here has slots 0 to 11, and every loop in the function walks exactly
        ' that range. H, W, C, L, V and T follow the service labels in the section comments:
        ' heating, hot water, cooling, lighting, ventilation and transport. Aux arrays hold
        ' auxiliary consumption and Gen arrays hold generator electricity. FV arrays hold the part
        ' covered by production, and Ut arrays hold the building totals that the photovoltaic
        ' split is computed from.
        Dim QHElAux(11) As Double
        Dim QWElAux(11) As Double
        Dim QCElAux(11) As Double
        Dim QLElAux(11) As Double
        Dim QVElAux(11) As Double
        Dim QTElAux(11) As Double
        Dim QHElAuxUt(11) As Double
        Dim QWElAuxUt(11) As Double
        Dim QCElAuxUt(11) As Double
        Dim QHElGenUt(11) As Double
        Dim QWElGenUt(11) As Double
        Dim QCElGenUt(11) As Double
        Dim QVElAuxTT(11) As Double
        Dim QHElGen(11) As Double
        Dim QWElGen(11) As Double
        Dim QCElGen(11) As Double
        Dim QelPv(11) As Double     '           Energia elettrica prodotta dal fotovoltaico eel in kWh
        Dim Qelcg(11) As Double     '           Energia elettrica prodotta da cogenerazione in kWh
        Dim Qelcgren(11) As Double  '           Energia elettrica prodotta da cogenerazione rinnovabile in kWh
        Dim sommaA(11) As Double
        Dim EELPVExp(11) As Double
        Dim QHElAuxFV(11) As Double
        Dim QWElAuxFV(11) As Double
        Dim QCElAuxFV(11) As Double
        Dim QLElAuxFV(11) As Double
        Dim QVElAuxFV(11) As Double
        Dim QTElAuxFV(11) As Double
        Dim QHElGenFV(11) As Double
        Dim QWElGenFV(11) As Double
        Dim QCElGenFV(11) As Double
        Dim QHElAuxFVUt(11) As Double
        Dim QWElAuxFVUt(11) As Double
        Dim QCElAuxFVUt(11) As Double
        Dim QLElAuxFVUt(11) As Double
        Dim QVElAuxFVUt(11) As Double
        Dim QTElAuxFVUt(11) As Double
        Dim QHElGenFVUt(11) As Double
        Dim QWElGenFVUt(11) As Double
        Dim QCElGenFVUt(11) As Double

        ' In every allocation block, ExpQWnoRif holds the month's demand that production may
        ' cover. ExpQW2 holds the covered amount, the smaller of that demand and the available
        ' production. Both are reset at the start of each month.
        Dim ExpQW2 As Double
        Dim ExpQWnoRif As Double
        Dim cIstz As Integer
        Dim fEnergiaElettricaOnSite As Boolean
        ' fRipartizioneZone starts as False, the Boolean default. It becomes True only when
        ' building-level production exists, and it alone decides whether the final per-zone split
        ' runs.
        Dim fRipartizioneZone As Boolean
        Dim sguid As String
        Dim QMEl As Single
        Dim QelTot As Double
        Dim QFabbElXEn(11) As Double
        Dim QFabbElXEnGlob(11) As Double

        Dim counttot As Double
        Dim countE As Double
        Dim countA As Double
        Dim EVA As Double
        Dim EVr As Single
        Dim xmlNodo As Chilkat.Xml
        Dim xnZona As Chilkat.Xml
        Dim suddivisione As Integer
        Dim sguidZ As String
        Dim nZone As Integer

        ' First pass, one zone per iteration. It builds the zone's monthly demand in QFabbElXEn,
        ' covers it first with the zone's own photovoltaic output and then with its cogeneration
        ' output, and leaves the residual per-service values on zona.Value.Enel. The final zone
        ' split reads those values back.
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT

            ' QFabbElXEn is rebuilt from zero for each zone, so one zone's demand never leaks into
            ' the next. Each service block below adds its monthly values into it.
            QFabbElXEn = Nothing
            ReDim QFabbElXEn(11)

            sguid = zona.Value.Guid

            QWElGen = Nothing
            QWElAux = Nothing
            ReDim QWElGen(11)
            ReDim QWElAux(11)

            'ACS
            For cIstz = 0 To 11
                ' Distribution auxiliaries of the zone's hot-water plant come first. Generator
                ' auxiliaries and self-consumption auxiliaries are added per generator in the loop
                ' below.
                QWElAux(cIstz) += zona.Value.FabbACS.Qauxd(cIstz)           'Q(i,j,pv)il
                QWElAux(cIstz) += zona.Value.FabbACS.Qauxdpp(cIstz)         'Q(i,j,pv)il+pp
            Next

            For Each Isot As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbACS.gt.Gen

                For cIstz = 0 To 11
                    QWElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                    QWElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                Next

                ' Only generators whose Combustibile_id192 is "0" add their Qel to the generator
                ' electricity. For any other fuel, only the auxiliaries above count as
                ' electricity.
                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    For cIstz = 0 To 11
                        QWElGen(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                    Next
                End If
            Next

            ' Hot-water auxiliaries and electric-generator energy both become part of the zone's
            ' monthly demand that production may cover.
            For cIstz = 0 To 11
                QFabbElXEn(cIstz) += QWElAux(cIstz)
                QFabbElXEn(cIstz) += QWElGen(cIstz)
            Next

            'riscaldamento
            QHElAux = Nothing
            QHElGen = Nothing
            ReDim QHElAux(11)
            ReDim QHElGen(11)

            For cIstz = 0 To 11
                QHElAux(cIstz) += zona.Value.FabbRisc.QauxE(cIstz)           'Q(i,j,pv)il
                QHElAux(cIstz) += zona.Value.FabbRisc.QauxD(cIstz)           'Q(i,j,pv)il
                QHElAux(cIstz) += zona.Value.FabbRisc.Qauxdpp(cIstz)         'Q(i,j,pv)il+pp
            Next

            For Each Isot As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbRisc.gt.Gen

                For cIstz = 0 To 11
                    QHElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                    QHElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                Next

                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    For cIstz = 0 To 11
                        QHElGen(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                    Next
                End If
            Next

            For cIstz = 0 To 11
                ' Only heating auxiliaries are floored at zero before they enter the demand. A
                ' negative month is stored as 0 and also becomes the base for the photovoltaic
                ' share below.
                If QHElAux(cIstz) < 0 Then QHElAux(cIstz) = 0
                QFabbElXEn(cIstz) += QHElAux(cIstz)
                QFabbElXEn(cIstz) += QHElGen(cIstz)
            Next

            'raffrescamento
            QCElAux = Nothing
            QCElGen = Nothing
            ReDim QCElAux(11)
            ReDim QCElGen(11)

            For cIstz = 0 To 11
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxe(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxd(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxcp(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxgn(cIstz)
            Next

            ' Cooling generator electricity is taken from the zone's single cooling subsystem as a
            ' whole, and only when its Combustibile_id192 is "0". Plain assignment is enough,
            ' because the array was just reallocated.
            If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                For cIstz = 0 To 11
                    QCElGen(cIstz) = zona.Value.FabbRaff.Qdelel(cIstz)
                Next
            End If

            For cIstz = 0 To 11
                QFabbElXEn(cIstz) += QCElAux(cIstz)
                QFabbElXEn(cIstz) += QCElGen(cIstz)
            Next

            'Illuminazione
            QLElAux = Nothing
            ReDim QLElAux(11)

            For cIstz = 0 To 11
                ' Lighting has no auxiliary or generator split, so the zone's Qill goes straight
                ' into the lighting array.
                QLElAux(cIstz) = zona.Value.Fill.Qill(cIstz)
            Next

            For cIstz = 0 To 11
                QFabbElXEn(cIstz) += QLElAux(cIstz)
            Next

            'Ventilazione
            QVElAux = Nothing
            ReDim QVElAux(11)
            ' In a normal run, ventilation electricity is the zone's EVi. In a reference run (erif
            ' True), it is rebuilt from the input XML flow rates and the zone's EV value.
            If erif = False Then
                For cIstz = 0 To 11
                    QVElAux(cIstz) = zona.Value.FabbVent.EVi(cIstz)
                Next
            ElseIf erif = True Then 'se calcolo di riferimento

                ' The counters start at zero, so a zone without an Impianto or Ventilazione node
                ' ends with counttot = 0 and therefore zero ventilation electricity in every
                ' month.
                countA = 0 : countE = 0 : counttot = 0

                'ricavo consumo per ventilazione dall'xml in ingresso
                xmlNodo = xmlIn.FindChild("Zone")
                ' If no Zona element carries this guid, xnZona is Nothing and the next line
                ' throws.
                xnZona = xmlNodo.SearchForAttribute(xmlNodo, "Zona", "guid", sguid)
                If xnZona.FindChild("Impianto") IsNot Nothing Then
                    If xnZona.FindChild("Impianto|Ventilazione") IsNot Nothing Then
                        xmlNodo = xnZona.FindChild("Impianto|Ventilazione|Distribuzione_Aria|Immissione|Sottosistema")
                        countA = 0
                        While xmlNodo IsNot Nothing
                            ' Each Sottosistema must contain Fabbisogni_Elettrici|Potenza and
                            ' Portata_Effettiva, because Content is read straight from the
                            ' FindChild result. Only subsystems with a positive power add their
                            ' effective flow rate to countA.
                            EVr = CSng(LoadNum(xmlNodo.FindChild("Fabbisogni_Elettrici|Potenza").Content))
                            If EVr > 0 Then
                                countA += LoadNum(xmlNodo.FindChild("Portata_Effettiva").Content)
                            End If
                            ' NextSibling walks every following sibling under the same parent, and
                            ' each one is read the same way whatever its tag.
                            xmlNodo = xmlNodo.NextSibling
                        End While
                        xmlNodo = xnZona.FindChild("Impianto|Ventilazione|Distribuzione_Aria|Estrazione|Sottosistema")
                        countE = 0
                        While xmlNodo IsNot Nothing
                            EVr = CSng(LoadNum(xmlNodo.FindChild("Fabbisogni_Elettrici|Potenza").Content))
                            If EVr > 0 Then
                                countE += LoadNum(xmlNodo.FindChild("Portata_Effettiva").Content)
                            End If
                            xmlNodo = xmlNodo.NextSibling
                        End While
                        ' Supply and extraction flow rates are summed into one total, so both
                        ' directions are charged at the same EV rate.
                        counttot = countE + countA
                    End If
                End If

                EVr = CSng(zona.Value.FabbVent.EV)

                EVA = 0
                For cIstz = 0 To 11
                    EVA += counttot * EVr * GGMese(cIstz) * 24
                Next
                EVA = EVA / 1000

                'EVi ripartito nei mesi
                For cIstz = 0 To 11
                    ' Month energy is counttot × EV × days × 24, rounded to a whole number with
                    ' Math.Round's default rounding. Example: a flow of 500, an EV of 0.2 and 31
                    ' days give 500 × 0.2 × 31 × 24 = 74400.
                    QVElAuxTT(cIstz) = Math.Round(counttot * EVr * GGMese(cIstz) * 24)
                Next

                For cIstz = 0 To 11
                    QVElAux(cIstz) = QVElAuxTT(cIstz)
                Next

            End If

            For cIstz = 0 To 11
                QFabbElXEn(cIstz) += QVElAux(cIstz)
            Next

            'trasporto
            QTElAux = Nothing
            ReDim QTElAux(11)

            For cIstz = 0 To 11
                QTElAux(cIstz) += zona.Value.FTrasp.EA(cIstz)
                QTElAux(cIstz) += zona.Value.FTrasp.EH(cIstz)
                QTElAux(cIstz) += zona.Value.FTrasp.EM(cIstz)
                QTElAux(cIstz) += zona.Value.FTrasp.ES(cIstz)
            Next

            For cIstz = 0 To 11
                QFabbElXEn(cIstz) += QTElAux(cIstz)
            Next

            'Sommatoria annuale
            QelTot = 0
            For cIstz = 0 To 11
                QelTot += QFabbElXEn(cIstz)
            Next

            QelPv = Nothing
            Qelcgren = Nothing
            Qelcg = Nothing
            ReDim QelPv(11)
            ReDim Qelcgren(11)
            ReDim Qelcg(11)

            fEnergiaElettricaOnSite = False
            ' The zone's production arrays are taken from zona.Value.Enel itself. The flag turns
            ' on when the sum of photovoltaic, renewable cogeneration and other cogeneration over
            ' the year is positive.
            QelPv = zona.Value.Enel.QelPv
            Qelcgren = zona.Value.Enel.Qelcgren
            Qelcg = zona.Value.Enel.Qelcg
            If sumArray(QelPv) + sumArray(Qelcgren) + sumArray(Qelcg) > 0 Then fEnergiaElettricaOnSite = True

            sommaA = Nothing
            ReDim sommaA(11)

            ' For the first allocation the available production is photovoltaic output alone.
            ' Cogeneration is handled afterwards, against what photovoltaic output leaves
            ' uncovered.
            For cIstz = 0 To 11
                sommaA(cIstz) = QelPv(cIstz)
            Next

            zona.Value.Enel.fEnergiaElettricaOnSite = fEnergiaElettricaOnSite
            For cIstz = 0 To 11
                zona.Value.Enel.QWElAux(cIstz) = QWElAux(cIstz)
                zona.Value.Enel.QHElAux(cIstz) = QHElAux(cIstz)
                zona.Value.Enel.QCElAux(cIstz) = QCElAux(cIstz)
                zona.Value.Enel.QVElAux(cIstz) = QVElAux(cIstz)
                zona.Value.Enel.QLElAux(cIstz) = QLElAux(cIstz)
                zona.Value.Enel.QTElAux(cIstz) = QTElAux(cIstz)
                zona.Value.Enel.QHElAux(cIstz) = QHElGen(cIstz)
                zona.Value.Enel.QCElAux(cIstz) = QCElGen(cIstz)
                zona.Value.Enel.QWElAux(cIstz) = QWElGen(cIstz)
            Next

            QHElAuxFV = Nothing
            QWElAuxFV = Nothing
            QCElAuxFV = Nothing
            QVElAuxFV = Nothing
            QLElAuxFV = Nothing
            QTElAuxFV = Nothing
            QHElGenFV = Nothing
            QWElGenFV = Nothing
            QCElGenFV = Nothing
            EELPVExp = Nothing

            ' New zero-filled arrays for each zone mean that months with no allocation, or zones
            ' without production, store zeros instead of the previous zone's shares.
            QHElAuxFV = New Double(11) {}
            QWElAuxFV = New Double(11) {}
            QCElAuxFV = New Double(11) {}
            QVElAuxFV = New Double(11) {}
            QLElAuxFV = New Double(11) {}
            QTElAuxFV = New Double(11) {}
            QWElGenFV = New Double(11) {}
            QCElGenFV = New Double(11) {}
            QHElGenFV = New Double(11) {}
            EELPVExp = New Double(11) {}

            'fotovoltaico
            If fEnergiaElettricaOnSite = True Then
                For cIstz = 0 To 11
                    ExpQW2 = 0
                    ExpQWnoRif = 0
                    ExpQWnoRif = QFabbElXEn(cIstz)
                    If ExpQWnoRif > 0 Then
                        ' Demand is covered up to the smaller of demand and production, then
                        ' shared pro rata among services. Example: demand 800, photovoltaic 500,
                        ' heating auxiliaries 200. ExpQW2 is 500 and the heating share is 500 ×
                        ' 200 / 800 = 125, with no surplus. With photovoltaic 1000, ExpQW2 becomes
                        ' 800, each service is fully covered and the surplus is 200.
                        ExpQW2 = CDbl(IIf(ExpQWnoRif < sommaA(cIstz), ExpQWnoRif, sommaA(cIstz)))
                        QHElAuxFV(cIstz) = Math.Round(ExpQW2 * (QHElAux(cIstz) / ExpQWnoRif), 4)
                        QWElAuxFV(cIstz) = Math.Round(ExpQW2 * (QWElAux(cIstz) / ExpQWnoRif), 4)
                        QCElAuxFV(cIstz) = Math.Round(ExpQW2 * (QCElAux(cIstz) / ExpQWnoRif), 4)
                        QLElAuxFV(cIstz) = Math.Round(ExpQW2 * (QLElAux(cIstz) / ExpQWnoRif), 4)
                        QVElAuxFV(cIstz) = Math.Round(ExpQW2 * (QVElAux(cIstz) / ExpQWnoRif), 4)
                        QTElAuxFV(cIstz) = Math.Round(ExpQW2 * (QTElAux(cIstz) / ExpQWnoRif), 4)
                        QHElGenFV(cIstz) = Math.Round(ExpQW2 * (QHElGen(cIstz) / ExpQWnoRif), 4)
                        QWElGenFV(cIstz) = Math.Round(ExpQW2 * (QWElGen(cIstz) / ExpQWnoRif), 4)
                        QCElGenFV(cIstz) = Math.Round(ExpQW2 * (QCElGen(cIstz) / ExpQWnoRif), 4)
                        ' The surplus is recorded only when production exceeds demand. Otherwise
                        ' it keeps the 0 of the freshly allocated array.
                        If sommaA(cIstz) > ExpQWnoRif Then
                            EELPVExp(cIstz) = sommaA(cIstz) - ExpQWnoRif
                        End If
                    Else
                        ' With zero or negative demand no shares are computed, and the whole
                        ' month's photovoltaic output counts as surplus.
                        EELPVExp(cIstz) = sommaA(cIstz)
                    End If
                Next
            End If

            For cIstz = 0 To 11
                zona.Value.Enel.FV.acQWElGen(cIstz) = QWElGenFV(cIstz)
                zona.Value.Enel.FV.acQCElGen(cIstz) = QCElGenFV(cIstz)
                zona.Value.Enel.FV.acQHElGen(cIstz) = QHElGenFV(cIstz)
                zona.Value.Enel.FV.acQWElAux(cIstz) = QWElAuxFV(cIstz)
                zona.Value.Enel.FV.acQHElAux(cIstz) = QHElAuxFV(cIstz)
                zona.Value.Enel.FV.acQCElAux(cIstz) = QCElAuxFV(cIstz)
                zona.Value.Enel.FV.acQVElAux(cIstz) = QVElAuxFV(cIstz)
                zona.Value.Enel.FV.acQTElAux(cIstz) = QTElAuxFV(cIstz)
                zona.Value.Enel.FV.acQLElAux(cIstz) = QLElAuxFV(cIstz)
            Next

            ' The photovoltaic shares are removed from each service, and QFabbElXEn is rebuilt
            ' from the residuals. The cogeneration step below therefore only covers what
            ' photovoltaic output left.
            For cIstz = 0 To 11
                QHElAux(cIstz) -= QHElAuxFV(cIstz)
                QWElAux(cIstz) -= QWElAuxFV(cIstz)
                QCElAux(cIstz) -= QCElAuxFV(cIstz)
                QVElAux(cIstz) -= QVElAuxFV(cIstz)
                QLElAux(cIstz) -= QLElAuxFV(cIstz)
                QTElAux(cIstz) -= QTElAuxFV(cIstz)
                QHElGen(cIstz) -= QHElGenFV(cIstz)
                QWElGen(cIstz) -= QWElGenFV(cIstz)
                QCElGen(cIstz) -= QCElGenFV(cIstz)
                QFabbElXEn(cIstz) = QHElAux(cIstz) + QWElAux(cIstz) + QCElAux(cIstz) + QVElAux(cIstz) + QLElAux(cIstz) + QTElAux(cIstz) + QHElGen(cIstz) + QWElGen(cIstz) + QCElGen(cIstz)
                QFabbElXEnGlob(cIstz) = QFabbElXEnGlob(cIstz) + QHElAux(cIstz) + QWElAux(cIstz) + QCElAux(cIstz) + QVElAux(cIstz) + QLElAux(cIstz) + QTElAux(cIstz) + QHElGen(cIstz) + QWElGen(cIstz) + QCElGen(cIstz)
            Next

            'cogenerazione
            If fEnergiaElettricaOnSite = True Then
                sommaA = Nothing
                ReDim sommaA(11)
                For cIstz = 0 To 11
                    ' From here on, sommaA holds renewable plus other cogeneration output. The
                    ' check runs at the last month, once all twelve values are summed. If the
                    ' year's total is zero, the flag goes off and the cogeneration allocation is
                    ' skipped.
                    sommaA(cIstz) = Qelcgren(cIstz) + Qelcg(cIstz)
                    If cIstz = 11 AndAlso sumArray(sommaA) = 0 Then
                        fEnergiaElettricaOnSite = False
                        Exit For
                    End If
                Next cIstz
            End If

            QHElAuxFV = Nothing
            QWElAuxFV = Nothing
            QCElAuxFV = Nothing
            QVElAuxFV = Nothing
            QLElAuxFV = Nothing
            QTElAuxFV = Nothing
            QHElGenFV = Nothing
            QWElGenFV = Nothing
            QCElGenFV = Nothing

            ' The share arrays are reallocated even when cogeneration is skipped, so the CG arrays
            ' stored below are then all zero.
            QHElAuxFV = New Double(11) {}
            QWElAuxFV = New Double(11) {}
            QCElAuxFV = New Double(11) {}
            QVElAuxFV = New Double(11) {}
            QLElAuxFV = New Double(11) {}
            QTElAuxFV = New Double(11) {}
            QWElGenFV = New Double(11) {}
            QCElGenFV = New Double(11) {}
            QHElGenFV = New Double(11) {}

            If fEnergiaElettricaOnSite = True Then
                For cIstz = 0 To 11
                    ExpQW2 = 0
                    ExpQWnoRif = 0
                    ' The denominator is the residual demand after photovoltaic coverage. Each
                    ' service's share is its own residual over that denominator, which reuses the
                    ' same pro-rata rule as the photovoltaic step.
                    ExpQWnoRif = QFabbElXEn(cIstz)
                    If ExpQWnoRif > 0 Then
                        ExpQW2 = CDbl(IIf(ExpQWnoRif < sommaA(cIstz), ExpQWnoRif, sommaA(cIstz)))
                        QHElAuxFV(cIstz) = Math.Round(ExpQW2 * (QHElAux(cIstz) / ExpQWnoRif), 4)
                        QWElAuxFV(cIstz) = Math.Round(ExpQW2 * (QWElAux(cIstz) / ExpQWnoRif), 4)
                        QCElAuxFV(cIstz) = Math.Round(ExpQW2 * (QCElAux(cIstz) / ExpQWnoRif), 4)
                        QLElAuxFV(cIstz) = Math.Round(ExpQW2 * (QLElAux(cIstz) / ExpQWnoRif), 4)
                        QVElAuxFV(cIstz) = Math.Round(ExpQW2 * (QVElAux(cIstz) / ExpQWnoRif), 4)
                        QTElAuxFV(cIstz) = Math.Round(ExpQW2 * (QTElAux(cIstz) / ExpQWnoRif), 4)
                        QHElGenFV(cIstz) = Math.Round(ExpQW2 * (QHElGen(cIstz) / ExpQWnoRif), 4)
                        QWElGenFV(cIstz) = Math.Round(ExpQW2 * (QWElGen(cIstz) / ExpQWnoRif), 4)
                        QCElGenFV(cIstz) = Math.Round(ExpQW2 * (QCElGen(cIstz) / ExpQWnoRif), 4)
                        If sommaA(cIstz) > ExpQWnoRif Then
                            ' Cogeneration surplus is added on top of the photovoltaic surplus
                            ' already in EELPVExp, so the stored figure is the zone's total
                            ' exported on-site production.
                            EELPVExp(cIstz) = EELPVExp(cIstz) + (sommaA(cIstz) - ExpQWnoRif)
                        End If
                    Else
                        EELPVExp(cIstz) = EELPVExp(cIstz) + sommaA(cIstz)
                    End If
                Next
            End If

            For cIstz = 0 To 11
                zona.Value.Enel.CG.acQWElGen(cIstz) = QWElGenFV(cIstz)
                zona.Value.Enel.CG.acQCElGen(cIstz) = QCElGenFV(cIstz)
                zona.Value.Enel.CG.acQHElGen(cIstz) = QHElGenFV(cIstz)
                zona.Value.Enel.CG.acQWElAux(cIstz) = QWElAuxFV(cIstz)
                zona.Value.Enel.CG.acQHElAux(cIstz) = QHElAuxFV(cIstz)
                zona.Value.Enel.CG.acQCElAux(cIstz) = QCElAuxFV(cIstz)
                zona.Value.Enel.CG.acQVElAux(cIstz) = QVElAuxFV(cIstz)
                zona.Value.Enel.CG.acQTElAux(cIstz) = QTElAuxFV(cIstz)
                zona.Value.Enel.CG.acQLElAux(cIstz) = QLElAuxFV(cIstz)
            Next

            For cIstz = 0 To 11
                zona.Value.Enel.EELPVExp(cIstz) = EELPVExp(cIstz)
            Next

            For cIstz = 0 To 11
                QHElAux(cIstz) -= QHElAuxFV(cIstz)
                QWElAux(cIstz) -= QWElAuxFV(cIstz)
                QCElAux(cIstz) -= QCElAuxFV(cIstz)
                QVElAux(cIstz) -= QVElAuxFV(cIstz)
                QLElAux(cIstz) -= QLElAuxFV(cIstz)
                QTElAux(cIstz) -= QTElAuxFV(cIstz)
                QHElGen(cIstz) -= QHElGenFV(cIstz)
                QWElGen(cIstz) -= QWElGenFV(cIstz)
                QCElGen(cIstz) -= QCElGenFV(cIstz)
            Next

            ' Each zone writes its own flag into the building-level field. The building pass after
            ' the loop writes this field again, so the last value comes from building data.
            DatiC.IEnel.fEnergiaElettricaOnSite = fEnergiaElettricaOnSite
            For cIstz = 0 To 11
                ' The stored per-service values are residuals after both photovoltaic and
                ' cogeneration coverage. The final zone split reads exactly these values as the
                ' zone's own demand.
                zona.Value.Enel.QHElAux(cIstz) = QHElAux(cIstz)
                zona.Value.Enel.QWElAux(cIstz) = QWElAux(cIstz)
                zona.Value.Enel.QCElAux(cIstz) = QCElAux(cIstz)
                zona.Value.Enel.QLElAux(cIstz) = QLElAux(cIstz)
                zona.Value.Enel.QVElAux(cIstz) = QVElAux(cIstz)
                zona.Value.Enel.QTElAux(cIstz) = QTElAux(cIstz)
                zona.Value.Enel.QHElGen(cIstz) = QHElGen(cIstz)
                zona.Value.Enel.QWElGen(cIstz) = QWElGen(cIstz)
                zona.Value.Enel.QCElGen(cIstz) = QCElGen(cIstz)
                zona.Value.Enel.QelPv(cIstz) = QelPv(cIstz)
                zona.Value.Enel.Qelcgren(cIstz) = Qelcgren(cIstz)
                zona.Value.Enel.Qelcg(cIstz) = Qelcg(cIstz)
            Next
        Next

        fEnergiaElettricaOnSite = False
        QelPv = Nothing
        Qelcgren = Nothing
        Qelcg = Nothing
        ' ReDim allocates new arrays. The copies below therefore fill fresh storage and do not
        ' write into the last zone's production arrays, which these names referred to inside the
        ' loop.
        ReDim QelPv(11)
        ReDim Qelcgren(11)
        ReDim Qelcg(11)

        '2 andamento su base mese
        '3 andamento su base ora ponderata
        suddivisione = DatiC.IEnel.suddivisionePer

        ' Building-level production comes only from DatiC.IEnel, not from the zone values. Any
        ' positive annual total turns on both the on-site flag and the later per-zone split.
        For cIstz = 0 To 11
            QelPv(cIstz) = DatiC.IEnel.QelPv(cIstz)
            Qelcgren(cIstz) = DatiC.IEnel.Qelcgren(cIstz)
            Qelcg(cIstz) = DatiC.IEnel.Qelcg(cIstz)
        Next
        If sumArray(QelPv) + sumArray(Qelcgren) + sumArray(Qelcg) > 0 Then
            fEnergiaElettricaOnSite = True
            fRipartizioneZone = True
        End If

        sommaA = Nothing
        ReDim sommaA(11)

        For cIstz = 0 To 11
            sommaA(cIstz) = QelPv(cIstz)
        Next

        'ACS
        QWElAux = Nothing
        ReDim QWElAux(11)

        ' Building totals are the sum of every zone plus the DatiC.I* objects. The Ut totals get
        ' the same building-level terms unconditionally, while some zone terms enter them only
        ' under the suddivisione filter.
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            For cIstz = 0 To 11
                QWElAux(cIstz) += zona.Value.FabbACS.Qauxd(cIstz)     'Qaux,i,j+e
                QWElAux(cIstz) += zona.Value.FabbACS.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
                ' Hot water distribution enters the "Ut" sums for every zone, with no suddivisione filter.
                QWElAuxUt(cIstz) += zona.Value.FabbACS.Qauxd(cIstz)     'Qaux,i,j+e
                QWElAuxUt(cIstz) += zona.Value.FabbACS.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
            Next
        Next

        For cIstz = 0 To 11
            QWElAux(cIstz) += DatiC.IACS.Qauxd(cIstz)     'Qaux,i,j+e
            QWElAux(cIstz) += DatiC.IACS.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
            QWElAuxUt(cIstz) += DatiC.IACS.Qauxd(cIstz)     'Qaux,i,j+e
            QWElAuxUt(cIstz) += DatiC.IACS.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
        Next

        'riscaldamento
        QHElAux = Nothing
        ReDim QHElAux(11)

        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            For cIstz = 0 To 11
                QHElAux(cIstz) += zona.Value.FabbRisc.QauxE(cIstz)     'Qaux,i,j+e
                QHElAux(cIstz) += zona.Value.FabbRisc.QauxD(cIstz)     'Qaux,i,j+e
                QHElAux(cIstz) += zona.Value.FabbRisc.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
            Next

            ' With suddivisione = 3, zones whose QMXEL is zero are left out of the "Ut" sums. QMXEL is
            ' read before 998 recomputes it, so this check sees the value already stored on the
            ' zone.
            If suddivisione = 3 Then
                If zona.Value.QMXEL <> 0 Then
                    For cIstz = 0 To 11
                        QHElAuxUt(cIstz) += zona.Value.FabbRisc.QauxE(cIstz)     'Qaux,i,j+e
                        QHElAuxUt(cIstz) += zona.Value.FabbRisc.QauxD(cIstz)     'Qaux,i,j+e
                        QHElAuxUt(cIstz) += zona.Value.FabbRisc.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
                    Next
                End If
            Else
                For cIstz = 0 To 11
                    QHElAuxUt(cIstz) += zona.Value.FabbRisc.QauxE(cIstz)     'Qaux,i,j+e
                    QHElAuxUt(cIstz) += zona.Value.FabbRisc.QauxD(cIstz)     'Qaux,i,j+e
                    QHElAuxUt(cIstz) += zona.Value.FabbRisc.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
                Next
            End If
        Next

        ' Building-level heating auxiliaries always enter both the plain and the Ut totals,
        ' whatever the value of suddivisione.
        For cIstz = 0 To 11
            QHElAuxUt(cIstz) += DatiC.IRisc.QauxE(cIstz)     'Qaux,i,j+e
            QHElAuxUt(cIstz) += DatiC.IRisc.QauxD(cIstz)     'Qaux,i,j+e
            QHElAuxUt(cIstz) += DatiC.IRisc.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
        Next

        For cIstz = 0 To 11
            QHElAux(cIstz) += DatiC.IRisc.QauxE(cIstz)     'Qaux,i,j+e
            QHElAux(cIstz) += DatiC.IRisc.QauxD(cIstz)     'Qaux,i,j+e
            QHElAux(cIstz) += DatiC.IRisc.Qauxdpp(cIstz)   'Qaux,i,j+e+pp
        Next

        ' As in the zone pass, only the plain heating auxiliary total is floored at zero.
        ' QHElAuxUt keeps any negative month as it is.
        For cIstz = 0 To 11
            If QHElAux(cIstz) < 0 Then QHElAux(cIstz) = 0
        Next

        'raffrescamento
        QCElAux = Nothing
        ReDim QCElAux(11)

        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            For cIstz = 0 To 11
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxe(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxd(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxcp(cIstz)
                QCElAux(cIstz) += zona.Value.FabbRaff.Qauxgn(cIstz)
            Next

            If suddivisione = 3 Then
                If zona.Value.QMXEL <> 0 Then
                    For cIstz = 0 To 11
                        QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxe(cIstz)
                        QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxd(cIstz)
                        QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxcp(cIstz)
                        QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxgn(cIstz)
                    Next
                End If
            Else
                For cIstz = 0 To 11
                    QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxe(cIstz)
                    QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxd(cIstz)
                    QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxcp(cIstz)
                    QCElAuxUt(cIstz) += zona.Value.FabbRaff.Qauxgn(cIstz)
                Next
            End If
        Next

        For cIstz = 0 To 11
            QCElAux(cIstz) += DatiC.IRaff.Qauxe(cIstz)
            QCElAux(cIstz) += DatiC.IRaff.Qauxd(cIstz)
            QCElAux(cIstz) += DatiC.IRaff.Qauxcp(cIstz)
            QCElAux(cIstz) += DatiC.IRaff.Qauxgn(cIstz)
        Next

        For cIstz = 0 To 11
            QCElAuxUt(cIstz) += DatiC.IRaff.Qauxe(cIstz)
            QCElAuxUt(cIstz) += DatiC.IRaff.Qauxd(cIstz)
            QCElAuxUt(cIstz) += DatiC.IRaff.Qauxcp(cIstz)
            QCElAuxUt(cIstz) += DatiC.IRaff.Qauxgn(cIstz)
        Next

        'Ventilazione
        QVElAux = Nothing
        ReDim QVElAux(11)

        ' Ventilation, lighting and transport come only from the building-level objects here, with
        ' no sum over zones, and they have no separate Ut variant.
        For cIstz = 0 To 11
            QVElAux(cIstz) = DatiC.IVent.EVi(cIstz)
        Next

        'Illuminazione
        QLElAux = Nothing
        ReDim QLElAux(11)

        For cIstz = 0 To 11
            QLElAux(cIstz) = DatiC.IIll.Qill(cIstz)
        Next

        'trasporto
        QTElAux = Nothing
        ReDim QTElAux(11)

        For cIstz = 0 To 11
            QTElAux(cIstz) += DatiC.ITrasp.EA(cIstz)
            QTElAux(cIstz) += DatiC.ITrasp.EH(cIstz)
            QTElAux(cIstz) += DatiC.ITrasp.EM(cIstz)
            QTElAux(cIstz) += DatiC.ITrasp.ES(cIstz)
        Next

        'generatori ACS
        QWElGen = Nothing
        ReDim QWElGen(11)

        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            For Each Isot As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbACS.gt.Gen

                ' Under suddivisione = 3, generators of zones with QMXEL zero add nothing to the
                ' Ut totals, but they always add to the plain building totals further down in the
                ' same iteration.
                If suddivisione = 3 Then
                    If zona.Value.QMXEL <> 0 Then
                        For cIstz = 0 To 11
                            QWElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                            QWElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                        Next

                        If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                            For cIstz = 0 To 11
                                QWElGenUt(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                            Next
                        End If
                    End If
                Else
                    For cIstz = 0 To 11
                        QWElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                        QWElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                    Next
                    If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                        For cIstz = 0 To 11
                            QWElGenUt(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                        Next
                    End If
                End If

                For cIstz = 0 To 11
                    QWElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                    QWElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                Next

                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    For cIstz = 0 To 11
                        QWElGen(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                    Next
                End If
            Next
        Next

        ' Building-level hot-water generators feed all four totals in one month loop. Their
        ' electric-only Qel goes to both QWElGen and QWElGenUt.
        For Each Isot As KeyValuePair(Of String, Sottosistema) In DatiC.IACS.gt.Gen
            For cIstz = 0 To 11
                QWElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                QWElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                QWElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)          'Qaux,i,j
                QWElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)    'Quota ausiliari da autoconsumo

                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    QWElGen(cIstz) += Isot.Value.Qel(cIstz)             'Q(i,j,gt) elettrico
                    QWElGenUt(cIstz) += Isot.Value.Qel(cIstz)           'Q(i,j,gt) elettrico
                End If
            Next
        Next

        'generatori riscaldamento
        QHElGen = Nothing
        ReDim QHElGen(11)

        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            For Each Isot As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbRisc.gt.Gen

                If suddivisione = 3 Then
                    If zona.Value.QMXEL <> 0 Then
                        For cIstz = 0 To 11
                            QHElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                            QHElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                        Next

                        If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                            For cIstz = 0 To 11
                                QHElGenUt(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                            Next
                        End If
                    End If
                Else
                    For cIstz = 0 To 11
                        QHElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                        QHElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                    Next

                    If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                        For cIstz = 0 To 11
                            QHElGenUt(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                        Next
                    End If
                End If

                For cIstz = 0 To 11
                    QHElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                    QHElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                Next

                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    For cIstz = 0 To 11
                        QHElGen(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                    Next
                End If
            Next
        Next

        For Each Isot As KeyValuePair(Of String, Sottosistema) In DatiC.IRisc.gt.Gen
            For cIstz = 0 To 11
                QHElAux(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                QHElAux(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo
                QHElAuxUt(cIstz) += Isot.Value.Qaux(cIstz)            'Qaux,i,j
                QHElAuxUt(cIstz) += Isot.Value.QgnAuxEl(cIstz)       'Quota ausiliari da autoconsumo

                If Isot.Value.Combustibile_id192 = "0" Then           'solo elettrico
                    QHElGen(cIstz) += Isot.Value.Qel(cIstz)            'Q(i,j,gt) elettrico
                    QHElGenUt(cIstz) += Isot.Value.Qel(cIstz)
                End If
            Next
        Next

        'raffrescamento Recupero
        QCElGen = Nothing
        ReDim QCElGen(11)

        ' Cooling generator electricity follows the same pattern. It enters the plain total for
        ' every zone whose cooling fuel is "0", and it enters the Ut total only for zones that
        ' pass the suddivisione filter.
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT

            If suddivisione = 3 Then
                If zona.Value.QMXEL <> 0 Then
                    If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                        For cIstz = 0 To 11
                            QCElGenUt(cIstz) += zona.Value.FabbRaff.Qdelel(cIstz)
                        Next
                    End If
                End If
            Else
                If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                    For cIstz = 0 To 11
                        QCElGenUt(cIstz) += zona.Value.FabbRaff.Qdelel(cIstz)
                    Next
                End If
            End If

            If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                For cIstz = 0 To 11
                    QCElGen(cIstz) += zona.Value.FabbRaff.Qdelel(cIstz)
                Next
            End If

        Next

        ' The building cooling subsystem adds its electricity to both totals only when its own
        ' Combustibile_id192 is "0".
        If DatiC.IRaff.Combustibile_id192 = "0" Then
            For cIstz = 0 To 11
                QCElGen(cIstz) += DatiC.IRaff.Qdelel(cIstz)
                QCElGenUt(cIstz) += DatiC.IRaff.Qdelel(cIstz)
            Next
        End If

        QHElAuxFV = Nothing
        QWElAuxFV = Nothing
        QCElAuxFV = Nothing
        QVElAuxFV = Nothing
        QLElAuxFV = Nothing
        QTElAuxFV = Nothing
        QHElGenFV = Nothing
        QWElGenFV = Nothing
        QCElGenFV = Nothing
        EELPVExp = Nothing

        QHElAuxFV = New Double(11) {}
        QWElAuxFV = New Double(11) {}
        QCElAuxFV = New Double(11) {}
        QVElAuxFV = New Double(11) {}
        QLElAuxFV = New Double(11) {}
        QTElAuxFV = New Double(11) {}
        QWElGenFV = New Double(11) {}
        QCElGenFV = New Double(11) {}
        QHElGenFV = New Double(11) {}
        EELPVExp = New Double(11) {}

        'fotovoltaico dell'edificio
        If fEnergiaElettricaOnSite = True Then
            For cIstz = 0 To 11
                ExpQW2 = 0
                ExpQWnoRif = 0
                ' The building photovoltaic split uses the Ut totals for heating, hot water and
                ' cooling, and the plain totals for lighting, ventilation and transport. Both the
                ' demand and the pro-rata shares come from these figures.
                ExpQWnoRif = QHElAuxUt(cIstz) + QWElAuxUt(cIstz) + QCElAuxUt(cIstz) + QLElAux(cIstz) + QVElAux(cIstz) + QTElAux(cIstz)
                ExpQWnoRif = ExpQWnoRif + QHElGenUt(cIstz) + QWElGenUt(cIstz) + QCElGenUt(cIstz)
                If ExpQWnoRif > 0 Then
                    ExpQW2 = CDbl(IIf(ExpQWnoRif < sommaA(cIstz), ExpQWnoRif, sommaA(cIstz)))
                    QHElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QHElAuxUt(cIstz) / ExpQWnoRif), 4)
                    QWElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QWElAuxUt(cIstz) / ExpQWnoRif), 4)
                    QCElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QCElAuxUt(cIstz) / ExpQWnoRif), 4)
                    QLElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QLElAux(cIstz) / ExpQWnoRif), 4)
                    QVElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QVElAux(cIstz) / ExpQWnoRif), 4)
                    QTElAuxFVUt(cIstz) = Math.Round(ExpQW2 * (QTElAux(cIstz) / ExpQWnoRif), 4)
                    QHElGenFVUt(cIstz) = Math.Round(ExpQW2 * (QHElGenUt(cIstz) / ExpQWnoRif), 4)
                    QWElGenFVUt(cIstz) = Math.Round(ExpQW2 * (QWElGenUt(cIstz) / ExpQWnoRif), 4)
                    QCElGenFVUt(cIstz) = Math.Round(ExpQW2 * (QCElGenUt(cIstz) / ExpQWnoRif), 4)
                    If sommaA(cIstz) > ExpQWnoRif Then
                        ' Building surplus is production minus demand when positive. A month with
                        ' no demand exports all of its photovoltaic output.
                        EELPVExp(cIstz) = sommaA(cIstz) - ExpQWnoRif
                    End If
                Else
                    EELPVExp(cIstz) = sommaA(cIstz)
                End If
            Next
        End If

        DatiC.IEnel.fEnergiaElettricaOnSite = fEnergiaElettricaOnSite
        For cIstz = 0 To 11
            ' IEnel stores gross building totals, not totals net of photovoltaic output. The
            ' photovoltaic shares computed from the Ut totals go to IEnel.FV separately.
            DatiC.IEnel.QHElAux(cIstz) = QHElAux(cIstz)
            DatiC.IEnel.QWElAux(cIstz) = QWElAux(cIstz)
            DatiC.IEnel.QCElAux(cIstz) = QCElAux(cIstz)
            DatiC.IEnel.QLElAux(cIstz) = QLElAux(cIstz)
            DatiC.IEnel.QVElAux(cIstz) = QVElAux(cIstz)
            DatiC.IEnel.QTElAux(cIstz) = QTElAux(cIstz)
            DatiC.IEnel.QHElGen(cIstz) = QHElGen(cIstz)
            DatiC.IEnel.QWElGen(cIstz) = QWElGen(cIstz)
            DatiC.IEnel.QCElGen(cIstz) = QCElGen(cIstz)
            DatiC.IEnel.QelPv(cIstz) = QelPv(cIstz)
            DatiC.IEnel.Qelcgren(cIstz) = Qelcgren(cIstz)
            DatiC.IEnel.Qelcg(cIstz) = Qelcg(cIstz)
            DatiC.IEnel.FV.acQHElAux(cIstz) = QHElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQWElAux(cIstz) = QWElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQCElAux(cIstz) = QCElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQLElAux(cIstz) = QLElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQVElAux(cIstz) = QVElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQTElAux(cIstz) = QTElAuxFVUt(cIstz)
            DatiC.IEnel.FV.acQHElGen(cIstz) = QHElGenFVUt(cIstz)
            DatiC.IEnel.FV.acQWElGen(cIstz) = QWElGenFVUt(cIstz)
            DatiC.IEnel.FV.acQCElGen(cIstz) = QCElGenFVUt(cIstz)
        Next

        sommaA = Nothing
        ReDim sommaA(11)

        For cIstz = 0 To 11
            ' The month's demand left for cogeneration is the gross building total minus every
            ' photovoltaic share just computed.
            QFabbElXEn(cIstz) = QHElAux(cIstz) + QWElAux(cIstz) + QCElAux(cIstz) + QVElAux(cIstz) + QLElAux(cIstz) + QTElAux(cIstz) + QHElGen(cIstz) + QWElGen(cIstz) + QCElGen(cIstz) - QHElAuxFVUt(cIstz) - QWElAuxFVUt(cIstz) - QCElAuxFVUt(cIstz) - QVElAuxFVUt(cIstz) - QLElAuxFVUt(cIstz) - QTElAuxFVUt(cIstz) - QHElGenFVUt(cIstz) - QWElGenFVUt(cIstz) - QCElGenFVUt(cIstz)
        Next

        ' sommaA is rebuilt as the building's cogeneration output. A zero annual total switches
        ' the flag off and skips the cogeneration split below.
        For cIstz = 0 To 11
            sommaA(cIstz) = Qelcgren(cIstz) + Qelcg(cIstz)
            If cIstz = 11 AndAlso sumArray(sommaA) = 0 Then
                fEnergiaElettricaOnSite = False
            End If
        Next

        'cogenerazione dell'edificio
        If fEnergiaElettricaOnSite = True Then
            QHElAuxFV = Nothing
            QWElAuxFV = Nothing
            QCElAuxFV = Nothing
            QVElAuxFV = Nothing
            QLElAuxFV = Nothing
            QTElAuxFV = Nothing
            QHElGenFV = Nothing
            QWElGenFV = Nothing
            QCElGenFV = Nothing

            QHElAuxFV = New Double(11) {}
            QHElAuxFV = New Double(11) {}
            QWElAuxFV = New Double(11) {}
            QCElAuxFV = New Double(11) {}
            QVElAuxFV = New Double(11) {}
            QLElAuxFV = New Double(11) {}
            QTElAuxFV = New Double(11) {}
            QHElGenFV = New Double(11) {}
            QWElGenFV = New Double(11) {}
            QCElGenFV = New Double(11) {}

            fRipartizioneZone = True

            For cIstz = 0 To 11
                ExpQW2 = 0
                ExpQWnoRif = 0
                ' The cap uses the net demand left after photovoltaic output. Each service share
                ' is its gross building total over that net demand, times the covered amount.
                ExpQWnoRif = QFabbElXEn(cIstz)
                If ExpQWnoRif > 0 Then
                    ExpQW2 = CDbl(IIf(ExpQWnoRif < sommaA(cIstz), ExpQWnoRif, sommaA(cIstz)))
                    QHElAuxFV(cIstz) = Math.Round(ExpQW2 * (QHElAux(cIstz) / ExpQWnoRif), 4)
                    QWElAuxFV(cIstz) = Math.Round(ExpQW2 * (QWElAux(cIstz) / ExpQWnoRif), 4)
                    QCElAuxFV(cIstz) = Math.Round(ExpQW2 * (QCElAux(cIstz) / ExpQWnoRif), 4)
                    QLElAuxFV(cIstz) = Math.Round(ExpQW2 * (QLElAux(cIstz) / ExpQWnoRif), 4)
                    QVElAuxFV(cIstz) = Math.Round(ExpQW2 * (QVElAux(cIstz) / ExpQWnoRif), 4)
                    QTElAuxFV(cIstz) = Math.Round(ExpQW2 * (QTElAux(cIstz) / ExpQWnoRif), 4)
                    QHElGenFV(cIstz) = Math.Round(ExpQW2 * (QHElGen(cIstz) / ExpQWnoRif), 4)
                    QWElGenFV(cIstz) = Math.Round(ExpQW2 * (QWElGen(cIstz) / ExpQWnoRif), 4)
                    QCElGenFV(cIstz) = Math.Round(ExpQW2 * (QCElGen(cIstz) / ExpQWnoRif), 4)
                    If sommaA(cIstz) > ExpQWnoRif Then
                        ' Cogeneration surplus adds onto the building photovoltaic surplus, so
                        ' EELPVExp ends as the combined exported production that IEnel stores and
                        ' the zone split divides.
                        EELPVExp(cIstz) = EELPVExp(cIstz) + sommaA(cIstz) - ExpQWnoRif
                    End If
                Else
                    EELPVExp(cIstz) = EELPVExp(cIstz) + sommaA(cIstz)
                End If
            Next cIstz
        End If

        For cIstz = 0 To 11
            DatiC.IEnel.CG.acQHElAux(cIstz) = QHElAuxFV(cIstz)
            DatiC.IEnel.CG.acQWElAux(cIstz) = QWElAuxFV(cIstz)
            DatiC.IEnel.CG.acQCElAux(cIstz) = QCElAuxFV(cIstz)
            DatiC.IEnel.CG.acQLElAux(cIstz) = QLElAuxFV(cIstz)
            DatiC.IEnel.CG.acQVElAux(cIstz) = QVElAuxFV(cIstz)
            DatiC.IEnel.CG.acQTElAux(cIstz) = QTElAuxFV(cIstz)
            DatiC.IEnel.CG.acQHElGen(cIstz) = QHElGenFV(cIstz)
            DatiC.IEnel.CG.acQWElGen(cIstz) = QWElGenFV(cIstz)
            DatiC.IEnel.CG.acQCElGen(cIstz) = QCElGenFV(cIstz)
            DatiC.IEnel.EELPVExp(cIstz) = EELPVExp(cIstz)
        Next

        'ripartizione nelle zone
        Dim QCElGenZ(11) As Double
        Dim QCElGenCGZ(11) As Double
        Dim QCElGenFVZ(11) As Double
        Dim QHElGenZ(11) As Double
        Dim QHElGenCGZ(11) As Double
        Dim QelPvZ(11) As Double
        Dim QelcgZ(11) As Double
        Dim QHElGenFVZ(11) As Double
        Dim QWElGenZ(11) As Double
        Dim QWElGenCGZ(11) As Double
        Dim QWElGenFVZ(11) As Double
        Dim QHElAuxZ(11) As Double
        Dim QHElAuxCGZ(11) As Double
        Dim QHElAuxFVZ(11) As Double
        Dim QWElAuxZ(11) As Double
        Dim QWElAuxCGZ(11) As Double
        Dim QWElAuxFVZ(11) As Double
        Dim QCElAuxZ(11) As Double
        Dim QCElAuxCGZ(11) As Double
        Dim QCElAuxFVZ(11) As Double
        Dim QLElAuxZ(11) As Double
        Dim QTElAuxZ(11) As Double
        Dim QLElAuxCGZ(11) As Double
        Dim QTElAuxCGZ(11) As Double
        Dim QLElAuxFVZ(11) As Double
        Dim QTElAuxFVZ(11) As Double
        Dim QVElAuxZ(11) As Double
        Dim QVElAuxCGZ(11) As Double
        Dim QVElAuxFVZ(11) As Double
        Dim EELPVExpZ(11) As Double
        Dim QelTotEd(11) As Double
        QMEl = 0

        ' This block runs only when building-level production exists. It overwrites the
        ' production, shares and surplus that the first pass stored on each zone.
        If fRipartizioneZone Then
            nZone = DatiC.ZoneT.Count
            For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
                sguidZ = zona.Value.Guid
                ' The CG and FV share arrays are reset for every zone. A month without
                ' photovoltaic or cogeneration allocation therefore stores zero, not the previous
                ' zone's value.
                ReDim QHElAuxCGZ(11), QWElAuxCGZ(11), QCElAuxCGZ(11), QVElAuxCGZ(11), QLElAuxCGZ(11), QTElAuxCGZ(11), QHElGenCGZ(11), QCElGenCGZ(11), QWElGenCGZ(11)
                ReDim QHElAuxFVZ(11), QWElAuxFVZ(11), QCElAuxFVZ(11), QVElAuxFVZ(11), QLElAuxFVZ(11), QTElAuxFVZ(11), QHElGenFVZ(11), QCElGenFVZ(11), QWElGenFVZ(11)
                For cIstz = 0 To 11
                    ' The zone's own per-service demand is read back from the residuals the first
                    ' pass stored on zona.Value.Enel.
                    QCElGenZ(cIstz) = zona.Value.Enel.QCElGen(cIstz)
                    QWElGenZ(cIstz) = zona.Value.Enel.QWElGen(cIstz)
                    QHElGenZ(cIstz) = zona.Value.Enel.QHElGen(cIstz)
                    QCElAuxZ(cIstz) = zona.Value.Enel.QCElAux(cIstz)
                    QHElAuxZ(cIstz) = zona.Value.Enel.QHElAux(cIstz)
                    QWElAuxZ(cIstz) = zona.Value.Enel.QWElAux(cIstz)
                    QVElAuxZ(cIstz) = zona.Value.Enel.QVElAux(cIstz)
                    QLElAuxZ(cIstz) = zona.Value.Enel.QLElAux(cIstz)
                    QTElAuxZ(cIstz) = zona.Value.Enel.QTElAux(cIstz)
                Next

                ' The weight is stored on the zone. The suddivisione = 3 filters above read this field.
                QMEl = CSng(CalcoloQMElettrico(sguidZ, suddivisione))
                zona.Value.QMXEL = QMEl

                Dim QFabbElZona(11) As Double
                For cIstz = 0 To 11
                    ' QelTotEd first holds the building's gross monthly total. It is reused
                    ' further down for the zone's remaining demand.
                    QelTotEd(cIstz) = QCElGen(cIstz) + QHElGen(cIstz) + QWElGen(cIstz) + QHElAux(cIstz) + QWElAux(cIstz) + QCElAux(cIstz) + QVElAux(cIstz) + QLElAux(cIstz) + QTElAux(cIstz)
                    ' For suddivisione above 1 every building quantity is scaled by the zone weight QMEl.
                    ' Otherwise it is split equally. Example: 4 zones and 1000 of photovoltaic
                    ' give 250 per zone. A weight of 0.3 on a total of 2000 gives 600. nZone is at
                    ' least 1 inside this loop.
                    If suddivisione > 1 Then
                        QFabbElZona(cIstz) = Math.Round(QelTotEd(cIstz) * QMEl, 4)
                        QelPvZ(cIstz) = Math.Round(QelPv(cIstz) * QMEl, 4)
                        QelcgZ(cIstz) = Math.Round((Qelcg(cIstz) + Qelcgren(cIstz)) * QMEl, 4)
                        EELPVExpZ(cIstz) = Math.Round(EELPVExp(cIstz) * QMEl, 4)
                    Else
                        QFabbElZona(cIstz) = Math.Round(QelTotEd(cIstz) / nZone, 4)
                        QelPvZ(cIstz) = Math.Round(QelPv(cIstz) / nZone, 4)
                        QelcgZ(cIstz) = Math.Round((Qelcg(cIstz) + Qelcgren(cIstz)) / nZone, 4)
                        EELPVExpZ(cIstz) = Math.Round(EELPVExp(cIstz) / nZone, 4)
                    End If

                    ' Photovoltaic shares are computed only when the zone's slice of building
                    ' photovoltaic output is positive. The subtraction and the floor at zero then
                    ' run even when the zone demand slice is not positive.
                    If QelPvZ(cIstz) > 0 Then
                        If QFabbElZona(cIstz) > 0 Then
                            ExpQW2 = CDbl(IIf(QFabbElZona(cIstz) < QelPvZ(cIstz), QFabbElZona(cIstz), QelPvZ(cIstz)))
                            ' Example: a zone demand slice of 1000, a photovoltaic slice of 400
                            ' and zone heating auxiliaries of 300 give ExpQW2 = 400 and a heating
                            ' share of 400 × 300 / 1000 = 120.
                            QHElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QHElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QWElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QWElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QCElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QCElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QVElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QVElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QLElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QLElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QTElAuxFVZ(cIstz) = Math.Round(ExpQW2 * QTElAuxZ(cIstz) / QFabbElZona(cIstz), 4)
                            QHElGenFVZ(cIstz) = Math.Round(ExpQW2 * QHElGenZ(cIstz) / QFabbElZona(cIstz), 4)
                            QCElGenFVZ(cIstz) = Math.Round(ExpQW2 * QCElGenZ(cIstz) / QFabbElZona(cIstz), 4)
                            QWElGenFVZ(cIstz) = Math.Round(ExpQW2 * QWElGenZ(cIstz) / QFabbElZona(cIstz), 4)
                        End If
                        QHElAuxZ(cIstz) -= QHElAuxFVZ(cIstz)
                        QWElAuxZ(cIstz) -= QWElAuxFVZ(cIstz)
                        QCElAuxZ(cIstz) -= QCElAuxFVZ(cIstz)
                        QVElAuxZ(cIstz) -= QVElAuxFVZ(cIstz)
                        QLElAuxZ(cIstz) -= QLElAuxFVZ(cIstz)
                        QTElAuxZ(cIstz) -= QTElAuxFVZ(cIstz)
                        QHElGenZ(cIstz) -= QHElGenFVZ(cIstz)
                        QWElGenZ(cIstz) -= QWElGenFVZ(cIstz)
                        QCElGenZ(cIstz) -= QCElGenFVZ(cIstz)
                        ' The shares use the zone's slice of building demand as the denominator,
                        ' not the zone's own residual. A share can therefore exceed what is left,
                        ' and the floor keeps every stored residual at zero or above.
                        If QHElAuxZ(cIstz) < 0 Then QHElAuxZ(cIstz) = 0
                        If QWElAuxZ(cIstz) < 0 Then QWElAuxZ(cIstz) = 0
                        If QCElAuxZ(cIstz) < 0 Then QCElAuxZ(cIstz) = 0
                        If QVElAuxZ(cIstz) < 0 Then QVElAuxZ(cIstz) = 0
                        If QLElAuxZ(cIstz) < 0 Then QLElAuxZ(cIstz) = 0
                        If QTElAuxZ(cIstz) < 0 Then QTElAuxZ(cIstz) = 0
                        If QHElGenZ(cIstz) < 0 Then QHElGenZ(cIstz) = 0
                        If QWElGenZ(cIstz) < 0 Then QWElGenZ(cIstz) = 0
                        If QCElGenZ(cIstz) < 0 Then QCElGenZ(cIstz) = 0
                    End If

                    ' Cogeneration covers what is left of the zone's own demand after photovoltaic
                    ' output, capped by the zone's cogeneration slice. Example: remaining 500 and
                    ' a slice of 200 give ExpQW2 = 200, and a service of 100 gets 40.
                    QelTotEd(cIstz) = QCElGenZ(cIstz) + QHElGenZ(cIstz) + QWElGenZ(cIstz) + QHElAuxZ(cIstz) + QWElAuxZ(cIstz) + QCElAuxZ(cIstz) + QVElAuxZ(cIstz) + QLElAuxZ(cIstz) + QTElAuxZ(cIstz)
                    If QelTotEd(cIstz) > 0 Then
                        ExpQW2 = CDbl(IIf(QelTotEd(cIstz) < QelcgZ(cIstz), QelTotEd(cIstz), QelcgZ(cIstz)))
                        QHElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QHElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QWElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QWElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QCElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QCElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QVElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QVElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QLElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QLElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QTElAuxCGZ(cIstz) = Math.Round(ExpQW2 * QTElAuxZ(cIstz) / QelTotEd(cIstz), 4)
                        QHElGenCGZ(cIstz) = Math.Round(ExpQW2 * QHElGenZ(cIstz) / QelTotEd(cIstz), 4)
                        QCElGenCGZ(cIstz) = Math.Round(ExpQW2 * QCElGenZ(cIstz) / QelTotEd(cIstz), 4)
                        QWElGenCGZ(cIstz) = Math.Round(ExpQW2 * QWElGenZ(cIstz) / QelTotEd(cIstz), 4)
                    End If
                Next

                For cIstz = 0 To 11
                    ' The zone's Qelcg is replaced by its slice of renewable plus other
                    ' cogeneration combined, while its Qelcgren is left as the first pass stored
                    ' it.
                    zona.Value.Enel.QelPv(cIstz) = QelPvZ(cIstz)
                    zona.Value.Enel.Qelcg(cIstz) = QelcgZ(cIstz)
                    zona.Value.Enel.FV.acQCElAux(cIstz) = QCElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQHElAux(cIstz) = QHElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQWElAux(cIstz) = QWElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQVElAux(cIstz) = QVElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQLElAux(cIstz) = QLElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQTElAux(cIstz) = QTElAuxFVZ(cIstz)
                    zona.Value.Enel.FV.acQCElGen(cIstz) = QCElGenFVZ(cIstz)
                    zona.Value.Enel.FV.acQHElGen(cIstz) = QHElGenFVZ(cIstz)
                    zona.Value.Enel.FV.acQWElGen(cIstz) = QWElGenFVZ(cIstz)
                    zona.Value.Enel.CG.acQCElAux(cIstz) = QCElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQHElAux(cIstz) = QHElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQWElAux(cIstz) = QWElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQVElAux(cIstz) = QVElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQLElAux(cIstz) = QLElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQTElAux(cIstz) = QTElAuxCGZ(cIstz)
                    zona.Value.Enel.CG.acQCElGen(cIstz) = QCElGenCGZ(cIstz)
                    zona.Value.Enel.CG.acQHElGen(cIstz) = QHElGenCGZ(cIstz)
                    zona.Value.Enel.CG.acQWElGen(cIstz) = QWElGenCGZ(cIstz)
                    zona.Value.Enel.EELPVExp(cIstz) = EELPVExpZ(cIstz)
                Next
            Next
        End If

        ' Returns True whenever execution reaches the end. Errors such as a missing XML node
        ' surface as exceptions, not as a False result.
        cFabbisognoEnergiaElettrica = True
    End Function
End Module
