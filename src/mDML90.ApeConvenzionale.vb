' Computes conventional APE results for a reference building stored in Chilkat XML trees.
' CalcoloXApeConvenzionale reads zone and building totals from two result trees and divides them
' by the summed zone surface. It then grades the heating and cooling results, assigns a class from
' A4 to G, and appends everything under the building node. ModificaIlluminazioneDM90 rewrites one
' zone's lighting section in place, deriving the FO and FD factors and forcing manual data origin
' with automatic control. Both rely on module-level state such as the APEC* service flags and
' DClimatici.
Partial Module mDML90
#Region "DM 26/6/2015 (DM90)"

	Structure TrasmittanzeLimiteDM90
		Dim T_VE As Double
		Dim T_SE As Double
		Dim T_PAV As Double
		Dim T_FIN As Double
		Dim T_DIV As Double
	End Structure

	Structure ArrClass
		Dim cGamma As clsMedia
		Dim cEtaGn As clsMedia
	End Structure

	''' <summary>
	''' Reads the lighting inputs of one zone, computes FO from the absence factor FA and FD from
	''' CalcoloFDS and CalcoloFDC, and overwrites the FO and FD values in the same XML. It exits
	''' without changes when the Illuminazione node is absent or empty.
	''' </summary>
	Private Sub ModificaIlluminazioneDM90(ByRef xmlamb As Chilkat.Xml)
		Dim xmlill As Chilkat.Xml
		xmlill = xmlamb.FindChild("Illuminazione")
		If xmlill Is Nothing Then Exit Sub
		If xmlill.NumChildren = 0 Then Exit Sub

		Dim PotIll As Single = LoadNum(xmlill.FindChild("Potenza_Installata").Content)
		Dim FC As Single = LoadNum(xmlill.FindChild("Fattore_Illuminamento_Costante_FC|FC").Content)
		Dim tempoOP_diurna As Single = LoadNum(xmlill.FindChild("Tempi_Operativita|Tempi_Operativita_Diurna").Content)
		Dim tempoOP_notturna As Single = LoadNum(xmlill.FindChild("Tempi_Operativita|Tempi_Operativita_Notturna").Content)
		Dim FA As Single = LoadNum(xmlill.FindChild("Fattore_Dipendenza_Occupazione_FO|Fattore_Assenza|FA").Content)
		Dim FO As Single
		Dim FD As Single
		' x sets FO at the first breakpoint. At FA = 0.2 the first two branches both give 0.95, so
		' the piecewise curve is continuous there.
		Dim x As Single = 0.95

		' Worked values: FA = 0.08 gives 1 - 0.05*0.4 = 0.98; FA = 0.5 gives 1.15 - 0.5 = 0.65; FA
		' = 0.9 gives -2.5*(-0.1) = 0.25. An FA outside 0 to 1 matches no branch and leaves FO at
		' its default of 0.
		If FA >= 0 And FA < 0.2 Then
			FO = Math.Round(1 - (1 - x) * FA / 0.2, 2)
		ElseIf FA >= 0.2 And FA < 0.9 Then
			FO = Math.Round(x + 0.2 - FA, 2)
		ElseIf FA >= 0.9 And FA <= 1 Then
			FO = Math.Round((7 - 10 * x) * (FA - 1), 2)
		End If

		' The XML codes start at 1, while CalcoloFDS and CalcoloFDC take indices starting at 0, so
		' each code is shifted down by one.
		Dim Illuminamento As Integer = LoadNum(xmlill.FindChild("Fattore_Utilizzo_FD|Illuminamento_Mantenuto|Codice").Content) - 1
		Dim Penetrazione As Integer = LoadNum(xmlill.FindChild("Fattore_Utilizzo_FD|Penetrazione_Luce_Diurna|Codice").Content) - 1
		' The climatic platitudine value is shifted down by one in the same way before it is
		' passed to CalcoloFDS.
		Dim gamma As Single = DClimatici.platitudine - 1
		' Index 1 corresponds to code 2, the value written into
		' Controllo_Illuminazione_Artificiale below, so the XML and the calculation stay
		' consistent.
		Dim Controllo As Integer = 1

		With xmlill.FindChild("Fattore_Utilizzo_FD|Origine_Dei_Dati")
			.UpdateChildContent("Codice", "2")
			.UpdateChildContent("Descrizione", "Inserimento_Manuale")
		End With

		With xmlill.FindChild("Fattore_Utilizzo_FD|Controllo_Illuminazione_Artificiale")
			.UpdateChildContent("Codice", "2")
			.UpdateChildContent("Descrizione", "Automatico")
		End With

		' FDS depends on illuminance, daylight penetration and gamma; FDC depends on the control
		' type and penetration. Their product is the share removed from 1 to obtain FD.
		Dim FDS As Single = mIlluminazione.CalcoloFDS(Illuminamento, Penetrazione, gamma)
		Dim FDC As Single = mIlluminazione.CalcoloFDC(Controllo, Penetrazione)

		' For example, FDS = 0.5 and FDC = 0.6 give FD = 1 - 0.3 = 0.7. The result is rounded to
		' four decimals before it is written.
		FD = Math.Round(1 - FDS * FDC, 4)

		xmlill.FindChild("Fattore_Dipendenza_Occupazione_FO").UpdateChildContent("FO", ReplaceComma(FO))
		xmlill.FindChild("Fattore_Utilizzo_FD").UpdateChildContent("FD", ReplaceComma(FD))
	End Sub

	''' <summary>
	''' Aggregates the conventional APE values of the reference building, normalises them by the
	''' total zone surface, and appends an ApeConvenzionale element with the results under Edificio
	''' in xmlresERif. Each call adds a new element. The function returns True on every path.
	''' </summary>
	Public Function CalcoloXApeConvenzionale(ByVal xmlScalaEpglLim1 As Chilkat.Xml, ByVal xmlresERif As Chilkat.Xml) As Boolean
		Dim e As Double = 0
		Dim z As Chilkat.Xml
		'ATTENZIONE: PER CALCOLO APECONVENZIONALE USARE I DATI RELATIVI ALL'APECONVENZIONALE PRESENTE NELL'EDIFICIO DI RIFERIMENTO ZONIZZATO

		z = xmlScalaEpglLim1.FindChild("Calcolo_Edificio_Riferimento_Standard|Zona")
		' Sums the reference ApeConvenzionale value of each zone; zones without that child
		' contribute nothing.
		Do While Not z Is Nothing
			'solo se ho ape convenzionale popolato
			If Not (z.FindChild("ApeConvenzionale") Is Nothing) Then
				e = e + LoadNum(z.FindChild("ApeConvenzionale").Content)
			End If
			z = z.NextSibling
		Loop
		z = xmlScalaEpglLim1.FindChild("Calcolo_Edificio_Riferimento_Standard|Edificio|Riscaldamento")
		Dim ApeConvRiscErif As Single
		If Not z Is Nothing Then
			ApeConvRiscErif = LoadNum(z.FindChild("ApeConvenzionale").Content)
		End If
		z = xmlScalaEpglLim1.FindChild("Calcolo_Edificio_Riferimento_Standard|Edificio|Raffrescamento")
		Dim ApeConvRaffrErif As Single
		If Not z Is Nothing Then
			ApeConvRaffrErif = LoadNum(z.FindChild("ApeConvenzionale").Content)
		End If
		' The surface used for every per-area division below is the sum of
		' ApeConvenzionale|Superficie over all zones of xmlresERif.
		z = xmlresERif.FindChild("Zona")
		Dim TotSuperfici As Double
		Do While Not z Is Nothing
			TotSuperfici += LoadNum(z.FindChild("ApeConvenzionale|Superficie").Content)
			z = z.NextSibling
		Loop
		' When the total surface is zero, e and the two reference values stay as raw sums, not
		' per-area values.
		If TotSuperfici > 0 Then
			e = e / 1000 / TotSuperfici
			ApeConvRiscErif = ApeConvRiscErif / TotSuperfici
			ApeConvRaffrErif = ApeConvRaffrErif / TotSuperfici
		End If
		Dim CT(9) As Double
		Dim lClasse(9) As String
		lClasse(0) = "A4"
		lClasse(1) = "A3"
		lClasse(2) = "A2"
		lClasse(3) = "A1"
		lClasse(4) = "B"
		lClasse(5) = "C"
		lClasse(6) = "D"
		lClasse(7) = "E"
		lClasse(8) = "F"
		lClasse(9) = "G"

		' Class limits are multiples of e. With e = 100, an EPgl of 250 first satisfies the <=
		' test at CT(7) = 260, giving class E. CT(8) and CT(9) are equal, so any value above 350
		' falls through to G.
		CT(0) = e * 0.4
		CT(1) = e * 0.6
		CT(2) = e * 0.8
		CT(3) = e * 1
		CT(4) = e * 1.2
		CT(5) = e * 1.5
		CT(6) = e * 2
		CT(7) = e * 2.6
		CT(8) = e * 3.5
		CT(9) = e * 3.5

		Dim epglReifGiorno As Double = 0
		Dim epglReifGiornoREN As Double
		Dim APECO2, APEEAP, APEEAI As Double
		Dim EpInvolRiscReif, EpInvolESTReif As Double
		Dim EPiinvRiscReif, EPiinvRiscReifEN, EPiinvACSReif, EPiinvACSReifEN, EPiinvESTReif, EPiinvESTReifEN As Single
		Dim EPiinvVentREF, EPiinvVentREFEN, EPiinvIllREF, EPiinvIllREFEN, EPiinvTraspREF, EPiinvTraspREFEN As Single
		Dim ApeConvRiscReif As Double
		Dim ApeConvRaffrReif As Double
		z = xmlresERif.FindChild("Zona")
		Do While Not z Is Nothing

			' Each service is summed only when its module flag is set, so a disabled service keeps
			' its totals at 0 in the output.
			If APECH Then
				EpInvolRiscReif += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Riscaldamento|Ep_invol"))

				EPiinvRiscReif += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Riscaldamento|EP"))
				EPiinvRiscReifEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Riscaldamento|EPren"))

			End If
			If APECW Then
				EPiinvACSReif += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Acqua_Calda_Sanitaria|EP"))
				EPiinvACSReifEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Acqua_Calda_Sanitaria|EPren"))
			End If
			If APECC Then
				EpInvolESTReif += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Raffrescamento|Ep_invol"))

				EPiinvESTReif += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Raffrescamento|EP"))
				EPiinvESTReifEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Raffrescamento|EPren"))
			End If
			If APECV Then
				EPiinvVentREF += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Ventilazione|EP"))
				EPiinvVentREFEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Ventilazione|EPren"))
			End If
			If APECL Then
				EPiinvIllREF += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Illuminazione|EP"))
				EPiinvIllREFEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Illuminazione|EPren"))
			End If
			If APECT Then
				EPiinvTraspREF += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Trasporto|EP"))
				EPiinvTraspREFEN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Trasporto|EPren"))
			End If
			epglReifGiorno += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|EPgl"))
			epglReifGiornoREN += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|EPglren"))
			APECO2 += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|CO2eq"))
			APEEAP += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Eelpvout"))
			APEEAI += LoadNum(XMLValueFromPath(z, "ApeConvenzionale|Eelpvexp"))
			z = z.NextSibling
		Loop
		Dim ASOLEST As Double
		Dim EPilimAsoEstmax As Single
		EPilimAsoEstmax = LoadNum(XMLValueFromPath(xmlresERif, "Edificio|Globale|Altre_Verifiche|Verifica_YIE|ApeConvenzionale"))
		ASOLEST = LoadNum(XMLValueFromPath(xmlresERif, "Edificio|Globale|Altre_Verifiche|Verifica_ASolEst|ApeConvenzionale"))
		' Most totals are divided by surface, but Eelpvout is divided by 1000 instead and Eelpvexp
		' is left unchanged.
		If TotSuperfici > 0 Then
			ASOLEST = ASOLEST / TotSuperfici
			EpInvolRiscReif = EpInvolRiscReif / TotSuperfici
			EpInvolESTReif = EpInvolESTReif / TotSuperfici
			EPiinvRiscReif = EPiinvRiscReif / TotSuperfici
			EPiinvRiscReifEN = EPiinvRiscReifEN / TotSuperfici
			EPiinvACSReif = EPiinvACSReif / TotSuperfici
			EPiinvACSReifEN = EPiinvACSReifEN / TotSuperfici
			EPiinvESTReif = EPiinvESTReif / TotSuperfici
			EPiinvESTReifEN = EPiinvESTReifEN / TotSuperfici
			EPiinvVentREF = EPiinvVentREF / TotSuperfici
			EPiinvVentREFEN = EPiinvVentREFEN / TotSuperfici
			EPiinvIllREF = EPiinvIllREF / TotSuperfici
			EPiinvIllREFEN = EPiinvIllREFEN / TotSuperfici
			EPiinvTraspREF = EPiinvTraspREF / TotSuperfici
			EPiinvTraspREFEN = EPiinvTraspREFEN / TotSuperfici
			epglReifGiorno = epglReifGiorno / TotSuperfici
			epglReifGiornoREN = epglReifGiornoREN / TotSuperfici
			APECO2 = APECO2 / TotSuperfici
			APEEAP = APEEAP / 1000
			APEEAI = APEEAI
		End If

		ApeConvRiscReif = EpInvolRiscReif
		Dim ClasseRisc As String
		' Graded against the reference heating value. With a reference of 50, a value of 80 is
		' Media (not above 85) and 90 is Bassa. If none of the three tests holds, ClasseRisc stays
		' Nothing.
		If ApeConvRiscReif <= ApeConvRiscErif Then
			ClasseRisc = "Alta"
		ElseIf ApeConvRiscReif <= ApeConvRiscErif * 1.7 Then
			ClasseRisc = "Media"
		ElseIf ApeConvRiscReif > ApeConvRiscErif * 1.7 Then
			ClasseRisc = "Bassa"
		End If

		Dim ClasseEst As String
		ApeConvRaffrReif = ASOLEST
		' Two thresholds are combined here: Asol_Est at 0.03 and the YIE value at 0.14. Both
		' within their limits gives Alta, both above gives Bassa, and a mixed result gives Media.
		If ApeConvRaffrReif <= 0.03 Then
			If EPilimAsoEstmax <= 0.14 Then
				ClasseEst = "Alta"
			Else
				ClasseEst = "Media"
			End If
		ElseIf ApeConvRaffrReif > 0.03 Then
			If EPilimAsoEstmax <= 0.14 Then
				ClasseEst = "Media"
			Else
				ClasseEst = "Bassa"
			End If
		End If

		'CLASSE 
		Dim ClApeC As String
		Dim lClasseApe(9) As String
		lClasseApe(0) = "A4"
		lClasseApe(1) = "A3"
		lClasseApe(2) = "A2"
		lClasseApe(3) = "A1"
		lClasseApe(4) = "B"
		lClasseApe(5) = "C"
		lClasseApe(6) = "D"
		lClasseApe(7) = "E"
		lClasseApe(8) = "F"
		lClasseApe(9) = "G"
		' The first limit that the per-area EPgl does not exceed selects the class, so the order
		' of CT and lClasseApe must match.
		For i As Integer = 0 To 9
			If epglReifGiorno <= CT(i) Then
				ClApeC = lClasseApe(i)
				Exit For
			End If
		Next
		If epglReifGiorno > CT(9) Then
			ClApeC = lClasseApe(9)
		End If

		z = xmlresERif.FindChild("Edificio")
		' The results are written as new children of the existing Edificio node, each service
		' getting its own subnode with EP and EPren values. ReplaceComma formats every numeric
		' value before it is written.
		Dim cApeEdific As Chilkat.Xml = z.NewChild("ApeConvenzionale", "")
		Dim cApeEdificRIS As Chilkat.Xml = cApeEdific.NewChild("Riscaldamento", "")
		Dim cApeEdificEST As Chilkat.Xml = cApeEdific.NewChild("Raffrescamento", "")
		Dim cApeEdificACS As Chilkat.Xml = cApeEdific.NewChild("Acqua_Calda_Sanitaria", "")
		Dim cApeEdificVENT As Chilkat.Xml = cApeEdific.NewChild("Ventilazione", "")
		Dim cApeEdificILL As Chilkat.Xml = cApeEdific.NewChild("Illuminazione", "")
		Dim cApeEdificTRAS As Chilkat.Xml = cApeEdific.NewChild("Trasporto", "")
		cApeEdificRIS.NewChild("Epiinvol", ReplaceComma(Math.Round(EpInvolRiscReif, 4)))
		cApeEdificRIS.NewChild("Verifica", ReplaceComma(ClasseRisc))
		cApeEdificRIS.NewChild("EP", ReplaceComma(EPiinvRiscReif))
		cApeEdificRIS.NewChild("EPren", ReplaceComma(EPiinvRiscReifEN))

		cApeEdificEST.NewChild("Epiinvol", ReplaceComma(EpInvolESTReif))
		cApeEdificEST.NewChild("Verifica", ReplaceComma(ClasseEst))

		cApeEdificEST.NewChild("EP", ReplaceComma(EPiinvESTReif))
		cApeEdificEST.NewChild("EPren", ReplaceComma(EPiinvESTReifEN))

		cApeEdificACS.NewChild("EP", ReplaceComma(EPiinvACSReif))
		cApeEdificACS.NewChild("EPren", ReplaceComma(EPiinvACSReifEN))

		cApeEdificVENT.NewChild("EP", ReplaceComma(EPiinvVentREF))
		cApeEdificVENT.NewChild("EPren", ReplaceComma(EPiinvVentREFEN))

		cApeEdificILL.NewChild("EP", ReplaceComma(EPiinvIllREF))
		cApeEdificILL.NewChild("EPren", ReplaceComma(EPiinvIllREFEN))

		cApeEdificTRAS.NewChild("EP", ReplaceComma(EPiinvTraspREF))
		cApeEdificTRAS.NewChild("EPren", ReplaceComma(EPiinvTraspREFEN))
		cApeEdific.NewChild("EP", ReplaceComma(epglReifGiorno))
		cApeEdific.NewChild("EPren", ReplaceComma(epglReifGiornoREN))
		cApeEdific.NewChild("CO2eq", ReplaceComma(APECO2))
		cApeEdific.NewChild("Asol_Est", ReplaceComma(ASOLEST))
		cApeEdific.NewChild("Eelpvout", ReplaceComma(APEEAP))
		cApeEdific.NewChild("Eelpvexp", ReplaceComma(APEEAI))
		cApeEdific.NewChild("Classe", ClApeC)
		' Reports completion to the user through the module's message list before returning.
		cNuovoMessaggio(EnumTipoMsg.attenzione, "Calcolo ape convenzionale eseguito!")
		Return True
	End Function

#End Region
End Module
