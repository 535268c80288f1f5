' Works out the monthly summer cooling energy chain for each zone and then for the whole building,
' and runs a reference-building recalculation of limit values.
' mainCalcoloFabbisognoRaffrescamentoDM90 fills each zone's cooling record in DatiC from its
' exchange results. It then calls cRendimentoComplessivoRaffrescamento per zone, which turns net
' need into generator output, generator input, primary energy, fuel use and CO2, and adds zone
' outputs into two 12-month totals. Those totals become the building-level need in DatiC.IRaff
' before the same routine runs once more for the building system. CalcoloScalaEpglLIM copies the
' project XML and runs envelope, heating-need and limit steps on the copy, zones before building.
Option Compare Text

Imports System.Math
Imports Chilkat
Imports IXDEZA.mCalcolo

Partial Module mDML90

    ''' <summary>
    ''' Always returns True; results go into DatiC, not the return value. Zones are read as
    ''' consecutive Zona siblings under Zone. The per-zone pass must finish before the building
    ''' pass, because the building need is the sum that the zone calls build.
    ''' </summary>
    Public Function mainCalcoloFabbisognoRaffrescamentoDM90(ByRef pImpianto As Xml) As Boolean
        Dim qh(11) As Double
        Dim obj As Xml
        Dim sGuid As String
        Dim scalcolo As Boolean

        ' Month-indexed totals (index 0 is the first month) filled by the zone calls.
        ' QG_HVAC_limZona gets every zone's contribution; QG_HVAC_lim gets the same except zones
        ' with no Impianto node, so the two can differ.
        Dim QG_HVAC_limZona(11) As Double
        Dim QG_HVAC_lim(11) As Double

        QG_HVAC_limZona = Nothing
        QG_HVAC_lim = Nothing

        ' Setting to Nothing and re-dimensioning gives two zeroed 12-element arrays before any
        ' zone adds to them.
        ReDim QG_HVAC_limZona(11)
        ReDim QG_HVAC_lim(11)

        obj = pImpianto.FindChild("Zone|Zona")
        Do Until obj Is Nothing
            sGuid = obj.GetAttrValue("guid")

            ' Under Option Compare Text the "True" comparisons here and below ignore case, so
            ' "true" also sets the flag; any other text, including an empty value, gives False.
            scalcolo = IIf(XMLValueFromPath(obj, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True", True, False)

            Dim bApeConv As Boolean
            Dim bRaffrImpianto_Autonomo As Boolean

            bRaffrImpianto_Autonomo = IIf(XMLValueFromPath(obj, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Impianto_Autonomo") = "True", True, False)
            bApeConv = IIf(XMLValueFromPath(obj, "Dati_Generali|ApeConvenzionale") = "True", True, False)

            Dim Qmel As Single

            Qmel = LoadNum(XMLValueFromPath(obj, "Dati_Generali|QM_XEl"))

            ' Zone records are keyed by the guid attribute, so two zones sharing a guid write into
            ' the same record.
            DatiC.ZoneT(sGuid).FabbRaff.Guid = sGuid
            DatiC.ZoneT(sGuid).FabbRaff.Id = obj.GetAttrValue("Descrizione")

            DatiC.ZoneT(sGuid).FabbRaff.Impianto_Autonomo = bRaffrImpianto_Autonomo
            DatiC.ZoneT(sGuid).FabbRaff.ApeConvenzionale = bApeConv
            DatiC.ZoneT(sGuid).FabbRaff.Qmel = Qmel

            ' Qc and, for non-autonomous zones only, Qc1 take QIdronico, while Qvmc takes
            ' QAeraulico; the zone call below replaces Qc1 and Qvmc when the zone has an Impianto
            ' node.
            For it As Integer = 0 To 11
                DatiC.ZoneT(sGuid).FabbRaff.Qc(it) = DatiC.ZoneT(sGuid).ScambiC.QIdronico(it)
                If bRaffrImpianto_Autonomo = False Then
                    DatiC.ZoneT(sGuid).FabbRaff.Qc1(it) = DatiC.ZoneT(sGuid).ScambiC.QIdronico(it)
                End If

                DatiC.ZoneT(sGuid).FabbRaff.Qvmc(it) = DatiC.ZoneT(sGuid).ScambiC.QAeraulico(it)
            Next

            ' Both totals go ByRef so the zone call can add its generator output; which zones add
            ' depends on the branch taken inside.
            cRendimentoComplessivoRaffrescamento(obj.FindChild("Impianto"), QG_HVAC_limZona, QG_HVAC_lim, True, sGuid)

            obj = obj.NextSibling()
        Loop

        '    aggiorno Qhzone con input Prestazione per zona
        For it As Integer = 0 To 11
            ' The summed zone outputs become the building need that the final call reads from
            ' IRaff.Qc.
            DatiC.IRaff.Qc(it) = QG_HVAC_limZona(it)
            DatiC.IRaff.Qc1(it) = QG_HVAC_lim(it)
        Next

        ' Building pass: bZona False reads and writes IRaff; with a cooling system present it adds
        ' nothing to the totals.
        cRendimentoComplessivoRaffrescamento(pImpianto.FindChild("Impianto"), QG_HVAC_limZona, QG_HVAC_lim, False, "")

        Return True

    End Function

    ''' <summary>
    ''' Three cases: Impianto with a non-empty Raffrescamento node, Impianto without one, and xmlIn
    ''' Nothing. gtImpianto and gtImpiantoT are caller-owned running totals with at least 12
    ''' elements; sguid is used only when bZona is True.
    ''' </summary>
    Public Sub cRendimentoComplessivoRaffrescamento(ByVal xmlIn As Xml, ByRef gtImpianto() As Double,
                                      ByRef gtImpiantoT() As Double,
                                      ByVal bZona As Boolean, ByVal sguid As String)

        Dim obj As Xml
        Dim obj1 As Xml
        Dim obj3 As Xml
        Dim obj2 As Xml
        Dim dato As Xml

        Dim ore(11) As Double
        Dim rifco As Integer
        Dim np(11) As Integer
        Dim Qc_idr_tot(11) As Double, Qc_tot(11) As Double
        Dim Qc_idr_ut(11) As Double
        Dim Qc_idr_mcr(11) As Double
        Dim Qc_idr_m(11) As Double
        Dim Qc_idr_mecr(11) As Double
        Dim Qcl_ut(11) As Double, Qcl_mcr(11) As Double, Qcl_m(11) As Double, Qcl_mecr(11) As Double, Qcl_tot(11) As Double

        Dim Qvmc_ut(11) As Double, Qvmc_mcr(11) As Double, Qvmc_m(11) As Double, Qvmc_mecr(11) As Double, Qvmc_tot(11) As Double

        Dim EtaC As Single, EtaCl As Single, EtaT As Single
        Dim EtaS As Single
        Dim EtaG_Estivo(11) As Single
        'ausiliario da non passare
        Dim Qgn_out_estivo(11) As Double, Qgn_in_estivo(11) As Double, Qfu_estivo(11) As Double
        Dim Qgn_in_estivo_el(11) As Double
        Dim QfuEl_estivo(11) As Double
        Dim Qfp_out_tot(11) As Double, Qfp_in_tot(11) As Double, Qfex_tot(11) As Double, QfexEl_tot(11) As Double
        Dim fpnren As Single, fpren As Single
        Dim fattoreEmissione As Single, potereCalorifico As Single


        Dim Qrd_out_estivo(11) As Double, Qrd_in_estivo(11) As Double


        '    AUSILIARI GENERATORI
        Dim Qauxgen(11) As Double
        Dim Pgen_aux As Single
        '   distribuzione circolazione
        Dim EtaCs As Single, Pcs As Single, Qaux_cs(11) As Double, Qptot_cs(11) As Double, Qpren_cs(11) As Double
        Dim Qpdel_cs(11) As Double
        '     distribuzione VMC
        Dim EtaVMC As Single, fpVMC As Single
        'Distribuzione
        Dim Qd_cls(11) As Double, EtaD_cls(11) As Single, fp_cls As Single, fp_clv As Single, Qd_clv(11) As Double
        Dim QD_clv_ut(11) As Double, QD_clv_mcr(11) As Double, QD_clv_mecr(11) As Double, QD_clv_m(11) As Double


        'destinato a NREN
        Dim Qpdel(11) As Double, Qpren(11) As Double, Qptot(11) As Double

        Dim vettoreEn As String
        Dim bBoiler As Boolean
        Dim idComb As String

        Dim TempProgettoEstiva As Single
        Dim Qc_idr_tot_limite As Double, Qc_tot_limite As Double

        ' 20190622
        Dim k As Integer
        Dim bImpiantoRaff As Boolean
        Dim obj4 As Xml
        Dim objVettoreLocal As Xml = New Xml()

        If Not xmlIn Is Nothing Then

            '    caso Raffrescamento di riferimento (Energy_Demand_Limit)
            For im As Integer = 0 To 11
                ' Monthly operating hours are the value returned for the 1-based month im+1 times
                ' 24, e.g. 31 gives 744.
                rifco = fGiorniFunzionamentoMeseRaffrescamento(im + 1) * 24

                np(im) = rifco
            Next

            TempProgettoEstiva = DClimatici.temperaturaEsternaProgettoEstiva
            For im As Integer = 0 To 11

                ore(im) = DClimatici.Hor(im)
            Next

            Qc_idr_tot = Nothing
            ReDim Qc_idr_tot(11)

            ' The zone pass reads the zone's own need; the building pass reads IRaff.Qc, which the
            ' caller has filled with the summed zone outputs.
            If bZona = True Then
                For im As Integer = 0 To 11
                    Qc_idr_tot(im) = DatiC.ZoneT(sguid).FabbRaff.Qc(im)
                Next

            Else
                For im As Integer = 0 To 11
                    Qc_idr_tot(im) = DatiC.IRaff.Qc(im)
                Next
            End If

            For im As Integer = 0 To 11
                If bZona = False Then
                    Qvmc_tot(im) = DatiC.IVent.QveC_vmc(im)
                Else
                    Qvmc_tot(im) = DatiC.ZoneT(sguid).FabbVent.QveC_vmc(im) 'calcolo Qd_ve
                End If
            Next

            obj = xmlIn.FindChild("Raffrescamento")

            bImpiantoRaff = False
            ' A Raffrescamento node counts as a system only when it has at least one child; an
            ' empty node takes the no-system path.
            If Not obj Is Nothing Then
                If obj.NumChildren > 0 Then
                    bImpiantoRaff = True
                End If
            End If

            If bImpiantoRaff = False Then
                '    no impianto di climatizzazione
                For im As Integer = 0 To 11
                    ' Without a system the net need passes straight through as generator output
                    ' and is added to both totals whatever bZona or Impianto_Autonomo say;
                    ' generator input, primary energy and CO2 stay zero.
                    Qgn_out_estivo(im) = Qc_idr_tot(im)
                Next

                For im As Integer = 0 To 11
                    gtImpianto(im) = gtImpianto(im) + Qgn_out_estivo(im)
                    gtImpiantoT(im) = gtImpiantoT(im) + Qgn_out_estivo(im)
                Next
            Else
                'con impianto di climatizzazione

                'totale Qc idronico da recuperare dal SISTEMA GENERAZIONE
                EtaC = LoadNum(obj.FindChild("Rendimento_Complessivo|Valore").Content)

                ' Losses follow from EtaC as a net-to-gross ratio: Qc·(1−EtaC)/EtaC rounded to a
                ' whole number, e.g. Qc 900 with EtaC 0.9 gives 100. EtaC at or below 0, or a
                ' month with no positive need, leaves the loss at 0.
                If EtaC > 0 Then
                    For im As Integer = 0 To 11
                        If Qc_idr_tot(im) > 0.0 Then            'calcolo QL_c, recupero da gen
                            Qcl_m(im) = Round(Qc_idr_tot(im) * ((1 - EtaC) / EtaC), 0)
                        End If
                    Next
                End If


                ' Generator output is need plus losses plus ventilation need, e.g. 900+100+50 =
                ' 1050. The generator efficiency comes from one path, so every month gets the same
                ' value.
                For im As Integer = 0 To 11
                    Qc_tot(im) = Qc_idr_tot(im) + Qcl_m(im)
                    Qgn_out_estivo(im) = Qc_tot(im) + Qvmc_tot(im)
                    EtaG_Estivo(im) = LoadNum(XMLValueFromPath(obj, "Generazione|Rendimento|Valore"))
                Next

                '    output Qgn_in_estivo
                Qgn_in_estivo = Nothing
                Qfu_estivo = Nothing
                Qgn_in_estivo_el = Nothing

                ReDim Qgn_in_estivo(11)
                ReDim Qfu_estivo(11)
                ReDim Qgn_in_estivo_el(11)

                obj1 = obj.FindChild("Generazione")
                If Not obj1 Is Nothing Then

                    Dim xDatiTERM As Xml = obj1.FindChild("Vettore_Energetico")

                    ' The carrier subtree is copied into objVettoreLocal so the fuel lookups after
                    ' this branch read it. With no Generazione node or no system, objVettoreLocal
                    ' stays the new, empty Xml.
                    XMLCopyTree(xDatiTERM, objVettoreLocal)
                    obj3 = objVettoreLocal.FirstChild()

                    wLeggiDatiVettoreEnergetico(obj3, fpnren, fpren, fattoreEmissione, potereCalorifico, vettoreEn)

                    ' Tipo_Circuito code 1 sets bBoiler, which alone decides whether generator
                    ' input is also copied into the electric input array.
                    bBoiler = (LoadNum(obj1.FindChild("Tipo_Circuito|Codice").Content) = 1)

                    idComb = obj1.FindChild("Vettore_Energetico|Tipo_Combustibile|Descrizione").Content

                    ' An empty carrier only posts a warning; the calculation goes on with whatever
                    ' factors were read.
                    If vettoreEn = "" Then
                        cNuovoMessaggio(0, "Attenzione! Il vettore energetico nel generatore del raffrescamento non è correttamente definito!")
                    End If

                End If

                ' Input is output divided by efficiency, rounded to a whole number, and primary
                ' energy splits into fpnren and fpren parts plus their sum. E.g. output 1000 at
                ' efficiency 2.5 gives 400; fpnren 2 and fpren 0.5 give 800, 200 and 1000. Months
                ' with efficiency 0 or less keep the zeros from ReDim.
                For im As Integer = 0 To 11
                    If EtaG_Estivo(im) > 0 Then

                        If Qgn_out_estivo(im) > 0.0 Then      'output qgn_in_estivo
                            Qgn_in_estivo(im) = Round(Qgn_out_estivo(im) / EtaG_Estivo(im), 0)
                            Qfu_estivo(im) = fpnren * Qgn_in_estivo(im)
                            Qfp_in_tot(im) = fpren * Qgn_in_estivo(im)
                            Qfp_out_tot(im) = Qfu_estivo(im) + Qfp_in_tot(im)

                            If bBoiler Then  'gas
                                Qgn_in_estivo_el(im) = Qgn_in_estivo(im)
                            End If

                        Else
                            Qgn_in_estivo(im) = 0.0
                            Qfp_in_tot(im) = 0.0
                            Qfp_out_tot(im) = 0.0
                            Qfu_estivo(im) = 0.0
                            Qgn_in_estivo_el(im) = 0.0
                        End If
                    End If
                Next

                ' Only non-autonomous zones add here; autonomous zones and the building pass add
                ' nothing, unlike the no-system branch.
                If bZona = True Then
                    If DatiC.ZoneT(sguid).FabbRaff.Impianto_Autonomo = False Then

                        For im As Integer = 0 To 11
                            gtImpianto(im) = gtImpianto(im) + Qgn_out_estivo(im)
                            gtImpiantoT(im) = gtImpiantoT(im) + Qgn_out_estivo(im)
                        Next
                    End If
                End If
            End If

            If bZona = True Then
                ' Arrays are reference types, so the record keeps these local arrays. Qc1 is
                ' overwritten with the current need, replacing the value set by
                ' mainCalcoloFabbisognoRaffrescamentoDM90, for autonomous zones too.
                DatiC.ZoneT(sguid).FabbRaff.Qc1 = Qc_idr_tot
                DatiC.ZoneT(sguid).FabbRaff.Qlc = Qcl_m
                DatiC.ZoneT(sguid).FabbRaff.EtaC = EtaC
                DatiC.ZoneT(sguid).FabbRaff.Qvmc = Qvmc_tot
                DatiC.ZoneT(sguid).FabbRaff.Qgnout = Qgn_out_estivo
                DatiC.ZoneT(sguid).FabbRaff.RendimentoGeneratore = EtaG_Estivo

                DatiC.ZoneT(sguid).FabbRaff.Qdel = Qgn_in_estivo        'output Qgn_in_estivo
                DatiC.ZoneT(sguid).FabbRaff.Qdelel = Qgn_in_estivo_el
                DatiC.ZoneT(sguid).FabbRaff.fpnren = fpnren
                DatiC.ZoneT(sguid).FabbRaff.fpren = fpren
                DatiC.ZoneT(sguid).FabbRaff.Qpdel = Qfu_estivo
                DatiC.ZoneT(sguid).FabbRaff.Qpren = Qfp_in_tot
                DatiC.ZoneT(sguid).FabbRaff.Qptot = Qfp_out_tot

            Else
                DatiC.IRaff.Qc1 = Qc_idr_tot
                DatiC.IRaff.Qlc = Qcl_m
                DatiC.IRaff.EtaC = EtaC
                DatiC.IRaff.Qvmc = Qvmc_tot
                DatiC.IRaff.Qgnout = Qgn_out_estivo
                DatiC.IRaff.RendimentoGeneratore = EtaG_Estivo

                DatiC.IRaff.Qdel = Qgn_in_estivo        'output Qgn_in_estivo
                DatiC.IRaff.Qdelel = Qgn_in_estivo_el
                DatiC.IRaff.fpnren = fpnren
                DatiC.IRaff.fpren = fpren
                DatiC.IRaff.Qpdel = Qfu_estivo
                DatiC.IRaff.Qpren = Qfp_in_tot
                DatiC.IRaff.Qptot = Qfp_out_tot
            End If
            Dim Co2_estivo(11) As Double
            Dim Co2_aux(11) As Double
            Dim Cons_el(11) As Double

            'ripresa da leggi dati energetici

            Cons_el = Nothing

            ReDim Cons_el(11)


            ' The lower heating value is re-read from the copied carrier when that node exists,
            ' overwriting any earlier value.
            If Not objVettoreLocal.FindChild("Vettore_Energetico") Is Nothing Then
                potereCalorifico = LoadNum(objVettoreLocal.FindChild("Vettore_Energetico|Potere_Calorifico_Inferiore").Content)
            End If

            ' Consumption is input/1000 divided by the heating value, rounded to 3 decimals, or
            ' input/1000 when the value is 0 or less; e.g. 400000 with value 10 gives 40. CO2 is
            ' the emission factor times input/1000, rounded to 5 decimals.
            For im As Integer = 0 To 11

                If potereCalorifico > 0 Then
                    Cons_el(im) = Round(Qgn_in_estivo(im) / 1000 / potereCalorifico, 3)
                Else
                    Cons_el(im) = Round(Qgn_in_estivo(im) / 1000, 3)
                End If
                Co2_estivo(im) = Round(fattoreEmissione * ((Qgn_in_estivo(im) / 1000)), 5)
                Co2_aux(im) = 0.0
            Next

            If bZona = True Then
                DatiC.ZoneT(sguid).FabbRaff.CO2emdel = Co2_estivo
                DatiC.ZoneT(sguid).FabbRaff.CO2emaux = Co2_aux
                DatiC.ZoneT(sguid).FabbRaff.Combustibile_id192 = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Tipo_Combustibile|id192")
                DatiC.ZoneT(sguid).FabbRaff.Combustibile_Descrizione = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
                DatiC.ZoneT(sguid).FabbRaff.Combustibile_Unita_Misura = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Unita_Misura")
                DatiC.ZoneT(sguid).FabbRaff.Combustibile_Consumo = Cons_el
            Else
                DatiC.IRaff.CO2emdel = Co2_estivo
                DatiC.IRaff.CO2emaux = Co2_aux
                DatiC.IRaff.Combustibile_id192 = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Tipo_Combustibile|id192")
                DatiC.IRaff.Combustibile_Descrizione = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
                DatiC.IRaff.Combustibile_Unita_Misura = XMLValueFromPath(objVettoreLocal, "Vettore_Energetico|Unita_Misura")
                DatiC.IRaff.Combustibile_Consumo = Cons_el
            End If

        Else
            ' Without an Impianto node the need becomes generator output and is added only to
            ' gtImpianto, so gtImpiantoT misses it; energy, CO2 and fuel fields are not written.
            If bZona = True Then
                For im As Integer = 0 To 11
                    Qc_idr_tot(im) = DatiC.ZoneT(sguid).FabbRaff.Qc(im)
                    gtImpianto(im) = gtImpianto(im) + DatiC.ZoneT(sguid).FabbRaff.Qc(im)
                    DatiC.ZoneT(sguid).FabbRaff.Qgnout(im) = DatiC.ZoneT(sguid).FabbRaff.Qc(im)
                Next
            Else
                For im As Integer = 0 To 11
                    Qc_idr_tot(im) = DatiC.IRaff.Qc(im)
                    gtImpianto(im) = gtImpianto(im) + DatiC.IRaff.Qc(im)
                    DatiC.IRaff.Qgnout(im) = DatiC.IRaff.Qc(im)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works on a copy rebuilt from xmlprog's serialized XML, so edits and results go into
    ''' xmlPERif2019. Order matters: input edit, envelope and heating need come before the zone
    ''' limits, which come before the building limit.
    ''' </summary>
    Public Function CalcoloScalaEpglLIM(ByVal xmlprog As Xml, ByRef xmlPERif2019 As Xml) As Boolean

        Dim xProg As Xml = New Xml()
        clearXML(xProg, "Edificio_Riferimento_Standard")

        xmlPERif2019 = New Xml()
        xmlPERif2019.LoadXml(xmlprog.GetXml())
        ' xP is the first Edificio in the copy; ModificaXMLINput edits it using the TLimite2019
        ' values.
        Dim xP As Xml = xmlPERif2019.FindChild("Edifici|Edificio")

        Dim x2019 As TrasmittanzeLimiteDM90
        x2019 = TLimite2019

        ' Each step runs only when the user answers OK; Cancel skips it.
        If MsgBox("Modifico input xml standard", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then

            ModificaXMLINput(xP, True, x2019)

        End If

        ' Cancel skips the envelope calculation and goes on. If it fails, the function ends without
        ' a Return and so gives False.
        If MsgBox("Calcolo involucro standard", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel OrElse CalcoloInvolucro(xmlPERif2019, True) Then
            '      aggiornamento qhz,qh, qhw
            If MsgBox("Calcolo qh standard", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                CalcoloQhDM90(xmlPERif2019, True)
            End If

            ' Each Zona sibling under the first building is processed by its guid, and the
            ' building step runs after all zones.
            Dim xobj As Xml = xmlPERif2019.FindChild("Edifici|Edificio")
            Dim temp As Xml = xmlPERif2019.FindChild("Edifici|Edificio|Zone|Zona")

            Do Until temp Is Nothing
                CalcoloEpglLimDM90Zona(xmlPERif2019, temp, temp.GetAttrValue("guid"))
                temp = temp.NextSibling()
            Loop

            '      CALCO EPGL IMP
            CalcoloEpglLimDM90Impianto(xmlPERif2019, xobj)

            Return True
        End If

    End Function


End Module
