' Computes, month by month, how the heating and hot-water demand of a zone or of the whole
' building is met by the generators listed under a generation-system XML node.
' calcoloGruppoTermicoDM90 first splits the demand between the two services, then walks the
' generator children in document order. Each solar thermal unit goes through gSolareTermicoDM90,
' which subtracts its yield from the shared QgnOutH and QgnOutW arrays, so later generators see
' only the residual. Results go into DatiC, under ZoneT(sguid) when the object is "Zona" or
' otherwise into the building-level IRisc, IACS and IEnel records. Option Compare Text makes the
' "Zona" and "Aria" tests case-insensitive.
Option Compare Text

Imports Chilkat
Imports IXDEZA.mCalcolo
Imports IXDEZA.mCalcoloApe
Imports IXDEZA.mCalcolo_funzioni
Imports IXDEZA.mConstant
Imports IXDEZA.mFunctionXml
Imports IXDEZA.mGeneratori
Imports IXDEZA.mGlobalFunctions

Partial Module mDML90


    ''' <summary>
    ''' QgnOutH and QgnOutW are monthly demands (index 0 to 11) for heating and hot water. They are
    ''' read, reduced in place by solar units, clamped at zero and left holding the residual after
    ''' the last generator. pOggetto selects zone or building storage, and sguid is the zone key.
    ''' </summary>
    Private Sub calcoloGruppoTermicoDM90(pxml As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef xmlSistemaGenerazione As Chilkat.Xml, pOggetto As String, sguid As String)
        Dim xmlGen1 As Chilkat.Xml
        Dim xmlG As Chilkat.Xml
        Dim CodUtilizzo As Integer
        Dim CodTipo As Integer
        Dim CodTipoS As Integer
        Dim SuddivisionePer As Integer
        ' Monthly shares of demand attributed to heating (PNGen) and hot water (PWGen). They are
        ' filled by wRapportoFabbisogno and also handed to each solar generator for its own split.
        Dim PNGen(11) As Single
        Dim PWGen(11) As Single
        Dim Qcg(11) As Double
        Dim QuotaEnergiaUtile As Double
        Dim fabbProvv(11) As Double
        Dim QAuxH(11) As Double
        Dim QAuxW(11) As Double
        Dim SaltaRendimentoGeneratore As Boolean
        Dim PnTotale As Double
        Dim Potenza As Double
        Dim Qelcgren(11) As Double
        Dim QelPv(11) As Double
        xmlG = xmlSistemaGenerazione
        SaltaRendimentoGeneratore = False
        ' The split is computed once, from the demand before any generator runs, so every
        ' generator uses the same ratios even though QgnOutH and QgnOutW change inside the loop.
        wRapportoFabbisogno(QgnOutH, QgnOutW, PNGen, PWGen, 3)
        If pOggetto = "Zona" Then
            For idx = 0 To 11
                DatiC.ZoneT(sguid).FabbRisc.Ph(idx) = PNGen(idx)
                DatiC.ZoneT(sguid).FabbACS.Pw(idx) = PWGen(idx)
            Next
        Else
            For idx = 0 To 11
                DatiC.IRisc.Ph(idx) = PNGen(idx)
                DatiC.IACS.Pw(idx) = PWGen(idx)
            Next
        End If
        ' PnTotale sums nominal power over the generators; whether a unit contributes depends on
        ' its type and utilisation codes below.
        PnTotale = 0
        xmlGen1 = xmlG.FirstChild()
        ' Generators are processed strictly in document order. Because the demand arrays are
        ' shared and reduced in place, putting a solar thermal unit before or after another
        ' generator changes what each one covers.
        Do Until xmlGen1 Is Nothing
            ' Reset for every generator so that a skip decided for one unit does not carry over to
            ' the next.
            SaltaRendimentoGeneratore = False
            CodTipo = LoadNum(XMLValueFromPath(xmlGen1, "Tipo|Codice"))
            CodTipoS = LoadNum(XMLValueFromPath(xmlGen1, "Specifica_Tecnica_Calcolo|Codice"))
            CodUtilizzo = LoadNum(XMLValueFromPath(xmlGen1, "Utilizzo|Codice"))
            Potenza = 0
            ' Type 2 only records the Suddivisione code; with several type 2 units the last one
            ' read wins, and a missing node gives 0. Neither type 1 nor type 2 reaches
            ' rendimentoGeneratoreDM90.
            If CodTipo = 2 Then
                If xmlGen1.FindChild("Suddivisione|Codice") Is Nothing Then
                    SuddivisionePer = 0
                Else
                    SuddivisionePer = LoadNum((xmlGen1.FindChild("Suddivisione|Codice")).Content)
                End If
            ElseIf CodTipo = 1 Then
                gSolareTermicoDM90(xmlGen1, QgnOutH, QgnOutW, PNGen, PWGen, pOggetto, sguid)
            Else
                ' Potenza is read from a path chosen by type and Specifica_Tecnica_Calcolo code.
                ' It is added to PnTotale for utilisation 2, 3 or 4, only for 2 or 3 with type 6,
                ' and unconditionally with type 8. Paths read through FindChild(...).Content must
                ' exist, otherwise the access hits a Nothing node.
                Select Case CodTipo
                    Case 3
                        Select Case CodTipoS
                            Case 1
                                Potenza = LoadNum((xmlGen1.FindChild("Generatore|Potenza_Termica_Utile")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                                QuotaEnergiaUtile = LoadNum((xmlGen1.FindChild("Generatore|Quota_Energia_Utile")).Content) / 100
                                ' A type 3, spec 1 unit with utilisation 2 whose heat carrier is
                                ' air takes the biomass-air route instead of the generic
                                ' efficiency step. fabbProvv is passed to both calls, in this
                                ' order.
                                If CodUtilizzo = 2 And (xmlGen1.FindChild("Dati_Generali|Fluido_Termovettore")).Content = "Aria" Then
                                    SaltaRendimentoGeneratore = True
                                    CalcoloSottosistemiBiomassaAria(pxml, fabbProvv, True, pOggetto, sguid)
                                    gPrecalcolatoBiomassa(xmlGen1, fabbProvv, QgnOutW, QAuxH, QAuxW, pOggetto, True, sguid)
                                End If
                            Case 2
                                Potenza = LoadNum((xmlGen1.FindChild("Potenza_Termica_Utile")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                            Case 3
                                Potenza = LoadNum((xmlGen1.FindChild("Potenza_Termica_Focolare")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                        End Select
                    Case 4
                        If CodTipoS = 1 Then
                            Potenza = LoadNum(XMLValueFromPath(xmlGen1, "Riscaldamento|Potenza_Termica_Utile"))
                            If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                PnTotale += Potenza
                            End If
                        End If
                    Case 5
                        Potenza = LoadNum(XMLValueFromPath(xmlGen1, "Dati_Sottostazione|Potenza_Nominale"))
                        If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                            PnTotale += Potenza
                        End If
                    Case 6
                        Potenza = LoadNum(XMLValueFromPath(xmlGen1, "Potenza_Termica_Nominale"))
                        If CodUtilizzo = 2 Or CodUtilizzo = 3 Then
                            PnTotale += Potenza
                        End If
                    Case 7
                        Select Case CodTipoS
                            Case 1
                                Potenza = LoadNum((xmlGen1.FindChild("Dati_Generali|Potenza_Termica_Utile")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                            Case 2
                                Potenza = LoadNum((xmlGen1.FindChild("Potenza_Termica_Utile")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                            Case 3
                                Potenza = LoadNum((xmlGen1.FindChild("Potenza_Termica_Focolare")).Content)
                                If CodUtilizzo = 2 Or CodUtilizzo = 3 Or CodUtilizzo = 4 Then
                                    PnTotale += Potenza
                                End If
                        End Select
                    Case 8
                        Potenza = LoadNum(XMLValueFromPath(xmlGen1, "Potenza_Termica_Nominale"))
                        PnTotale += Potenza
                    ' Type 9 does nothing here. Type 11 is handled by gCaldaiaElettrica; both also
                    ' bypass the generic efficiency step.
                    Case 9
                        SaltaRendimentoGeneratore = True
                    Case 11
                        SaltaRendimentoGeneratore = True
                        gCaldaiaElettrica(xmlGen1, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                End Select
                ' Every other type, including codes with no Case above, goes through
                ' rendimentoGeneratoreDM90 with the current demand arrays and Qcg.
                If SaltaRendimentoGeneratore = False Then
                    rendimentoGeneratoreDM90(CodTipo, xmlGen1, QgnOutH, QgnOutW, Qcg, pOggetto, sguid)
                End If
            End If
            ' Negative residuals are clamped after each generator, so a unit that over-covers a
            ' month leaves exactly zero for the following ones.
            For idx = 0 To 11
                If QgnOutW(idx) < 0 Then QgnOutW(idx) = 0
                If QgnOutH(idx) < 0 Then QgnOutH(idx) = 0
            Next
            ' Qgnout_Next is overwritten on every iteration, so after the loop it holds the demand
            ' left by the last generator.
            For idx = 0 To 11
                If pOggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Qgnout_Next(idx) = QgnOutH(idx)
                    DatiC.ZoneT(sguid).FabbACS.gt.Qgnout_Next(idx) = QgnOutW(idx)
                Else
                    DatiC.IRisc.gt.Qgnout_Next(idx) = QgnOutH(idx)
                    DatiC.IACS.gt.Qgnout_Next(idx) = QgnOutW(idx)
                End If
            Next
            ' Chilkat's NextSibling2 moves xmlGen1 itself to the next sibling and returns false at
            ' the end. That false is turned into Nothing to stop the loop.
            If xmlGen1.NextSibling2() = 0 Then
                xmlGen1 = Nothing
            End If
        Loop
        ' PnTotale is stored only under the hot-water record. The Enel record gets the subdivision
        ' code and the monthly arrays, with Qcg as it stands after the rendimentoGeneratoreDM90
        ' calls.
        If pOggetto = "Zona" Then
            DatiC.ZoneT(sguid).FabbACS.gt.PotenzaNominale = PnTotale
            DatiC.ZoneT(sguid).Enel.suddivisionePer = SuddivisionePer
            DatiC.ZoneT(sguid).Enel.QelPv = QelPv
            DatiC.ZoneT(sguid).Enel.Qelcg = Qcg
            DatiC.ZoneT(sguid).Enel.Qelcgren = Qelcgren
        Else
            DatiC.IACS.gt.PotenzaNominale = PnTotale
            DatiC.IEnel.suddivisionePer = SuddivisionePer
            DatiC.IEnel.QelPv = QelPv
            DatiC.IEnel.Qelcg = Qcg
            DatiC.IEnel.Qelcgren = Qelcgren
        End If


    End Sub

    ''' <summary>
    ''' Returns True when it finishes. Its real effects are the Sottosistema records it registers
    ''' and the reduced QgnOutH/QgnOutW arrays. pPh and pPw are the caller's monthly split, used
    ''' only for combined utilisation.
    ''' </summary>
    Private Function gSolareTermicoDM90(xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, pPh() As Single, pPw() As Single, poggetto As String, sguid As String) As Boolean
        Dim Ph(11) As Double 'solo solar.termico
        Dim Pw(11) As Double 'solo solar.termico
        Dim QsolOutH(11) As Double 'solo solar.termico Qsol
        Dim QsolOutw(11) As Double 'solo solar.termico Qsol
        Dim QsolAuxH(11) As Double 'solo solar.termico Qaux
        Dim QsolAuxW(11) As Double 'solo solar.termico Qaux
        Dim Qaux(11) As Double
        Dim QauxH(11) As Double
        Dim QsolstlsH(11) As Double 'qsolstls
        Dim QsolstlsW(11) As Double 'qsolstls
        Dim QbustlsH(11) As Double
        Dim QbustlsW(11) As Double
        Dim QBuDisLsH(11) As Double
        Dim QsolSysH(11) As Double
        Dim QsolSysW(11) As Double
        Dim rendimento_generazione As Single
        Dim xGen As Chilkat.Xml
        Dim guid As String
        Dim gen1 As Sottosistema
        Dim gen2 As Sottosistema
        Dim Descrizione As String
        Dim i As Integer
        Dim CodUtilizzo As Integer
        Dim HdH() As Double
        Dim Hbh() As Double
        Dim PCI As Double
        Dim fCO2 As Double
        Dim fpren As Double
        Dim fpnren As Double
        Dim Inclinazione As Double
        Dim Supcesp As Double
        Dim AzimutRadX As Double
        Dim Riflettanza() As Double
        Dim NomeVETTORE As String
        Dim xn As Chilkat.Xml
        Dim Q1gneffH(11) As Double
        Dim Q1gneffW(11) As Double
        Dim Qgnin(11) As Double
        Dim Qgnot() As Double
        Dim Latitudine As Double


        ' On first use the generator gets a guid attribute written back into the XML, so later
        ' runs register it under the same key in the Gen collections.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            guid = getGUID()
            xmlG.AddAttribute("guid", guid)
        Else
            guid = xmlG.GetAttrValue("guid")
        End If
        ' gen1 describes the heating side and gen2 the hot-water side of the same collector field.
        ' They share descriptive data and energy-carrier factors.
        gen1 = New Sottosistema
        gen2 = New Sottosistema
        If xmlG.FindChild("Descrizione") IsNot Nothing Then Descrizione = xmlG.FindChild("Descrizione").Content Else Descrizione = "Generatore di calore"
        gen1.Descrizione = Descrizione
        gen2.Descrizione = Descrizione
        gen1.TipoCod = XMLValueFromPath(xmlG, "Tipo|Codice")
        gen1.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gen1.UtilizzoCod = XMLValueFromPath(xmlG, "Utilizzo|Codice")
        gen1.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gen2.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        gen2.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gen2.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        gen2.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gen2.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        ' The search returns the archive child id192 whose content is "9", and GetParent steps up
        ' to its entry. The factors are copied into both records, with PC_I multiplied by 1000.
        xGen = xmlVettoriEnergeticiArchivio.SearchForContent(xmlVettoriEnergeticiArchivio, "id192", "9").GetParent
        If Not xGen Is Nothing Then
            gen1.Vett.TipoCombCod = -1
            gen1.Vett.TipoCombDescr = "Solare termico"
            gen1.Vett.TipoCombId192 = xGen.FindChild("id192").Content
            gen1.Vett.fpnren = LoadNum(xGen.FindChild("FPNREN").Content)
            gen1.Vett.fpren = LoadNum(xGen.FindChild("FPREN").Content)
            gen1.Vett.fCo2 = LoadNum(xGen.FindChild("FECO2").Content)
            gen1.Vett.Umisura = xGen.FindChild("UM").Content
            gen1.Vett.PCI = LoadNum(xGen.FindChild("PC_I").Content) * 1000
            gen2.Vett.TipoCombCod = -1
            gen2.Vett.TipoCombDescr = "Solare termico"
            gen2.Vett.TipoCombId192 = xGen.FindChild("id192").Content
            gen2.Vett.fpnren = LoadNum(xGen.FindChild("FPNREN").Content)
            gen2.Vett.fpren = LoadNum(xGen.FindChild("FPREN").Content)
            gen2.Vett.fCo2 = LoadNum(xGen.FindChild("FECO2").Content)
            gen2.Vett.Umisura = xGen.FindChild("UM").Content
            gen2.Vett.PCI = LoadNum(xGen.FindChild("PC_I").Content) * 1000
        End If
        CodUtilizzo = LoadNum(xmlG.FindChild("Utilizzo|Codice").Content)
        fpnren = gen1.Vett.fpnren
        fpren = gen1.Vett.fpren
        fCO2 = gen1.Vett.fCo2
        PCI = gen1.Vett.PCI
        NomeVETTORE = gen1.Vett.TipoCombId192
        'FONDAMENTALE se usato da generatore sostituito da solare termico
        For k = 0 To 11
            ' Utilisation 1 sends all collector output to hot water and 2 sends it all to heating.
            ' Any other code uses the caller's split; for example pPh 0.7 and pPw 0.3 give 70% of
            ' the yield to heating.
            Select Case LoadNum(xmlG.FindChild("Utilizzo|Codice").Content)
                Case 1 'solo acs
                    Ph(k) = 0
                    Pw(k) = 1
                Case 2 'solo risc
                    Ph(k) = 1
                    Pw(k) = 0
                Case Else 'risc+acs
                    Ph(k) = pPh(k)
                    Pw(k) = pPw(k)
            End Select
        Next

        ' The single efficiency under Rendimento|Riscaldamento is applied to both services.
        rendimento_generazione = LoadNum(xmlG.FindChild("Rendimento|Riscaldamento").Content)
        QsolstlsW = Nothing
        QbustlsW = Nothing
        QBuDisLsH = Nothing
        QsolAuxH = Nothing
        QsolAuxW = Nothing
        QsolstlsW = New Double(11) {}
        QbustlsW = New Double(11) {}
        QBuDisLsH = New Double(11) {}
        QsolAuxH = New Double(11) {}
        QsolAuxW = New Double(11) {}
        HdH = New Double(11) {}
        Hbh = New Double(11) {}
        Riflettanza = New Double(11) {}
        Qgnot = New Double(11) {}
        Latitudine = mCalcolo.DClimatici.platitudine
        For i = 0 To 11
            HdH(i) = mCalcolo.DClimatici.HdH(i)
            Hbh(i) = mCalcolo.DClimatici.Hbh(i)
        Next
        Supcesp = 0
        Inclinazione = 0
        AzimutRadX = 0
        ' If Dati_Collettore is missing, area, tilt and azimuth stay 0 and only a message is
        ' posted. With Supcesp at 0 the monthly yield is 0, so the demand passes through
        ' unchanged.
        xn = xmlG.FindChild("Dati_Collettore")
        If Not xn Is Nothing Then
            Supcesp = LoadNum(xn.FindChild("Superficie").Content)
            Inclinazione = LoadNum(xn.FindChild("Inclinazione").Content)
            AzimutRadX = LoadNum(xn.FindChild("Azimut").Content)    '(pag 158 def.az.radx-senso antiorario)
        Else
            cNuovoMessaggio(0, "Generatore solare termico: " & Descrizione & " non correttamente definito!")
        End If
        Riflettanza = Nothing : Riflettanza = New Double(11) {}
        ' Monthly reflectance is read from attributes named by gMonthDesc(k). Without Y or its
        ' Riflettanza|Valore node, every month stays 0.
        xn = xmlG.FindChild("Y")
        If Not xn Is Nothing Then
            xn = xmlG.FindChild("Y|Riflettanza|Valore")
            If Not xn Is Nothing Then
                For k = 0 To 11
                    Riflettanza(k) = LoadNum(xn.GetAttrValue(gMonthDesc(k)))
                Next
            End If
        End If
        For k = 0 To 11
            ' The wIrradianza value is multiplied by GGMese(k), divided by 3.6, multiplied by the
            ' collector area and then by 1000. For example, 10 with GGMese 31 gives 310/3.6 =
            ' 86.11, times 4 m2 = 344.44, times 1000 = 344444. With efficiency 0.4 and Ph 0.7,
            ' QsolOutH = round(96444.4) = 96444.
            Dim wI_KWh As Double = wIrradianza(xmlG.FindChild("Y"), k, HdH(k), Hbh(k), AzimutRadX, Latitudine, Riflettanza(k), Inclinazione)
            wI_KWh = wI_KWh * GGMese(k) / 3.6 'MJ/m2 --> KWh/m2
            wI_KWh = wI_KWh * Supcesp
            wI_KWh = wI_KWh * 1000
            QsolOutH(k) = Math.Round(wI_KWh * rendimento_generazione * Ph(k), 0)
            Q1gneffH(k) = QsolOutH(k)
            QsolOutw(k) = Math.Round(wI_KWh * rendimento_generazione * Pw(k), 0)
            Q1gneffW(k) = QsolOutw(k)
        Next
        ' QsolSys is the demand left after solar and is never negative; when solar meets or
        ' exceeds demand, the solar output is capped at the demand. QsolAux is then the share
        ' solar actually covers. Demand 100000 with 120000 from solar gives Sys 0, Out 100000, Aux
        ' 100000; demand 100000 with 30000 gives Sys 70000, Aux 30000.
        For k = 0 To 11
            QsolSysH(k) = QgnOutH(k) - QsolOutH(k)
            If QsolSysH(k) < 0 Then QsolSysH(k) = 0
            If QsolSysH(k) = 0 Then QsolOutH(k) = QgnOutH(k)
            QsolSysW(k) = QgnOutW(k) - QsolOutw(k)
            If QsolSysW(k) < 0 Then QsolSysW(k) = 0
            If QsolSysW(k) = 0 Then QsolOutw(k) = QgnOutW(k)
            QsolAuxH(k) = QgnOutH(k) - QsolSysH(k)
            If QsolAuxH(k) < 0 Then QsolAuxH(k) = 0
            QsolAuxW(k) = QgnOutW(k) - QsolSysW(k)
            If QsolAuxW(k) < 0 Then QsolAuxW(k) = 0
        Next
        QsolstlsH = Nothing
        QbustlsH = Nothing
        QsolstlsH = New Double(11) {}
        QbustlsH = New Double(11) {}
        For k = 0 To 11
            ' The split factors are rounded to five decimals only for storage in genST; the yields
            ' above were computed with the unrounded values.
            Ph(k) = Math.Round(Ph(k), 5)
            Pw(k) = Math.Round(Pw(k), 5)
        Next
        ' Solar output is booked as fully renewable, with no emissions on delivered energy.
        ' Auxiliary factors come from the module-level fpaux and kemaux.
        gen1.fpnren = 0
        gen1.fpren = 1
        gen1.fptot = 1
        gen1.kemdel = 0
        gen1.fpaux = fpaux
        gen1.kemaux = kemaux
        gen1.Combustibile_id192 = NomeVETTORE
        gen1.Combustibile_Descrizione = gen1.Vett.TipoCombDescr
        gen1.Combustibile_Unita_Misura = gen1.Vett.Umisura
        Qgnot = Nothing
        Qgnot = New Double(11) {}
        ' Combustibile_Consumo is the heating output divided by 1000 and rounded to three
        ' decimals, undoing the earlier scaling by 1000; for example, 96444 becomes 96.444.
        For k = 0 To 11 : Qgnot(k) = Math.Round((QsolOutH(k) / 1000), 3) : Next
        For k = 0 To 11
            ' Qgnout keeps the demand as seen before solar, Qgnin the residual passed on, and
            ' QPren/QPtot the share covered by solar.
            gen1.Qgnout(k) = QgnOutH(k)
            gen1.Q1gnout(k) = Q1gneffH(k)
            gen1.genST.Ph(k) = Ph(k)
            gen1.genST.QsolOut(k) = QsolOutH(k)
            gen1.genST.QsolAux(k) = 0
            gen1.genST.Qsolstls(k) = 0
            gen1.genST.Qbustls(k) = 0
            gen1.genST.QBuDisLs(k) = 0
            gen1.Qgnin(k) = QsolSysH(k)
            gen1.Qdel(k) = Qgnin(k)
            gen1.QPdel(k) = Qgnin(k)
            gen1.QPren(k) = QsolAuxH(k)
            gen1.QPtot(k) = QsolAuxH(k)
            gen1.CO2emdel(k) = Qgnin(k)
            gen1.Qaux(k) = QauxH(k)
            gen1.CO2emaux(k) = QsolstlsH(k)
            gen1.Combustibile_Consumo(k) = Qgnot(k)
            gen1.Energia_da_rete(k) = Qgnin(k)
        Next

        gen2.fpnren = 0
        gen2.fpren = 1
        gen2.fptot = 1
        gen2.kemdel = 0
        gen2.fpaux = fpaux
        gen2.kemaux = kemaux
        gen2.Combustibile_id192 = NomeVETTORE
        gen2.Combustibile_Descrizione = gen2.Vett.TipoCombDescr
        gen2.Combustibile_Unita_Misura = gen2.Vett.Umisura
        Qgnot = Nothing
        Qgnot = New Double(11) {}
        ' Same division by 1000 for the hot-water output.
        For k = 0 To 11 : Qgnot(k) = Math.Round((QsolOutw(k) / 1000), 3) : Next
        For k = 0 To 11
            gen2.Qgnout(k) = QgnOutW(k)
            gen2.Q1gnout(k) = Q1gneffW(k)
            gen2.genST.Pw(k) = Pw(k)
            gen2.genST.QsolOut(k) = QsolOutw(k)
            gen2.genST.QsolAux(k) = Qaux(k)
            gen2.genST.Qsolstls(k) = QsolstlsW(k)
            gen2.genST.Qbustls(k) = QbustlsW(k)
            gen2.genST.QBuDisLs(k) = QBuDisLsH(k)
            gen2.Qgnin(k) = QsolSysW(k)
            gen2.Qdel(k) = Qgnin(k)
            gen2.QPdel(k) = Qgnin(k)
            gen2.QPren(k) = QsolAuxW(k)
            gen2.QPtot(k) = QsolAuxW(k)
            gen2.CO2emdel(k) = Qgnin(k)
            gen2.Qaux(k) = Qaux(k)
            gen2.CO2emaux(k) = QbustlsH(k)
            gen2.Combustibile_Consumo(k) = Qgnot(k)
            gen2.Energia_da_rete(k) = Qgnin(k)
        Next
        ' The caller's arrays are replaced by the residual; this is how the following generators
        ' in calcoloGruppoTermicoDM90 see demand net of solar.
        For k = 0 To 11
            QgnOutH(k) = QsolSysH(k)
            QgnOutW(k) = QsolSysW(k)
        Next
        ' Only the records for the services actually served are registered, keyed by the generator
        ' guid, in the zone's or the building's collections.
        Select Case CodUtilizzo
            Case 1 'solo acs
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, gen2)
                Else
                    DatiC.IACS.gt.Gen.Add(guid, gen2)
                End If
            Case 2 'solo ris
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, gen1)
                Else
                    DatiC.IRisc.gt.Gen.Add(guid, gen1)
                End If
            Case Else 'risc+acs
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, gen1)
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, gen2)
                Else
                    DatiC.IRisc.gt.Gen.Add(guid, gen1)
                    DatiC.IACS.gt.Gen.Add(guid, gen2)
                End If
        End Select
        gSolareTermicoDM90 = True
    End Function

End Module
