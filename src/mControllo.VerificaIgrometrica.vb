' Reads a building component's hygrometric boundary conditions from its XML node, runs a surface
' condensation check and, for some components, an interstitial condensation check, and writes
' monthly results and verdicts back into the same XML tree. Inputs are gathered into one VTI
' structure of twelve-element arrays (index 0–11, named on output through MeseDesc(e + 1)). The
' order of steps matters: external temperatures must exist before internal ones are derived from
' them, the pressure array must be allocated before it is read, and the internal pressure must be
' computed before the checks run. Heating months come from the shared mCalcolo.DClimatici, and
' interstitial values are read from the si array. Option Compare Text makes every string
' comparison here case-insensitive.
Option Compare Text

Imports System.Math
Imports IXDEZA.mFunction
Imports IXDEZA.mMessaggi
Imports IXDEZA.mAllineamentoStrutture
Imports IXDEZA.mFunctionCalc1
Imports IXDEZA.m_UNI13788
Imports IXDEZA.UNI13788
Imports IXDEZA.DatiComuni
Imports IXDEZA.mStratigrafia
Imports IXDEZA.mFunctionXml
Imports IXDEZA.mGlobalFunctions
Imports System.Windows.Threading

Partial Module mControllo

    ''' <summary>
    ''' Updates the component node in place and returns nothing. resistenza is passed by value, so
    ''' the rounding applied to it below never reaches the caller. The interstitial part runs only
    ''' when x holds at least one item.
    ''' </summary>
    Public Sub AggiornaVerificaIgrometrica(ByVal xn As Chilkat.Xml, ByVal resistenza As Single, ByVal x As Collection)
        Dim e As Integer
        Dim sDescrizioneMessaggio As String
        Dim xData As Chilkat.Xml
        Dim xDatiE As Chilkat.Xml
        Dim xRamo As Chilkat.Xml
        Dim xValori As Chilkat.Xml
        Dim sMese As String
        Dim i As Integer
        Dim sCritico As String
        Dim sVerifica As String
        Dim fRsi As Single
        Dim VTIOutSup As VTISuperficialeOut

        InizializzaVariabiliIgro()
        Dim VTI As VTIin

        ' The code is stored one-based and iTipoComponente is zero-based, so Codice 1 gives
        ' iTipoComponente = 0.
        Dim iTipoComponente As Integer = CInt(LoadNum(xn.FindChild("Tipo_Di_Componente|Codice").Content) - 1)
        ' Chilkat's FindChild takes a "|"-separated tag path. Every input and result section used
        ' below sits under this Verifica_Igrometrica node.
        Dim xDC As Chilkat.Xml = xn.FindChild("Dati_Componente|Verifica_Igrometrica")
        Dim xContornoI As Chilkat.Xml = xDC.FindChild("Condizioni_Al_Contorno|Interno")
        Dim xContornoE As Chilkat.Xml = xDC.FindChild("Condizioni_Al_Contorno|Esterno")
        ' Each array holds twelve elements, indices 0 to 11, one per month.
        Dim aTemperaturaEsterna(11), aPressioneEsterna(11), aTemperaturaInterna(11) As Single


        ' Under Option Compare Text, "true" or "TRUE" also counts as True. Any other text,
        ' including an empty one, gives False.
        VTI.blnStrutturaLeggera = IIf(xDC.FindChild("Condizioni_Al_Contorno|Struttura_Leggera").Content = "True", True, False)
        ' This code chooses the branch of the Select Case below that gathers the internal humidity
        ' data.
        VTI.tipoCalcoloUmiditaInterna = CInt(LoadNum(xContornoI.FindChild("Pressione|Origine_Dei_Dati|Codice").Content))
        VTI.AmbienteConfinante = CInt(LoadNum(xContornoE.FindChild("Ambiente_confinante|Codice").Content))
        VTI.UmiditaMax = LoadNum(XMLValueFromPath(xContornoI, "Umidita_Critica"))
        ' The mean of the minimum external temperatures is read only for light structures.
        If VTI.blnStrutturaLeggera Then VTI.MediaTEstMin = LoadNum(xContornoE.FindChild("Media_Temperature_Esterne_Minime_Annuali").Content)
        ' AmbienteConfinante is stored one-based, like the component code. Codice 2 gives index 1
        ' and takes the Else branch, which reads user-entered monthly values. Every other code
        ' derives the external conditions from the zero-based index through
        ' CalcoloContornoEsterno.
        If VTI.AmbienteConfinante - 1 <> 1 Then
            'se l'ambiente confinante non è Esterno
            Call CalcoloContornoEsterno(VTI.AmbienteConfinante - 1, aTemperaturaEsterna, aPressioneEsterna)
            ' The derived temperatures go through Trunc with 2 and the pressures with 0 before
            ' use.
            For e = 0 To 11
                aTemperaturaEsterna(e) = Trunc(aTemperaturaEsterna(e), 2)
                aPressioneEsterna(e) = Trunc(aPressioneEsterna(e), 0)
            Next
        Else
            'se l'ambiente confinante è Esterno
            xData = xDC.FindChild("Condizioni_Al_Contorno|Temperatura_Esterna")
            ' GetAttributeValue reads attributes by position, not by name. Attribute 0 becomes
            ' month index 0, so the XML must list its twelve monthly attributes in month order.
            For e = 0 To 11
                aTemperaturaEsterna(e) = CSng(LoadNum(xData.GetAttributeValue(e)))
            Next
            xData = xDC.FindChild("Condizioni_Al_Contorno|Pressione_Esterna")
            For e = 0 To 11
                aPressioneEsterna(e) = CSng(LoadNum(xData.GetAttributeValue(e)))
            Next
        End If

        ' Origine_Dei_Dati code 2 means twelve stored monthly internal temperatures. Any other
        ' code derives them, which is why the external block above must run first.
        If LoadNum(xContornoI.FindChild("Temperatura|Origine_Dei_Dati|Codice").Content) = 2 Then
            'caso temeperature annuali
            xData = xDC.FindChild("Condizioni_Al_Contorno|Temperatura_Interna")
            For e = 0 To 11
                aTemperaturaInterna(e) = CSng(LoadNum(xData.GetAttributeValue(e)))
            Next
        Else
            ' CalcoloTInt receives the external temperatures already filled above, together with
            ' the light-structure flag and the zero-based environment index.
            Call CalcoloTInt(VTI.blnStrutturaLeggera, aTemperaturaEsterna, VTI.AmbienteConfinante - 1, aTemperaturaInterna)
        End If


        'da tipo componente a contatto con il terreno, senza mese critico
        ReDim VTI.TI(0 To 11)
        ' ReDim without Preserve creates fresh zeroed arrays. The copy loop below fills TI, Te and
        ' pe from the local arrays.
        ReDim VTI.Te(0 To 11)
        ReDim VTI.pe(0 To 11)
        ' pi is allocated here but is not filled by the loop below. It gets values only in the
        ' Case Else branch of the Select, so this ReDim must stay ahead of that branch; a ReDim
        ' placed after it would wipe the pressures it read.
        ReDim VTI.pi(0 To 11)
        For e = 0 To 11

            VTI.TI(e) = aTemperaturaInterna(e)
            VTI.Te(e) = aTemperaturaEsterna(e)
            VTI.pe(e) = aPressioneEsterna(e)
        Next
        'fine da tipo componente


        'Temperatura e pressione interne

        Select Case VTI.tipoCalcoloUmiditaInterna
            ' For cases 1 to 4, only the parameters are stored here. The monthly pressure itself
            ' is left to the CalcoloPInt call that follows the Select.
            Case 1 'classe di umidità
                VTI.ClasseUmidita = CInt(LoadNum(xContornoI.FindChild("Pressione|Classi_Umidita|Codice").Content))


            Case 2 ' umidità Relativa

                ' The stored value is a percentage and is turned into a fraction, so 65 becomes
                ' 0.65.
                VTI.UmiditaRelativa = LoadNum(xContornoI.FindChild("Pressione|Umidita_Relativa").Content) / 100.0#

            Case 3 ' fattore del vapore
                VTI.RicambioCostante = LoadNum(xContornoI.FindChild("Pressione|Ricambio_Costante").Content)
                VTI.VolumeAmbiente = LoadNum(xContornoI.FindChild("Pressione|Volume_Ambiente").Content)
                VTI.ProduzioneVapore = LoadNum(xContornoI.FindChild("Pressione|Produzione_vapore_Interna").Content)
            Case 4 ' ricambi d'aria da D.Lez
                VTI.RicambioVariabileP1 = LoadNum(xContornoI.FindChild("Pressione|Ricambi_1").Content)
                VTI.RicambioVariabileP2 = LoadNum(xContornoI.FindChild("Pressione|Ricambi_2").Content)
                VTI.VolumeAmbiente = LoadNum(xContornoI.FindChild("Pressione|Volume_Ambiente").Content)
                VTI.ProduzioneVapore = LoadNum(xContornoI.FindChild("Pressione|Produzione_vapore_Interna").Content)
            Case Else ' pressione variabile da foglio xls
                ' Any code outside 1 to 4 reads twelve monthly internal pressures directly, again
                ' by attribute position.
                xData = xDC.FindChild("Condizioni_Al_Contorno|Pressione_Interna")
                For e = 0 To 11
                    VTI.pi(e) = CSng(LoadNum(xData.GetAttributeValue(e)))
                Next

        End Select

        'inizio calcolo pressione interna con VTI
        If VTI.tipoCalcoloUmiditaInterna <= 4 Then

            ' Only codes up to 4 reach this call. For larger codes, VTI.pi keeps the values read
            ' from the XML.
            Call CalcoloPInt(VTI)
        End If

        ' The month is the two characters after the first "/". For example, "15/10" gives Mid from
        ' position 4, which is "10", so 10. If there is no "/", InStr returns 0 and the first two
        ' characters are taken.
        VTI.MeseAccensione = CInt(Mid$(mCalcolo.DClimatici.accensione, InStr(1, mCalcolo.DClimatici.accensione, "/") + 1, 2))
        VTI.MeseSpegnimento = CInt(Mid$(mCalcolo.DClimatici.spegnimento, InStr(1, mCalcolo.DClimatici.spegnimento, "/") + 1, 2))
        ' The resistance is rounded to three decimals before the check, so 0.12345 becomes 0.123.
        ' Math.Round uses banker's rounding at exact midpoints.
        resistenza = Math.Round(resistenza, 3)
        ' This call needs the fully prepared VTI: boundary arrays, internal pressure and heating
        ' months. The sVerifica, VTIOutSup and fRsi values written below are the ones this call
        ' leaves.
        Call CalcolaVerificaTermoigrometrica(resistenza, VTI, iTipoComponente, sVerifica, VTIOutSup, fRsi)


        'verifica superficiale esterna
        xDatiE = xDC.FindChild("Condensa_Superficiale")

        ' A light structure gives a single result set at index 0, written as element contents,
        ' with no critical month. Other components write twelve attributes per quantity, named by
        ' month.
        If VTI.blnStrutturaLeggera Then
            xDatiE.UpdateChildContent("Temperatura_Esterna", ReplaceComma(CStr(Math.Round(VTIOutSup.Te(0), 2))))
            xDatiE.UpdateChildContent("Pressione_Esterna", ReplaceComma(CStr(Math.Round(VTIOutSup.pe(0), 0))))
            xDatiE.UpdateChildContent("Delta_P", ReplaceComma(CStr(Math.Round(VTIOutSup.dp(0), 0))))
            xDatiE.UpdateChildContent("Pressione_Interna", ReplaceComma(CStr(Math.Round(VTIOutSup.pi(0), 0))))
            xDatiE.UpdateChildContent("Pressione_Saturazione", ReplaceComma(CStr(Math.Round(VTIOutSup.Psattsi(0), 0))))
            xDatiE.UpdateChildContent("TsiMin", ReplaceComma(CStr(Math.Round(VTIOutSup.tsimin(0), 2))))
            xDatiE.UpdateChildContent("Temperatura_Interna", ReplaceComma(CStr(Math.Round(VTIOutSup.TI(0), 2))))
            xDatiE.UpdateChildContent("fRsi", ReplaceComma(CStr(Math.Round(VTIOutSup.Frsi(0), 3))))
            ' Tsi is recomputed from the fRsi returned by the check. For example, fRsi 0.8 with TI
            ' 20 and Te 0 gives 0.8 × 20 + 0 = 16.
            VTIOutSup.Tsi(0) = fRsi * (VTIOutSup.TI(0) - VTIOutSup.Te(0)) + VTIOutSup.Te(0)
            xDatiE.UpdateChildContent("Tsi", ReplaceComma(CStr(Math.Round(VTIOutSup.Tsi(0), 2))))
            sCritico = " - "
        Else

            ' CStr formats numbers with the current culture before ReplaceComma is applied.
            ' Pressures are written as whole numbers, temperatures with 2 decimals and fRsi with
            ' 3.
            xRamo = xDatiE.FindChild("Delta_P")
            For e = 0 To 11
                xRamo.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.dp(e), 0))))
            Next
            xRamo = xDatiE.FindChild("Pressione_Saturazione")
            For e = 0 To 11
                xRamo.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.Psattsi(e), 0))))
            Next
            xRamo = xDatiE.FindChild("TsiMin")
            For e = 0 To 11
                xRamo.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.tsimin(e), 2))))
            Next
            xRamo = xDatiE.FindChild("fRsi")
            For e = 0 To 11
                xRamo.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.Frsi(e), 3))))
            Next
            xRamo = xDatiE.FindChild("Tsi")
            For e = 0 To 11
                VTIOutSup.Tsi(e) = fRsi * (VTIOutSup.TI(e) - VTIOutSup.Te(e)) + VTIOutSup.Te(e)
                xRamo.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.Tsi(e), 2))))
            Next
            ' MeseCritico is zero-based while MeseDesc is one-based, hence the +1.
            sCritico = MeseDesc(VTIOutSup.MeseCritico + 1)
        End If

        xRamo = xDatiE.FindChild("Esito")
        xRamo.UpdateChildContent("Mese_Critico", sCritico)
        xRamo.UpdateChildContent("fRsi_Max", ReplaceComma(CStr(VTIOutSup.fRsiMax)))
        xRamo.UpdateChildContent("fRsi", ReplaceComma(CStr(fRsi)))
        ' The comparison is strict, so a component whose fRsi equals fRsiMax is reported as
        ' subject to surface condensation. For example, 0.85 against 0.80 is not subject to it.
        If fRsi > VTIOutSup.fRsiMax Then
            sDescrizioneMessaggio = "Il componente non è soggetto a fenomeni di condensa superficiale."
        Else
            sDescrizioneMessaggio = "Il componente è soggetto a fenomeni di condensa superficiale."
        End If
        xRamo.UpdateChildContent("Descrizione", sDescrizioneMessaggio)
        ' The surface verdict is the sVerifica text produced by the check.
        xRamo.UpdateChildContent("Verifica", sVerifica)

        'verifica condensa interstiziale
        If iTipoComponente <> 1 AndAlso Not VTI.blnStrutturaLeggera Then 'se non contatto col terreno o componente simmetrico

            Dim VTIUT As New UNI13788
            Dim VTIUTOutCond As VTIInterstizialeOut
            ' The interstitial results are written only if x is non-empty, Interstiziale returns
            ' True and at least one layer is reported. If any of these fails,
            ' Condensa_Interstiziale is left as it was.
            If x.Count > 0 Then
                If VTIUT.Interstiziale(VTI, x, VTIUTOutCond) Then
                    If VTIUTOutCond.nStrati > 0 Then
                        Dim aT(0 To VTIUTOutCond.nStrati) As Single
                        Dim aPv(0 To VTIUTOutCond.nStrati) As Single
                        Dim aSat(0 To VTIUTOutCond.nStrati) As Single
                        Dim sgc(0 To VTIUTOutCond.nStrati) As String
                        Dim bgc(0 To VTIUTOutCond.nStrati) As String
                        Dim bCondensazione(0 To VTIUTOutCond.nStrati) As String
                        For e = 0 To 11
                            Call SPLITStr(VTIUTOutCond.Temp(e), aT, "|")
                            Call SPLITStr(VTIUTOutCond.pv(e), aPv, "|")
                            Call SPLITStr(VTIUTOutCond.ps(e), aSat, "|")
                            sgc = Split(VTIUTOutCond.GC(e), "|")
                            bgc = Split(VTIUTOutCond.Ma(e), "|")
                            bCondensazione = Split(VTIUTOutCond.condensa(e), "|")
                            For i = 1 To VTIUTOutCond.nStrati - 1
                            Next
                        Next


                        'inizio scrittura dati 


                        xData = xDC.FindChild("Condensa_Interstiziale")
                        ' If the result section is absent, no interstitial values or verdict are
                        ' written.
                        If Not xData Is Nothing Then


                            ' The external row takes Te and pe from the surface-check output.
                            ' Every other value comes from si at a fixed index: 0 for the external
                            ' side and external surface, 1 upward for interfaces, nStrati - 1 for
                            ' the internal surface and nStrati for the interior.
                            xValori = xData.FindChild("Esterno|Temperatura")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.Te(e), 2))))
                            Next
                            xValori = xData.FindChild("Esterno|Pressione_Vapore")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(VTIOutSup.pe(e), 0))))
                            Next
                            xValori = xData.FindChild("Esterno|Pressione_Saturazione")
                            For e = 0 To 11
                                ' The external saturation pressure reuses si(0).Psat, the same
                                ' value written for the external surface below.
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).Psat(e), 0))))
                            Next

                            xValori = xData.FindChild("Superficie_Esterna|Temperatura")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).Temp(e), 2))))
                            Next
                            xValori = xData.FindChild("Superficie_Esterna|Pressione_Vapore")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).pv(e), 0))))
                            Next
                            xValori = xData.FindChild("Superficie_Esterna|Pressione_Saturazione")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).Psat(e), 0))))
                            Next
                            xValori = xData.FindChild("Superficie_Esterna|Gc")
                            For e = 0 To 11
                                ' Gc and Ma are kept to 5 decimals because they are small mass
                                ' quantities. Temperatures are kept to 2 decimals and pressures to
                                ' none.
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).GC(e), 5))))
                            Next
                            xValori = xData.FindChild("Superficie_Esterna|Condensa")
                            For e = 0 To 11
                                ' IIf yields the literal strings "True" and "False", unaffected by
                                ' culture formatting.
                                xValori.UpdateAttribute(MeseDesc(e + 1), IIf(si(0).bCondensazione(e), "True", "False"))
                            Next
                            xValori = xData.FindChild("Superficie_Esterna|Ma")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(0).Ma(e), 5))))
                            Next
                            ' The nth Interfaccia sibling receives si index n, starting at 1. The
                            ' number and order of interface nodes in the XML therefore decide
                            ' which indices are read; three nodes read indices 1, 2 and 3.
                            xRamo = xData.FindChild("Interfacce|Interfaccia")
                            i = 1
                            Do While Not xRamo Is Nothing
                                xValori = xRamo.FindChild("Temperatura")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(i).Temp(e), 2))))
                                Next
                                xValori = xRamo.FindChild("Pressione_Vapore")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(i).pv(e), 0))))
                                Next
                                xValori = xRamo.FindChild("Pressione_Saturazione")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(i).Psat(e), 0))))
                                Next
                                xValori = xRamo.FindChild("Gc")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(i).GC(e), 5))))
                                Next
                                xValori = xRamo.FindChild("Condensa")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), IIf(si(i).bCondensazione(e), "True", "False"))
                                Next
                                xValori = xRamo.FindChild("Ma")
                                For e = 0 To 11
                                    xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(i).Ma(e), 5))))
                                Next
                                ' The loop ends at the last sibling, or does not start if no
                                ' Interfaccia node exists.
                                If xRamo.NextSibling Is Nothing Then Exit Do
                                xRamo = xRamo.NextSibling
                                i += 1
                            Loop
                            ' For example, nStrati 4 writes the internal surface from index 3 and
                            ' the interior from index 4.
                            xValori = xData.FindChild("Superficie_Interna|Temperatura")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati - 1).Temp(e), 2))))
                            Next
                            xValori = xData.FindChild("Superficie_Interna|Pressione_Vapore")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati - 1).pv(e), 0))))
                            Next
                            xValori = xData.FindChild("Superficie_Interna|Pressione_Saturazione")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati - 1).Psat(e), 0))))
                            Next
                            xValori = xData.FindChild("Superficie_Interna|Gc")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati - 1).GC(e), 5))))
                            Next
                            xValori = xData.FindChild("Superficie_Interna|Condensa")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), IIf(si(VTIUTOutCond.nStrati - 1).bCondensazione(e), "True", "False"))

                            Next
                            xValori = xData.FindChild("Superficie_Interna|Ma")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati - 1).Ma(e), 5))))
                            Next

                            xValori = xData.FindChild("Interno|Temperatura")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati).Temp(e), 2))))
                            Next
                            xValori = xData.FindChild("Interno|Pressione_Vapore")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati).pv(e), 0))))
                            Next
                            xValori = xData.FindChild("Interno|Pressione_Saturazione")
                            For e = 0 To 11
                                xValori.UpdateAttribute(MeseDesc(e + 1), ReplaceComma(CStr(Math.Round(si(VTIUTOutCond.nStrati).Psat(e), 0))))
                            Next


                            'end scrittura dati
                            Dim sMsgEle As String = ""
                            Dim sLista As String = ""
                            Dim sChecklist As Object
                            Dim sMsgCondensaIntertiziale As String
                            Dim sVerificaInterstiziale As String

                            ' RisultatoVerifica 1 means no condensation and 2 means condensation
                            ' that fully evaporates; both are "Positiva". 3 means condensation
                            ' that does not fully evaporate, which is "Negativa".
                            Select Case VTIUTOutCond.RisultatoVerifica
                                Case 1
                                    sVerificaInterstiziale = "Positiva"
                                    sDescrizioneMessaggio = "Non si verifica condensazione in nessuna interfaccia per nessun mese.<LineBreak/>La struttura non è soggetta a fenomeni di condensa interstiziale."
                                    sMsgCondensaIntertiziale = "Non si verifica condensazione in nessuna interfaccia per nessun mese.<br>La struttura non è soggetta a fenomeni di condensa interstiziale."

                                Case 2
                                    sVerificaInterstiziale = "Positiva"
                                    sMsgCondensaIntertiziale = "La condensazione avviene in una o più interfacce ma, per ogni interfaccia coinvolta, si prevede che tutta l'acqua condensata evapori nei mesi estivi."
                                    sMsgCondensaIntertiziale = sMsgCondensaIntertiziale & "<br>Massima quantità di condensazione che si verifica in ogni interfaccia (" & MeseDesc(VTIUTOutCond.MeseCondensaMax) & "):"
                                    sDescrizioneMessaggio = "La condensazione avviene in una o più interfacce ma, per ogni interfaccia coinvolta, si prevede che tutta l'acqua condensata evapori nei mesi estivi."
                                    sDescrizioneMessaggio = sDescrizioneMessaggio & "<LineBreak/><LineBreak/>Massima quantità di condensazione che si verifica in ogni interfaccia <Bold>(" & MeseDesc(VTIUTOutCond.MeseCondensaMax) & ")</Bold>:"
                                    ' SituazioneCondensa holds CrLf-separated lines of
                                    ' tab-separated fields: interface number, a value shown in
                                    ' parentheses, and the condensate in kg/m². The loop stops at
                                    ' UBound - 1, so the piece after the last CrLf is never read.
                                    ' Every line, including the last, is therefore expected to end
                                    ' with CrLf.
                                    sChecklist = Split(VTIUTOutCond.SituazioneCondensa, vbCrLf)
                                    For e = LBound(sChecklist) To UBound(sChecklist) - 1
                                        Dim sValoriMsg As Object = Split(sChecklist(e), vbTab)
                                        ' Each list item ends with the "?mci?" marker that splits
                                        ' the list again further down. In this case the quantity
                                        ' is copied as text, unrounded.
                                        sLista = sLista & "Interfaccia " & sValoriMsg(0) & " (" & sValoriMsg(1) & "): " & sValoriMsg(2) & " kg/m²" & "?mci?"
                                        sMsgEle = sMsgEle & "<TextBlock Margin='5' TextWrapping='Wrap'><Bold>- Interfaccia " & sValoriMsg(0) & " </Bold> (" & sValoriMsg(1) & "): " & "<Bold>" & sValoriMsg(2) & " </Bold> kg/m²" & "</TextBlock>"
                                    Next

                                Case 3
                                    sVerificaInterstiziale = "Negativa"
                                    sDescrizioneMessaggio = "La condensazione avviene in una o più interfacce e non evapora completamente nei mesi estivi."
                                    sMsgCondensaIntertiziale = sDescrizioneMessaggio
                                    'condensa intertiziale

                                    sChecklist = Split(VTIUTOutCond.SituazioneCondensa, vbCrLf)
                                    sLista = ""
                                    sMsgEle = ""
                                    For e = 0 To UBound(sChecklist) - 1
                                        Dim sValoriMsg As Object = Split(sChecklist(e), vbTab)
                                        ' Unlike case 2, the quantity is parsed and rounded to 5
                                        ' decimals before listing.
                                        sLista = sLista & "Interfaccia " & sValoriMsg(0) & " (" & sValoriMsg(1) & "): " & Math.Round(LoadNum(sValoriMsg(2)), 5) & " kg/m²" & "?mci?"
                                        sMsgEle = sMsgEle & "<TextBlock Margin='5' TextWrapping='Wrap'><Bold>Interfaccia " & sValoriMsg(0) & " </Bold> (" & sValoriMsg(1) & "): " & "<Bold>" & sValoriMsg(2) & " </Bold> kg/m²" & "</TextBlock>"
                                    Next
                            End Select

                            xRamo = xData.FindChild("Esito")
                            ' Descrizione receives the variant that uses "<br>" line breaks.
                            xRamo.UpdateChildContent("Descrizione", sMsgCondensaIntertiziale)
                            xValori = xRamo.FindChild("Elenco_Interfacce")
                            ' The previous interface list is removed first, so rerunning the check
                            ' replaces it rather than adding a second one.
                            If Not xValori Is Nothing Then xValori.RemoveFromTree()
                            Dim xEle As New Chilkat.Xml
                            ' Each item ends with the marker, so the last split piece is always
                            ' empty. Two items "A?mci?B?mci?" split into A, B and "", giving
                            ' UBound 2 and writing A and B. An empty sLista gives UBound 0, so no
                            ' list node is added.
                            Dim mParti() As String = Split(sLista, "?mci?")
                            If UBound(mParti) > 0 Then
                                For e = 0 To UBound(mParti) - 1
                                    xEle.NewChild("Lista", mParti(e))
                                Next
                                xEle.Tag = "Elenco_Interfacce"
                                ' The new list is placed directly after Descrizione, at the
                                ' position TagIndex reports for it.
                                xRamo.InsertChildTreeAfter(xRamo.TagIndex("Descrizione"), xEle)
                            End If
                            ' The interstitial verdict is written last, after the description and
                            ' the interface list.
                            xRamo.UpdateChildContent("Verifica", sVerificaInterstiziale)

                        End If
                    End If
                End If
            End If
        End If

    End Sub


End Module
