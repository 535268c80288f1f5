' Checks one zone's or building's calculated energy figures against limits and a reference scale,
' and writes each outcome as XML. VerificheEPDM90 reads values from xmlCalc, limits from xmlLim
' and reference figures from xmlScala. It appends a node to xmlVout for each service (heating,
' cooling, hot water, ventilation, lighting, transport) and one Globale node, each check holding
' Valore, Limite and a Positiva/Negativa Verifica. When ApeConvenzionale is set, it also sums EP,
' renewable EP and CO2 into a summary, and maps global EP onto the A4 to G scale. Option Compare
' Text makes every string equality here case-insensitive.
Option Compare Text

Imports Chilkat

Partial Module mDML90

    ''' <summary>
    ''' Results travel only through the XML nodes. scarto is set True and never changed, so every
    ''' call returns True. None of the ByRef node parameters is reassigned, so the caller's
    ''' references stay as they were.
    ''' </summary>
    Function VerificheEPDM90(ByVal xmlCalc As Xml, ByRef xmlLim As Xml, ByRef xmlScala As Xml, ByRef xmlVout As Xml, ByVal edzero As Boolean, ByVal sezione As String, ByVal SguidZ As String, ByVal xmlprogetto1 As Xml) As Boolean
        ' Whatever the caller passes, edzero starts True. It is cleared only by a failed heating
        ' or cooling Ep_invol or Etagms check, the hot-water Etagacs check, or the global EPglTot
        ' check. A failed EP or EPgl check leaves it unchanged.
        edzero = True

        Dim scarto As Boolean = True
        Dim xmlSez, xmlEle, xmlApe1, xmlRis1, xmlRaf1, xmlACS1, xmlVEN1, xmlILL1, xmlTRA1 As Xml
        Dim Epi As Single
        Dim EpiLim As Single
        Dim EpiScala As Single
        Dim qual_Pre As String
        Dim EtaGMS As Single
        Dim EtaGMSLim As Single
        Dim EtagAcs As Single
        Dim EtagAcsLim As Single
        Dim esito As String

        ' Every section is appended to xmlOUT. It is rebound near the end before the final call,
        ' and that rebinding does not affect xmlVout.
        Dim xmlOUT As Xml = xmlVout

        Dim ApeConv1 As Boolean
        ' Under Option Compare Text, "true" in any letter case matches. Any other value gives
        ' False and skips all ApeConvenzionale accumulation and the Consuntivo_Energia reads.
        ApeConv1 = IIf(xmlCalc.GetAttrValue("ApeConvenzionale") = "True", True, False)

        ' Running totals over the services that are both included and enabled for
        ' ApeConvenzionale: non-renewable EP, renewable EP, and CO2 weighted by floor area.
        Dim sommaEPgl As Single
        Dim sommaEPglren As Single
        Dim sommaemissioneCO2 As Double

        ' The summary node and its six service children exist only when the output node is a Zona.
        ' The ApeConvenzionale branches below write into these children.
        If xmlOUT.Tag = "Zona" Then
            xmlApe1 = xmlOUT.NewChild("ApeConvenzionale", "")
            xmlRis1 = xmlApe1.NewChild("Riscaldamento", "")
            xmlRaf1 = xmlApe1.NewChild("Raffrescamento", "")
            xmlACS1 = xmlApe1.NewChild("Acqua_Calda_Sanitaria", "")
            xmlVEN1 = xmlApe1.NewChild("Ventilazione", "")
            xmlILL1 = xmlApe1.NewChild("Illuminazione", "")
            xmlTRA1 = xmlApe1.NewChild("Trasporto", "")
        End If

        xmlSez = xmlOUT.NewChild("Riscaldamento", "")

        esito = "Negativa"
        ' Heating Ep_invol is checked and written whatever the Incluso flag says. Only the EP and
        ' Etagms checks depend on it.
        Epi = LoadNum(xmlCalc.FindChild("Riscaldamento|Epiinvol").Content)

        EpiLim = LoadNum(xmlLim.FindChild("Riscaldamento|Epiinvol").Content)
        EpiScala = LoadNum(xmlScala.FindChild("Riscaldamento|Epiinvol").Content)
        ' SuU1 is read from the heating section. It is reused as the area for every service's CO2
        ' contribution and as the summary's Superficie.
        Dim SuU1 As Single = LoadNum(xmlCalc.FindChild("Riscaldamento|Superficie_Utile").Content)

        ' Example: with EpiScala 50, an Epi of 40 gives Alta, 80 gives Media (it does not exceed
        ' 85), and 90 gives Bassa.
        Select Case Epi

            Case Is <= EpiScala
                qual_Pre = "Alta"

            Case Is <= EpiScala * 1.7
                qual_Pre = "Media"

            Case Is > EpiScala * 1.7
                qual_Pre = "Bassa"

        End Select

        If xmlLim.FindChild("Riscaldamento|Incluso").Content = "True" Then xmlSez.NewChild("Incluso", "True")
        xmlSez.NewChild("Superficie_Utile", ReplaceComma(CStr(SuU1)))
        xmlEle = xmlSez.NewChild("Ep_invol", "")
        xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
        xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
        xmlEle.NewChild("Limite_2019", ReplaceComma(CStr(EpiScala)))
        xmlEle.NewChild("Qualita_Prestazionale", qual_Pre)
        esito = "Negativa"
        ' Equality passes: an Epi equal to EpiLim is Positiva.
        If Epi <= EpiLim Then
            esito = "Positiva"
        End If

        xmlEle.NewChild("Verifica", esito)
        If esito = "Negativa" Then edzero = False

        If xmlLim.FindChild("Riscaldamento|Incluso").Content = "True" Then
            esito = "Negativa"
            ' From here Epi holds the heating EP rather than Ep_invol, and esito is reset before
            ' each new check.
            Epi = LoadNum(xmlCalc.FindChild("Riscaldamento|EP").Content)

            Dim Qhi1 As Single
            Dim EPnren1 As Single
            Dim indic1b As Double

            ' Summary figures are written only when ApeConvenzionale and the heating flag in
            ' common are both set. The Qhi value, not Epi, goes to the summary's Ep_invol.
            If ApeConv1 AndAlso common.APECH Then
                Qhi1 = LoadNum(xmlCalc.FindChild("Riscaldamento|Qhi").Content)
                EPnren1 = LoadNum(xmlCalc.FindChild("Riscaldamento|QPnren").Content)
                sommaEPgl += EPnren1
                sommaEPglren += LoadNum(xmlCalc.FindChild("Riscaldamento|QPren").Content)
                SuU1 = LoadNum(xmlCalc.FindChild("Riscaldamento|Superficie_Utile").Content)
                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_H").Content)

                ' Area-weighted CO2: an indicator of 12.5 with SuU1 of 100 adds 1250. A zero or
                ' negative area adds nothing.
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If

                xmlRis1.NewChild("Ep_invol", ReplaceComma(CStr(Qhi1)))

                xmlRis1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                ' EPren copies the raw content text without LoadNum or ReplaceComma, unlike the
                ' numeric children.
                xmlRis1.NewChild("EPren", xmlCalc.FindChild("Riscaldamento|QPren").Content)
            End If

            EpiLim = LoadNum(xmlLim.FindChild("Riscaldamento|EP").Content)

            If Epi <= EpiLim Then
                esito = "Positiva"
            End If

            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

            esito = "Negativa"
            EtaGMS = LoadNum(xmlCalc.FindChild("Riscaldamento|Etagms").Content)
            EtaGMSLim = LoadNum(xmlLim.FindChild("Riscaldamento|Etagms").Content)
            ' Efficiency checks pass when the value is at least the limit, the reverse direction
            ' of the EP checks.
            If EtaGMS >= EtaGMSLim Then esito = "Positiva" Else esito = "Negativa"
            xmlEle = xmlSez.NewChild("Etagms", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(EtaGMS)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EtaGMSLim)))
            xmlEle.NewChild("Verifica", esito)

            If esito = "Negativa" Then edzero = False

        Else
            xmlSez.NewChild("Incluso", "False")
        End If 'If xmlLim.FindChild("Riscaldamento|Incluso").Content = "True" Then


        'VERIFICA RAFFRESCAMENTO
        '------------------------
        xmlSez = xmlOUT.NewChild("Raffrescamento", "")

        esito = "Negativa"
        ' Cooling Ep_invol is checked before Incluso is looked at and gets no quality rating.
        ' EpiScala is only written out as Limite_2019.
        Epi = LoadNum(xmlCalc.FindChild("Raffrescamento|Epeinvol").Content)
        EpiLim = LoadNum(xmlLim.FindChild("Raffrescamento|Epeinvol").Content)
        EpiScala = LoadNum(xmlScala.FindChild("Raffrescamento|Epeinvol").Content)

        If Epi <= EpiLim Then esito = "Positiva"

        xmlEle = xmlSez.NewChild("Ep_invol", "")
        xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
        xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
        xmlEle.NewChild("Limite_2019", ReplaceComma(CStr(EpiScala)))
        xmlEle.NewChild("Verifica", esito)
        If esito = "Negativa" Then edzero = False

        If xmlLim.FindChild("Raffrescamento|Incluso").Content = "True" Then
            xmlSez.NewChild("Incluso", "True")
            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Raffrescamento|EP").Content)
            Dim EPnren1 As Single = 0
            Dim indic1b As Double = 0

            If ApeConv1 AndAlso common.APECC Then
                Dim qc As Single = LoadNum(xmlCalc.FindChild("Raffrescamento|Qc").Content)
                EPnren1 = LoadNum(xmlCalc.FindChild("Raffrescamento|QPnren").Content)
                sommaEPgl += EPnren1
                sommaEPglren += LoadNum(xmlCalc.FindChild("Raffrescamento|QPren").Content)
                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_C").Content)

                ' This uses the heating area SuU1 loaded earlier, since no cooling area is read.
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If

                xmlRaf1.NewChild("Ep_invol", ReplaceComma(CStr(qc)))

                xmlRaf1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                xmlRaf1.NewChild("EPren", xmlCalc.FindChild("Raffrescamento|QPren").Content)
            End If

            EpiLim = LoadNum(xmlLim.FindChild("Raffrescamento|EP").Content)

            If Epi <= EpiLim Then esito = "Positiva"

            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

            esito = "Negativa"
            EtaGMS = LoadNum(xmlCalc.FindChild("Raffrescamento|Etagms").Content)
            EtaGMSLim = LoadNum(xmlLim.FindChild("Raffrescamento|Etagms").Content)
            If EtaGMS >= EtaGMSLim Then esito = "Positiva" Else esito = "Negativa"
            xmlEle = xmlSez.NewChild("Etagms", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(EtaGMS)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EtaGMSLim)))
            xmlEle.NewChild("Verifica", esito)
            If esito = "Negativa" Then edzero = False

        Else
            xmlSez.NewChild("Incluso", "False")
        End If 'If xmlLim.FindChild("Raffrescamento|Incluso").Content = "True" Then


        'VERIFICA ACS
        '------------------------
        xmlSez = xmlOUT.NewChild("Acqua_Calda_Sanitaria", "")

        ' Unlike heating and cooling, hot water has no check outside the Incluso branch.
        If xmlLim.FindChild("Acqua_Calda_Sanitaria|Incluso").Content = "True" Then
            xmlSez.NewChild("Incluso", "True")

            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Acqua_Calda_Sanitaria|EPacs").Content)
            EpiLim = LoadNum(xmlLim.FindChild("Acqua_Calda_Sanitaria|EPacs").Content)
            If Epi <= EpiLim Then esito = "Positiva"
            xmlEle = xmlSez.NewChild("EPacs", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Acqua_Calda_Sanitaria|EP").Content)
            Dim EPnren1 As Single = 0
            Dim indic1b As Double = 0
            ' Hot water writes no Ep_invol to the summary, only EP and EPren.
            If ApeConv1 AndAlso common.APECW Then
                EPnren1 = LoadNum(xmlCalc.FindChild("Acqua_Calda_Sanitaria|QPnren").Content)
                sommaEPgl += EPnren1
                sommaEPglren += LoadNum(xmlCalc.FindChild("Acqua_Calda_Sanitaria|QPren").Content)

                xmlACS1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                xmlACS1.NewChild("EPren", xmlCalc.FindChild("Acqua_Calda_Sanitaria|QPren").Content)

                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_W").Content)
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If
            End If
            EpiLim = LoadNum(xmlLim.FindChild("Acqua_Calda_Sanitaria|EP").Content)
            If Epi <= EpiLim Then esito = "Positiva"
            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

            esito = "Negativa"
            EtagAcs = LoadNum(xmlCalc.FindChild("Acqua_Calda_Sanitaria|Etagacs").Content)
            EtagAcsLim = LoadNum(xmlLim.FindChild("Acqua_Calda_Sanitaria|Etagacs").Content)
            ' The hot-water efficiency result is written under an Etagms element, the same tag
            ' used by the heating and cooling sections.
            If EtagAcs >= EtagAcsLim Then esito = "Positiva" Else esito = "Negativa"
            xmlEle = xmlSez.NewChild("Etagms", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(EtagAcs)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EtagAcsLim)))
            xmlEle.NewChild("Verifica", esito)
            If esito = "Negativa" Then edzero = False


        Else

            xmlSez.NewChild("Incluso", "False")

        End If 'If xmlLim.FindChild("Acqua_Calda_Sanitaria|Incluso").Content = "True" Then

        'VERIFICA VENTILAZIONE
        '------------------------
        xmlSez = xmlOUT.NewChild("Ventilazione", "")

        If xmlLim.FindChild("Ventilazione|Incluso").Content = "True" Then
            xmlSez.NewChild("Incluso", "True")
            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Ventilazione|EP").Content)
            Dim EPnren1 As Single = 0
            Dim indic1b As Double = 0

            If ApeConv1 AndAlso common.APECV Then
                EPnren1 = LoadNum(xmlCalc.FindChild("Ventilazione|QPnren").Content)
                ' Ventilation takes its renewable part from Qren, while the other services use
                ' QPren. This applies both to the running total and to the EPren written.
                sommaEPglren += LoadNum(xmlCalc.FindChild("Ventilazione|Qren").Content)
                sommaEPgl += EPnren1
                xmlVEN1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                xmlVEN1.NewChild("EPren", xmlCalc.FindChild("Ventilazione|Qren").Content)


                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_V").Content)
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If
            End If
            EpiLim = LoadNum(xmlLim.FindChild("Ventilazione|EP").Content)
            ' The ventilation, lighting and transport EP outcomes are recorded but never clear
            ' edzero.
            If Epi <= EpiLim Then esito = "Positiva"
            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

        Else

            xmlSez.NewChild("Incluso", "False")

        End If 'If xmlLim.FindChild("Ventilazione|Incluso").Content = "True" Then


        'VERIFICA ILLUMINAZIONE
        '------------------------
        xmlSez = xmlOUT.NewChild("Illuminazione", "")

        If xmlLim.FindChild("Illuminazione|Incluso").Content = "True" Then
            xmlSez.NewChild("Incluso", "True")
            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Illuminazione|EP").Content)
            Dim EPnren1 As Single = 0
            Dim indic1b As Double = 0

            If ApeConv1 AndAlso common.APECL Then
                EPnren1 = LoadNum(xmlCalc.FindChild("Illuminazione|QPnren").Content)
                sommaEPglren += LoadNum(xmlCalc.FindChild("Illuminazione|QPren").Content)
                xmlILL1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                xmlILL1.NewChild("EPren", xmlCalc.FindChild("Illuminazione|QPren").Content)
                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_L").Content)
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If

                ' Adding here, after the CO2 step, gives the same totals as the order used by the
                ' other services.
                sommaEPgl += EPnren1
            End If
            EpiLim = LoadNum(xmlLim.FindChild("Illuminazione|EP").Content)
            If Epi <= EpiLim Then esito = "Positiva"
            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

        Else

            xmlSez.NewChild("Incluso", "False")

        End If 'If xmlLim.FindChild("Illuminazione|Incluso").Content = "True" Then

        'VERIFICA TRASPORTO
        '------------------------
        xmlSez = xmlOUT.NewChild("Trasporto", "")

        If xmlLim.FindChild("Trasporto|Incluso").Content = "True" Then
            xmlSez.NewChild("Incluso", "True")
            esito = "Negativa"
            Epi = LoadNum(xmlCalc.FindChild("Trasporto|EP").Content)
            Dim EPnren1 As Single = 0
            Dim indic1b As Double = 0

            If ApeConv1 AndAlso common.APECT Then
                EPnren1 = LoadNum(xmlCalc.FindChild("Trasporto|QPnren").Content)
                sommaEPglren += LoadNum(xmlCalc.FindChild("Trasporto|QPren").Content)
                sommaEPgl += EPnren1
                xmlTRA1.NewChild("EP", ReplaceComma(CStr(EPnren1)))
                xmlTRA1.NewChild("EPren", xmlCalc.FindChild("Trasporto|QPren").Content)
                indic1b = LoadNum(xmlCalc.FindChild("Globale|CO2eq_TOT|CO2eq_T").Content)
                If SuU1 > 0 Then
                    sommaemissioneCO2 = sommaemissioneCO2 + (indic1b * SuU1)
                End If
            End If
            EpiLim = LoadNum(xmlLim.FindChild("Trasporto|EP").Content)
            If Epi <= EpiLim Then esito = "Positiva"
            xmlEle = xmlSez.NewChild("EP", "")
            xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
            xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
            xmlEle.NewChild("Verifica", esito)

        Else

            xmlSez.NewChild("Incluso", "False")

        End If 'If xmlLim.FindChild("Trasporto|Incluso").Content = "True" Then

        'VERIFICA GLOBALE
        '------------------------
        xmlSez = xmlOUT.NewChild("Globale", "")
        esito = "Negativa"
        ' This global check runs for every call, independent of any Incluso flag.
        Epi = LoadNum(xmlCalc.FindChild("Globale|EPglTot").Content)
        EpiLim = LoadNum(xmlLim.FindChild("Globale|EPglTot").Content)
        If Epi <= EpiLim Then esito = "Positiva"
        ' EPglren is copied as raw text and is not checked.
        xmlSez.NewChild("EPglren", xmlCalc.FindChild("Globale|EPglren").Content)
        xmlEle = xmlSez.NewChild("EPglTot", "")
        xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
        xmlEle.NewChild("Limite", ReplaceComma(CStr(EpiLim)))
        xmlEle.NewChild("Verifica", esito)
        If esito = "Negativa" Then edzero = False


        esito = "Negativa"
        Epi = LoadNum(xmlCalc.FindChild("Globale|EPgl").Content)
        ' The reference value comes from an EPgl child directly under xmlScala, not under Globale.
        ' It is written later as EpRif.
        EpiScala = LoadNum(xmlScala.FindChild("EPgl").Content)
        ' EPglLim is a Double. It serves as the pass limit here and as the input for the reference
        ' class below.
        Dim EPglLim As Double = LoadNum(xmlLim.FindChild("Globale|EPgl").Content)
        If Epi <= EPglLim Then esito = "Positiva"
        xmlEle = xmlSez.NewChild("EP", "")
        xmlEle.NewChild("Valore", ReplaceComma(CStr(Epi)))
        xmlEle.NewChild("Limite", ReplaceComma(CStr(EPglLim)))
        xmlEle.NewChild("Verifica", esito)

        Dim iout As Double = 0
        Dim iexp As Double = 0

        ' The two Consuntivo_Energia totals are read only in the ApeConvenzionale case and
        ' otherwise stay 0 in the summary.
        If ApeConv1 Then

            iout = iout + LoadNum(xmlCalc.FindChild("Globale|Consuntivo_Energia|Eelpvout").Content)
            iexp = iexp + LoadNum(xmlCalc.FindChild("Globale|Consuntivo_Energia|Eelpvexp").Content)
        End If

        If xmlOUT.Tag = "Zona" Then

            ' The summary totals include only services whose Incluso and per-service flag were
            ' both set. With ApeConvenzionale off they stay 0.
            xmlApe1.NewChild("EPgl", ReplaceComma(CStr(sommaEPgl)))
            xmlApe1.NewChild("EPglren", ReplaceComma(CStr(sommaEPglren)))
            xmlApe1.NewChild("Superficie", ReplaceComma(CStr(SuU1)))
            xmlApe1.NewChild("CO2eq", ReplaceComma(CStr(sommaemissioneCO2)))
            xmlApe1.NewChild("Eelpvout", ReplaceComma(CStr(iout)))
            xmlApe1.NewChild("Eelpvexp", ReplaceComma(CStr(iexp)))

        End If

        ' Thresholds and names share an index, running from A4 at index 0 to G at index 9.
        Dim Scala(9) As Single
        Dim ScalaN(9) As String
        ScalaN(0) = "A4"
        ScalaN(1) = "A3"
        ScalaN(2) = "A2"
        ScalaN(3) = "A1"
        ScalaN(4) = "B"
        ScalaN(5) = "C"
        ScalaN(6) = "D"
        ScalaN(7) = "E"
        ScalaN(8) = "F"
        ScalaN(9) = "G"

        Scala(0) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("A4"))
        Scala(1) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("A3"))
        Scala(2) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("A2"))
        Scala(3) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("A1"))
        Scala(4) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("B"))
        Scala(5) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("C"))
        Scala(6) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("D"))
        Scala(7) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("E"))
        Scala(8) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("F"))
        Scala(9) = LoadNum(xmlScala.FindChild("Scala").GetAttrValue("G"))

        ' The first threshold not below Epi wins, so the thresholds are treated as ascending.
        ' Example: with A4 at 40 and A3 at 60, an Epi of 55 gives A3.
        Dim ClasseGL As String
        For c1 As Integer = 0 To 9
            If Epi <= Scala(c1) Then
                ClasseGL = ScalaN(c1)
                Exit For
            End If
        Next
        ' Above the G threshold the loop assigns nothing, so G is set here and ClasseGL always
        ' ends up with a value.
        If Epi > Scala(9) Then
            ClasseGL = ScalaN(9)
        End If
        xmlSez.NewChild("Classe", ClasseGL)

        xmlSez.NewChild("EpRif", ReplaceComma(CStr(EpiScala)))
        ' The same mapping applied to the global limit gives the reference class. CSng narrows the
        ' Double so it can be compared with the Single thresholds.
        For c1 As Integer = 0 To 9
            If CSng(EPglLim) <= Scala(c1) Then
                ClasseGL = ScalaN(c1)
                Exit For
            End If
        Next
        ' ClasseGL still holds the building's class at this point. This branch and the loop above
        ' overwrite it before Classe_ERif is written.
        If EPglLim > Scala(9) Then
            ClasseGL = ScalaN(9)
        End If

        xmlSez.NewChild("Classe_ERif", ClasseGL)
        ' Always written as False here. The edzero result is passed on separately.
        xmlSez.NewChild("Edificio_Energia_Quasi_Zero", "False")

        ' Only the local variable is rebound, to the Edificio node of the result document held in
        ' mCreaXMLRes.
        xmlOUT = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio")


        ' Receives the Globale node just built and the edzero accumulated by the checks above.
        CalcoloAltriParametriPerVerifiche(xmlOUT, xmlSez, edzero, sezione, SguidZ, xmlprogetto1)

        Return scarto

    End Function


End Module
