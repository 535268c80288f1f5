' Computes the monthly cooling energy balance first for each zone and then for the whole plant,
' reading settings from a Chilkat XML tree and writing results into the shared DatiC structures.
' mainCalcoloFabbisognoRaffrescamento walks the zones, seeds each zone's net need from its
' hydronic exchange results and calls cFabbisognoTermicoRaffrescamento. That routine adds
' emission, regulation, distribution, storage and primary-circuit losses, derives the generator
' load factor, efficiency and delivered energy, then auxiliary electricity, CO2 and fuel
' consumption. Zone totals gathered in two 12-month arrays become DatiC.IRaff.Qc and Qc1 before
' the same routine runs once more at plant level, so every zone call must come before the plant
' call. The private helpers interpolate tabulated coefficients for EER, part-load and correction
' factors, some of them read from an XML table file under PercorsoTabelle.
Option Compare Text
Imports Chilkat
Module mRaffrescamento

#Region "Costanti"

   ''' <summary>
   ''' Fixed indoor temperature used by the pipe-loss calculation. It is the surrounding temperature
   ''' for pipe positions 1, 2 and 5, and the reference that Kr moves toward the outdoor value for
   ''' positions 7 and 8.
   ''' </summary>
   Private Const TEMPERATURA_INTERNA As Double = 26

#End Region

#Region "Definizione delle funzione di calcolo utilizzate per il Raffrescamento"

   '************************************************************************
   ' FUNZIONE      : mainCalcoloFabbisognoRaffrescamento
   ' DESCRIZIONE   : Calcolo del Raffrescamento    
   ' INPUT         : pImpianto
   ' OUTPUT        : 
   ' RETURN        : -
   ' NOTE          : -
   '************************************************************************
   Public Function mainCalcoloFabbisognoRaffrescamento(ByRef pImpianto As Xml) As Boolean

      ' gOutTermImp collects the monthly need of every zone, while gOutTermImp1 only collects
      ' zones whose Presente flag is True. Both start at zero and are passed ByRef, so each zone
      ' call adds into them.
      Dim gOutTermImp(11) As Double
      Dim gOutTermImp1(11) As Double
      Dim i As Integer
      Dim recZona As Xml
      Dim guid As String
      Dim bRaffrescamento As Boolean
      Dim bImpAutonomo As Boolean
      Dim bApeConv As Boolean
      Dim Qmel As Single


      'Controllo se ci sono Raffrescamenti
      recZona = XMLPointerToPath(pImpianto, "Zone|Zona")

      ' Zones are visited as siblings, starting from the first Zona under Zone. The loop ends when
      ' NextSibling returns Nothing, and with no zones at all both totals stay at zero.
      Do While Not recZona Is Nothing
         guid = recZona.GetAttrValue("guid")
         ' -- setto se ci sono fabbisogni
         bRaffrescamento = IIf(XMLValueFromPath(recZona, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True", True, False)
         bImpAutonomo = IIf(XMLValueFromPath(recZona, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Impianto_Autonomo") = "True", True, False)
         bApeConv = IIf(XMLValueFromPath(recZona, "Dati_Generali|ApeConvenzionale") = "True", True, False)
         ' -- Superficie per potenza elettrica installata ---
         Qmel = CSng(LoadNum(XMLValueFromPath(recZona, "Dati_Generali|QM_XEl")))

         ' The zone entry is addressed by the guid attribute read above, so each Zona guid is
         ' expected to be a key of DatiC.ZoneT.
         DatiC.ZoneT(guid).FabbRaff.Guid = recZona.GetAttrValue("guid")
         DatiC.ZoneT(guid).FabbRaff.Id = recZona.GetAttrValue("Descrizione")
         DatiC.ZoneT(guid).FabbRaff.Impianto_Autonomo = bImpAutonomo
         DatiC.ZoneT(guid).FabbRaff.ApeConvenzionale = bApeConv
         DatiC.ZoneT(guid).FabbRaff.Qmel = Qmel
         ' The zone's net cooling need is copied month by month from the hydronic exchange
         ' results. Index 0 is the first month, matching the
         ' fGiorniFunzionamentoMeseRaffrescamento(i + 1) calls used later.
         For i = 0 To 11
            DatiC.ZoneT(guid).FabbRaff.Qc(i) = DatiC.ZoneT(guid).ScambiC.QIdronico(i)
         Next
         ' Each zone call adds its generator output need into the two running totals. The zone's
         ' own Impianto child drives its losses, and a missing child sends the routine down the
         ' no-system path.
         cFabbisognoTermicoRaffrescamento(recZona.FindChild("Impianto"), gOutTermImp, gOutTermImp1, True, bImpAutonomo, guid, bRaffrescamento)

         recZona = recZona.NextSibling
      Loop

      ' ---  Fabbisogno Impianto
      Dim gEp(11) As Double
      Dim gEp_1(11) As Double

      ' The totals are copied into fresh arrays rather than assigned, because arrays are reference
      ' types. The plant call below passes gOutTermImp ByRef and adds into it, which would
      ' otherwise also change the stored DatiC.IRaff.Qc.
      For i = 0 To 11
         gEp(i) = gOutTermImp1(i)
         gEp_1(i) = gOutTermImp(i)
      Next
      DatiC.IRaff.Guid = pImpianto.GetAttrValue("guid")
      DatiC.IRaff.Id = pImpianto.GetAttrValue("id")
      ' Qc1 receives the total of the zones flagged as present, and Qc receives the total of all
      ' zones. The plant call reads only Qc as its net need.
      DatiC.IRaff.Qc1 = gEp
      DatiC.IRaff.Qc = gEp_1


      ' ---  Fabbisogno Impianto
      cFabbisognoTermicoRaffrescamento(pImpianto.FindChild("Impianto"), gOutTermImp, gOutTermImp1, False, False, "", True)

      ' Always returns True. An unmet load is reported through cNuovoMessaggio inside the plant
      ' call, not through the return value.
      Return True
   End Function

   ''' <summary>
   ''' Computes one level of the cooling balance. With bZona True it reads and writes
   ''' DatiC.ZoneT(ZGuid).FabbRaff, otherwise DatiC.IRaff. gtImpianto and gtImpianto1 are running
   ''' totals owned by the caller: autonomo suppresses any addition to them, and presente gates only
   ''' gtImpianto1.
   ''' </summary>
   Public Sub cFabbisognoTermicoRaffrescamento(ByVal xmlIn As Xml, ByRef gtImpianto() As Double, ByRef gtImpianto1() As Double, ByVal bZona As Boolean, ByVal autonomo As Boolean, ByVal ZGuid As String, presente As Boolean)
      Dim recRaffrescamento As Xml
      Dim recTmp As Xml
      Dim Hor(11) As Double
      Dim i As Integer
      Dim Hk(11) As Integer
      Dim Qci As Double
      Dim Qg(11) As Double
      Dim QlD(11) As Double
      Dim Qle(11) As Double
      Dim Qauxe(11) As Double
      Dim Rge As Single
      Dim Fpe As Double
      Dim Pte As Double
      Dim ftht As Double
      Dim Qlrg(11) As Double
      Dim Rgr As Single
      Dim LE1 As Double
      Dim h As Double
      Dim QauxTmp As Double
      Dim QlDw(11) As Double
      Dim QlRhDw(11) As Double
      Dim QlDa(11) As Double
      Dim QlRhDa(11) As Double
      Dim QlDaSis(11) As Double
      Dim QlDwSis(11) As Double
      Dim QlRhDaSis(11) As Double
      Dim QlRhDwSis(11) As Double
      Dim QauxDpoSis(11) As Double
      Dim QauxDvnSis(11) As Double
      Dim QauxFc(11) As Double
      Dim QlCp(11) As Double
      Dim QlRhCp(11) As Double
      Dim QlDdis(11) As Double
      Dim QlRhD(11) As Double
      Dim Qls(11) As Double
      Dim Qgnout(11) As Double
      Dim Qdel(11) As Double
      Dim Qdelel(11) As Double
      Dim rendGen(11) As Single
      Dim fpnren As Single
      Dim fpren As Single
      Dim PCI As Single
      Dim tipoConsumo As String
      Dim Qpdel(11) As Double
      Dim Qpren(11) As Double
      Dim Qptot(11) As Double
      Dim QauxCp(11) As Double
      Dim Qauxgn(11) As Double
      Dim QauxTot(11) As Double
      Dim QauxRenTot(11) As Double
      Dim QauxNRenTot(11) As Double
      Dim fk(11) As Double
      Dim QauxDvn(11) As Double
      Dim QauxDpo(11) As Double
      Dim Qauxd(11) As Double
      Dim Consumo(11) As Double
      Dim CO2emdel(11) As Double
      Dim CO2emaux(11) As Double
      Dim coeffemissone As Single
      Dim recSottoS As Xml
      Dim Tci As Double
      Dim EERmensile(11) As Single
      Dim eta1(11) As Single
      Dim eta2, eta3, eta4, eta5, eta6, eta7 As Single
      Dim noFabbisogno As Boolean
      Dim rend_cumu As Boolean
      ' recTmp1 holds a private copy of the energy-carrier subtree, so it stays readable after
      ' recTmp is reused for later sections. It is read again at the end for PCI, fuel id,
      ' description and unit.
      Dim recTmp1 As Xml = New Chilkat.Xml()



      ReDim Qle(0 To 11)
      ReDim QlD(0 To 11)
      ReDim Qauxe(0 To 11)
      ReDim Qlrg(0 To 11)
      ReDim QlDw(0 To 11)
      ReDim QlRhDw(0 To 11)
      ReDim QlDa(0 To 11)
      ReDim QlRhDa(0 To 11)
      ReDim QlDdis(0 To 11)
      ReDim fk(0 To 11)

      ' With no Impianto element nothing adds losses, so the net need passes straight through as
      ' generator output. An autonomous zone contributes nothing to the totals. The routine exits
      ' before the storing and CO2 sections, so this call writes no other stored fields.
      If xmlIn Is Nothing Then
         ' -- impianto di raffrescamento non presente
         If Not autonomo Then
            If bZona Then
               For i = 0 To 11
                  'dati raffrescamento
                  gtImpianto(i) = gtImpianto(i) + DatiC.ZoneT(ZGuid).FabbRaff.Qc(i)
                  If presente Then
                     gtImpianto1(i) = gtImpianto1(i) + DatiC.ZoneT(ZGuid).FabbRaff.Qc(i)
                  End If
                  QlD(i) = QlD(i) + DatiC.ZoneT(ZGuid).FabbRaff.Qc(i)
                  DatiC.ZoneT(ZGuid).FabbRaff.Qgnout(i) = DatiC.ZoneT(ZGuid).FabbRaff.Qc(i)
               Next i
            Else
               ' At plant level the totals are replaced, not added to. gtImpianto, gtImpianto1,
               ' QlD and DatiC.IRaff.Qgnout all become references to the same DatiC.IRaff.Qc
               ' array, so a later write through any of them changes the others.
               gtImpianto = DatiC.IRaff.Qc
               gtImpianto1 = DatiC.IRaff.Qc
               QlD = DatiC.IRaff.Qc
               DatiC.IRaff.Qgnout = DatiC.IRaff.Qc
            End If
         End If
         Exit Sub '------------<<<
      End If

      'setto le hk
      For i = 0 To 11
         ' Hk is the number of operating hours per month: days from
         ' fGiorniFunzionamentoMeseRaffrescamento times 24. For example, 31 days gives 744 hours.
         ' A month with 0 days gives 0, which later zeroes the storage loss and the load factor
         ' for that month.
         Hk(i) = fGiorniFunzionamentoMeseRaffrescamento(i + 1) * 24
      Next i

      'appoggio i climatici
      For i = 0 To 11
         ' Monthly horizontal irradiation from the climate data, passed to the distribution-loss
         ' routine for the solar-exposed case.
         Hor(i) = DClimatici.Hor(i)
      Next i

      ReDim QlD(0 To 11)
      ' QlD is the net need on which all losses are built: the zone's seeded Qc, or at plant level
      ' the sum of zone needs stored by the caller.
      If bZona Then
         For i = 0 To 11
            QlD(i) = DatiC.ZoneT(ZGuid).FabbRaff.Qc(i)
         Next i
      Else
         For i = 0 To 11
            QlD(i) = DatiC.IRaff.Qc(i)
         Next i
      End If

      ReDim QauxFc(0 To 11)
      ' The ventilation need QveC_vmc is added on top of the generator output later. For a zone it
      ' is only taken when the zone has an autonomous system; at plant level it always comes from
      ' DatiC.IVent.
      If bZona Then
         If DatiC.ZoneT(ZGuid).FabbRaff.Impianto_Autonomo Then
            For i = 0 To 11
               QauxFc(i) = DatiC.ZoneT(ZGuid).FabbVent.QveC_vmc(i)
            Next i
         End If
      Else
         For i = 0 To 11
            QauxFc(i) = DatiC.IVent.QveC_vmc(i)
         Next i
      End If


      ' bRiscaldamento is True only when a Raffrescamento element exists and has at least one
      ' child, so an empty element is treated like a missing one.
      recRaffrescamento = xmlIn.FindChild("Raffrescamento")

      Dim bRiscaldamento As Boolean = False
      If Not recRaffrescamento Is Nothing Then
         If recRaffrescamento.NumChildren > 0 Then
            bRiscaldamento = True
         End If
      End If


      ' Without a cooling section the generator output equals the net need, with no losses, no
      ' generator efficiency and no auxiliaries. fk and Qdel stay 0, so the consumption and CO2
      ' computed below come out as zero.
      If Not bRiscaldamento Then
         ' -- non ci sta' il Raffrescamento
         If Not autonomo Then
            For i = 0 To 11
               Qgnout(i) = QlD(i)
            Next i
            For i = 0 To 11
               ' -- calcolo il fabbisogno di energia finale da richiedere all'impianto
               If presente Then
                  gtImpianto1(i) = gtImpianto1(i) + Qgnout(i)
               End If
               gtImpianto(i) = gtImpianto(i) + Qgnout(i)
            Next i
         End If
      Else

         ' ------------
         ' -- emissione
         recTmp = XMLPointerToPath(recRaffrescamento, "Emissione")
         ' Emission loss follows from an efficiency Rge: Qle = QlD * (1 - Rge) / Rge, rounded to a
         ' whole number. For QlD 1000 and Rge 0.8 this gives 1000 * 0.25 = 250. An Rge of 0 or
         ' less, or a month with no need, leaves the loss at 0, which also avoids a division by
         ' zero.
         If Not recTmp Is Nothing Then
            ' -- rendimento di emissione
            Rge = LoadNum(XMLValueFromPath(recTmp, "Rendimento_Emissione"))
            If Rge > 0 Then
               For i = 0 To 11
                  If QlD(i) > 0 Then
                     Qle(i) = System.Math.Round(QlD(i) * ((1 - Rge) / Rge), 0)
                  End If
               Next i
            End If
         End If

         ' ------------------
         ' -- regolazione
         recTmp = XMLPointerToPath(recRaffrescamento, "Regolazione")
         ' Regulation loss uses the same form with Rgr, but applied to the need already increased
         ' by the emission loss. With QlD 1000, Qle 250 and Rgr 0.9, Qci is 1250 and Qlrg is
         ' round(1250 * 0.1111) = 139.
         If Not recTmp Is Nothing Then
            ' -- rendimento di regolazione
            Rgr = LoadNum(XMLValueFromPath(recTmp, "Rendimento"))
            If Rgr > 0 Then
               For i = 0 To 11
                  Qci = QlD(i) + Qle(i)
                  If Qci > 0 Then
                     Qlrg(i) = System.Math.Round(Qci * ((1 - Rgr) / Rgr), 0)
                  End If
               Next i
            End If
         End If

         'fabbisogno lordo netto per emittenti e regolazione
         For i = 0 To 11
            ' This first Qg is the load seen by the distribution; it is passed as pQdout to
            ' calcoloPerditeDistribuzione for the efficiency-based methods. Qg is rebuilt with all
            ' losses further down.
            Qg(i) = QlD(i) + Qle(i) + Qlrg(i)
         Next i


         ' ------------------------
         ' -- distribuzione
         ReDim QlDa(0 To 11)
         ReDim QlDw(0 To 11)
         ReDim QlRhDwSis(0 To 11)
         ReDim QlDdis(0 To 11)
         ReDim QlRhD(0 To 11)
         ReDim QlRhDa(0 To 11)

         recSottoS = XMLPointerToPath(recRaffrescamento, "Distribuzione|Sottosistema")
         ' Every Sottosistema sibling contributes. The routine returns fresh arrays for that
         ' subsystem, and these are summed month by month into the ambient, outdoor and recovered
         ' totals.
         Do While Not recSottoS Is Nothing
            Call calcoloPerditeDistribuzione(recSottoS, QlDaSis, QlRhDaSis, QlDwSis, QlRhDwSis, Qg, Hor, Hk)
            For i = 0 To 11
               QlDa(i) = QlDa(i) + QlDaSis(i)
               QlDw(i) = QlDw(i) + QlDwSis(i)
               QlRhDw(i) = QlRhDw(i) + QlRhDwSis(i)
               QlRhDa(i) = QlRhDa(i) + QlRhDaSis(i)
            Next i
            recSottoS = recSottoS.NextSibling
         Loop

         For i = 0 To 11
            ' QlDdis sums the ambient and outdoor distribution losses, and QlRhD sums their
            ' recovered parts. Only the difference between the two enters Qg.
            QlDdis(i) = QlDa(i) + QlDw(i)
            QlRhD(i) = QlRhDw(i) + QlRhDa(i)
         Next i

         ' --------------------------------------------------------------
         ' -- sistemi di accumulo
         ReDim Qls(0 To 11)

         ' Storage loss is either a measured hourly loss times hours (Codice 2) or KBoll * (Tae -
         ' Ta) * Hk. For KBoll 2, Tae 20, Ta 7 and 720 hours, the second form gives 2 * 13 * 720 =
         ' 18720. Months with no hours keep a zero loss.
         recTmp = XMLPointerToPath(recRaffrescamento, "Accumulo")
         If Not recTmp Is Nothing Then
            ' -- Scelta del metodo di calcolo
            If LoadNum(XMLValueFromPath(recTmp, "Origine_Dei_Dati|Codice")) = 2 Then '== Misura Diretta
               LE1 = LoadNum(XMLValueFromPath(recTmp, "Perdite_Orarie_Accumulo"))
               For i = 0 To 11
                  If Hk(i) > 0 Then
                     Qls(i) = System.Math.Round(LE1 * Hk(i), 0)
                  End If
               Next i
            Else
               Dim KBoll As Double = LoadNum(XMLValueFromPath(recTmp, "Calcolo_KBoll|KBoll"))
               Dim Ta As Double = LoadNum(XMLValueFromPath(recTmp, "TMedia_Accumulo"))
               Dim Tae As Double = LoadNum(XMLValueFromPath(recTmp, "T_Ambiente"))
               For i = 0 To 11
                  If Hk(i) > 0 Then
                     Qls(i) = System.Math.Round(KBoll * (Tae - Ta) * Hk(i), 0)
                  End If
               Next i
            End If
         End If

         ' -- calcolo delle dispersioni del circuito primario (Appendice A)
         ReDim QlCp(0 To 11)
         ReDim QlRhCp(0 To 11)

         ' Primary-circuit losses are only computed when the tank-to-generator connection code is
         ' above 1. CalcoloAppendiceARaffrescamento returns both the losses and their recovered
         ' parts with inverted signs.
         recTmp = XMLPointerToPath(recRaffrescamento, "Circuito_Primario")
         If Not recTmp Is Nothing Then
            'dispersioni circuito primario
            If LoadNum(XMLValueFromPath(recTmp, "Collegamento_Serbatoio_Generatore|Codice")) > 1 Then
               CalcoloAppendiceARaffrescamento(recTmp, QlCp, QlRhCp)
            End If
         End If

         'sommo fabbisogni parziali + dispersioni
         For i = 0 To 11
            ' The final need adds emission, regulation, net distribution, storage and net
            ' primary-circuit losses to QlD. Qgnout then adds the ventilation need QauxFc, and
            ' Qgnout is what the generator must supply.
            Qg(i) = QlD(i) + Qle(i) + Qlrg(i) + (QlDdis(i) - QlRhD(i)) + Qls(i) + (QlCp(i) - QlRhCp(i))

            Qgnout(i) = Qg(i) + QauxFc(i)
         Next i

         ' -------------------------------------------------------
         ' -- fabbisogni GENERATORE --
         ' -- generatore
         noFabbisogno = False
         ReDim Qdel(0 To 11)
         ReDim Qpdel(0 To 11)
         ReDim Qdelel(0 To 11)
         ReDim rendGen(0 To 11)

         ' Generator calculations only run when Generazione is present. Otherwise fk, rendGen and
         ' Qdel stay 0, and so do fpnren, fpren and coeffemissone.
         recTmp = XMLPointerToPath(recRaffrescamento, "Generazione")
         recTmp1.Clear()
         If Not recTmp Is Nothing Then
            Dim recTmp2 As Xml = recTmp.FindChild("Vettore_Energetico")
            ' The carrier factors, emission coefficient, PCI and consumption type are read by
            ' wLeggiDatiVettoreEnergetico from the first child of the copied subtree.
            XMLCopyTree(recTmp2, recTmp1)

            Dim recVE As Xml = recTmp1.FirstChild()
            'calcolo dati dal vettore energetico
            wLeggiDatiVettoreEnergetico(recVE, fpnren, fpren, coeffemissone, PCI, tipoConsumo)

            ' rend_cumu is True for Tipo_Circuito code 1. Only then is the delivered energy also
            ' recorded as the electric delivered energy Qdelel.
            rend_cumu = If(Val(XMLValueFromPath(recTmp, "Tipo_Circuito|Codice")) = 1, True, False)
            ' Potenza_Nominale is multiplied by 1000 before it is used as the generator capacity
            ' Tci in the load-factor ratio.
            Tci = LoadNum(XMLValueFromPath(recTmp, "Potenza_Nominale")) * 1000
            For i = 0 To 11
               ' --- calcolo del carico = fabbisogno energetico/potenza di generazione
               If Qgnout(i) > 0 And Hk(i) > 0 Then
                  fk(i) = Qgnout(i) / (Hk(i) * Tci)
                  If fk(i) > 1 Then
                     noFabbisogno = True
                  End If
               Else
                  fk(i) = 0
               End If
            Next i


            ' -- calcolo dell'EER mensile
            calcoloEERmensile(EERmensile, fk, recTmp)


            ' -- calcolo dell'appendice C
            coefficientiAppendiceC(eta1, fk, recTmp)

            ' -- calcolo dell'appendice D
            coefficientiAppendiceD(eta2, eta3, eta4, eta5, eta6, eta7, recTmp)

            For i = 0 To 11
               If Qgnout(i) > 0 Then
                  ' Generator efficiency is the monthly EER times every correction factor. For
                  ' example, EER 3 with eta1 0.9 and all others 1 gives 2.7, so a Qgnout of 270000
                  ' needs Qdel = 100000. A zero product, for instance when the EER is 0, leaves
                  ' Qdel at 0.
                  rendGen(i) = EERmensile(i) * eta1(i) * eta2 * eta3 * eta4 * eta5 * eta6 * eta7

                  If rendGen(i) > 0 Then
                     Qdel(i) = Qgnout(i) / rendGen(i)
                  End If

                  ' -- gestione della produzione di energia da fonti rinnovabili
                  Qpdel(i) = fpnren * Qdel(i)
                  Qpren(i) = fpren * Qdel(i)
                  Qptot(i) = Qpdel(i) + Qpren(i)

                  If rend_cumu Then
                     Qdelel(i) = Qdel(i)
                  End If

               Else
                  Qdel(i) = 0
                  Qpren(i) = 0
                  Qptot(i) = 0
                  Qpdel(i) = 0
                  Qdelel(i) = 0
               End If
            Next i
         End If


         ' --------------------
         ' -- ausiliari --
         ' -- emissione
         recTmp = XMLPointerToPath(recRaffrescamento, "Emissione")
         If Not recTmp Is Nothing Then
            ' Emission auxiliaries scale the terminal electrical power by the share of the month
            ' the terminals must run: ftht = QlD / (Pte * 1000 * h). With QlD 720000, Pte 5 and h
            ' 720, ftht is 0.2, and for Fpe 50 Qauxe = 720 * 50 * 0.2 = 7200. Both Fpe and Pte
            ' must be positive, otherwise Qauxe stays 0.
            Fpe = LoadNum(XMLValueFromPath(recTmp, "Fabbisogni_Elettrici"))
            Pte = LoadNum(XMLValueFromPath(recTmp, "Potenza_Totale_Terminali"))
            If Fpe > 0 And Pte > 0 Then
               ' -- recupero il funzionamento del ventilatore
               Dim recTipoFunVentilatore As Double = Val(XMLValueFromPath(recTmp, "Funzionamento_Ventilatore|Codice"))

               For i = 0 To 11
                  ' The hours are recomputed here in the same way as Hk.
                  h = fGiorniFunzionamentoMeseRaffrescamento(i + 1) * 24

                  ' -- gestione della % di funzionamento
                  If h > 0 Then
                     ftht = QlD(i) / (Pte * 1000 * h)
                     Qauxe(i) = System.Math.Round(h * Fpe * ftht, 0)

                  End If

               Next i

            End If
         End If

         ' -- distribuzione
         ReDim QauxDpo(0 To 11)
         ReDim QauxDvn(0 To 11)
         recSottoS = XMLPointerToPath(recRaffrescamento, "Distribuzione|Sottosistema")

         ' Each distribution subsystem adds its fan electricity (QauxDvn) and pump electricity
         ' (QauxDpo), both computed from the load factor and the hours.
         Do While Not recSottoS Is Nothing
            Call calcoloPerditeDistribuzioneAusiliari(recSottoS, fk, Hk, QauxDpoSis, QauxDvnSis)
            For i = 0 To 11
               QauxDpo(i) = QauxDpo(i) + QauxDpoSis(i)
               QauxDvn(i) = QauxDvn(i) + QauxDvnSis(i)
            Next i
            recSottoS = recSottoS.NextSibling
         Loop

         For i = 0 To 11
            Qauxd(i) = QauxDpo(i) + QauxDvn(i)
         Next i

         ' -- circuito primario
         recTmp = XMLPointerToPath(recRaffrescamento, "Circuito_Primario")
         ReDim QauxCp(0 To 11)
         If Not recTmp Is Nothing Then
            Fpe = LoadNum(XMLValueFromPath(recTmp, "Ausiliari|Ad_Acqua|Potenza_Elettrica_Pompa"))

            Dim bFunzionamento As Double() = New Double(11) {}

            Dim iTmp As Integer = LoadNum(XMLValueFromPath(recTmp, "Ausiliari|Ad_Acqua|Tipo_Funzionamento|Codice"))
            ' Pump running share: when the operating code is not 1, the pump follows the load
            ' factor capped at 1; code 1 runs it for all hours.
            If iTmp <> 1 Then
               For i = 0 To 11
                  bFunzionamento(i) = fk(i)
                  If bFunzionamento(i) > 1 Then
                     bFunzionamento(i) = 1
                  End If
               Next i
            Else
               For i = 0 To 11
                  bFunzionamento(i) = 1
               Next i
            End If
            If Fpe > 0 Then
               For i = 0 To 11
                  ' For Fpe 0.1, fk 0.4 and 720 hours, the pump uses round(0.4 * 0.1 * 720) = 29.
                  QauxCp(i) = System.Math.Round(bFunzionamento(i) * Fpe * Hk(i), 0)
               Next i
            End If
         End If

         ' -- generatore
         recTmp = XMLPointerToPath(recRaffrescamento, "Generazione")
         ReDim Qauxgn(0 To 11)
         If Not recTmp Is Nothing Then
            Fpe = LoadNum(XMLValueFromPath(recTmp, "Potenza_Ausiliari"))
            If Fpe > 0 Then
               For i = 0 To 11
                  If fk(i) > 0 Then
                     ' Generator auxiliaries are proportional to the uncapped load factor, so an
                     ' overloaded month with fk above 1 is charged more than full-time running.
                     Qauxgn(i) = System.Math.Round(fk(i) * Fpe * Hk(i), 0)
                  End If
               Next i

            End If
         End If

         ' -- totale ausiliari
         For i = 0 To 11
            ' Values are rounded before storing: fk and rendGen to four decimals, energies to
            ' whole numbers. fk is rounded here, before the Select below uses it.
            fk(i) = System.Math.Round(fk(i), 4)
            rendGen(i) = CSng(System.Math.Round(rendGen(i), 4))
            Qdel(i) = System.Math.Round(Qdel(i), 0)
            Qdelel(i) = System.Math.Round(Qdelel(i), 0)

            Qpdel(i) = System.Math.Round(Qpdel(i), 0)
            Qpren(i) = System.Math.Round(Qpren(i), 0)
            Qptot(i) = System.Math.Round(Qptot(i), 0)
            QauxDpo(i) = System.Math.Round(QauxDpo(i), 0)
            QauxDvn(i) = System.Math.Round(QauxDvn(i), 0)
            Qauxd(i) = System.Math.Round(Qauxd(i), 0)

            ' Total auxiliary electricity is split into renewable and non-renewable parts using
            ' the electricity factors tEL.fpelren and tEL.fpel.
            QauxTot(i) = Qauxe(i) + Qauxd(i) + QauxCp(i) + Qauxgn(i)
            QauxRenTot(i) = System.Math.Round(QauxTot(i) * tEL.fpelren, 0)
            QauxNRenTot(i) = System.Math.Round(QauxTot(i) * tEL.fpel, 0)
         Next i

         ' gtImpianto receives Qgnout minus QauxTmp. When fk is 0 the full Qgnout is added.
         ' Otherwise QauxTmp equals Qgnout, or, when fk is above 1, fk * Tci * Hk with the rounded
         ' fk. For Qgnout 100000, Tci 100 and Hk 720, fk rounds to 1.3889, QauxTmp is 100000.8 and
         ' the net addition is -0.8.
         If Not autonomo Then
            For i = 0 To 11
               Select Case fk(i)
                  Case 0
                     QauxTmp = 0
                  Case Is > 1
                     ' -- calcolo fabbisogno diretto solo per fabbisogno per il circuito, serve per verificare 
                     ' l'energia presa dal generatore in aria aria
                     QauxTmp = fk(i) * Tci * Hk(i)
                  Case Else
                     QauxTmp = Qgnout(i)
               End Select
               ' -- calcolo dei fabbisogni energetici
               If presente Then
                  ' gtImpianto1 always receives the full Qgnout for present zones, whatever the
                  ' value of fk.
                  gtImpianto1(i) = gtImpianto1(i) + Qgnout(i)

               End If
               gtImpianto(i) = gtImpianto(i) + Qgnout(i) - QauxTmp

            Next i

         End If
      End If


      ' The warning about an unmet cooling need is only raised by the plant-level call, although
      ' the zone calls also compute noFabbisogno.
      If Not bZona Then
         If noFabbisogno Then
            cNuovoMessaggio(1, "Attenzione! Fabbisogno di energia termica (raffrescamento) non soddisfatto dall'impianto.")
         End If

      End If


      ' Zone results are written element by element into the existing FabbRaff arrays. The grouped
      ' assignments further down, and the whole plant branch, store references to the local arrays
      ' instead.
      If bZona Then
         For i = 0 To 11
            DatiC.ZoneT(ZGuid).FabbRaff.Qvmc(i) = QauxFc(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qle(i) = Qle(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlrg(i) = Qlrg(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qldw(i) = QlDw(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlrhdw(i) = QlRhDw(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlda(i) = QlDa(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlrhda(i) = QlRhDa(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qld(i) = QlDdis(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlrhd(i) = QlRhD(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qls(i) = Qls(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlcp(i) = QlCp(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qlrhcp(i) = QlRhCp(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qgnout(i) = Qgnout(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Fk(i) = fk(i)
            DatiC.ZoneT(ZGuid).FabbRaff.EERmensile(i) = EERmensile(i)
            DatiC.ZoneT(ZGuid).FabbRaff.RendimentoGeneratore(i) = rendGen(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qdel(i) = Qdel(i)
            DatiC.ZoneT(ZGuid).FabbRaff.Qdelel(i) = Qdelel(i)
         Next i
         'rinnovabili
         DatiC.ZoneT(ZGuid).FabbRaff.fpnren = fpnren
         DatiC.ZoneT(ZGuid).FabbRaff.fpren = fpren
         DatiC.ZoneT(ZGuid).FabbRaff.Qpdel = Qpdel
         DatiC.ZoneT(ZGuid).FabbRaff.Qpren = Qpren
         DatiC.ZoneT(ZGuid).FabbRaff.Qptot = Qptot

         'ausiliari
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxe = Qauxe
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxdvn = QauxDvn
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxdpo = QauxDpo
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxd = Qauxd
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxcp = QauxCp
         DatiC.ZoneT(ZGuid).FabbRaff.Qauxgn = Qauxgn
         DatiC.ZoneT(ZGuid).FabbRaff.QauxTot = QauxTot
         DatiC.ZoneT(ZGuid).FabbRaff.QauxNRenTot = QauxNRenTot
         DatiC.ZoneT(ZGuid).FabbRaff.QauxRenTot = QauxRenTot

      Else
         DatiC.IRaff.Qvmc = QauxFc
         DatiC.IRaff.Qle = Qle
         DatiC.IRaff.Qlrg = Qlrg
         DatiC.IRaff.Qldw = QlDw
         DatiC.IRaff.Qlrhdw = QlRhDw
         DatiC.IRaff.Qlda = QlDa
         DatiC.IRaff.Qlrhda = QlRhDa
         DatiC.IRaff.Qld = QlDdis
         DatiC.IRaff.Qlrhd = QlRhD
         DatiC.IRaff.Qls = Qls
         DatiC.IRaff.Qlcp = QlCp
         DatiC.IRaff.Qlrhcp = QlRhCp
         DatiC.IRaff.Qgnout = Qgnout
         DatiC.IRaff.Fk = fk
         DatiC.IRaff.EERmensile = EERmensile
         DatiC.IRaff.RendimentoGeneratore = rendGen
         DatiC.IRaff.Qdel = Qdel
         DatiC.IRaff.Qdelel = Qdelel
         'rinnovabili
         DatiC.IRaff.fpnren = fpnren
         DatiC.IRaff.fpren = fpren
         DatiC.IRaff.Qpdel = Qpdel
         DatiC.IRaff.Qpren = Qpren
         DatiC.IRaff.Qptot = Qptot

         'Impianto: ausiliari
         DatiC.IRaff.Qauxe = Qauxe
         DatiC.IRaff.Qauxdvn = QauxDvn
         DatiC.IRaff.Qauxdpo = QauxDpo
         DatiC.IRaff.Qauxd = Qauxd
         DatiC.IRaff.Qauxcp = QauxCp
         DatiC.IRaff.Qauxgn = Qauxgn
         DatiC.IRaff.QauxTot = QauxTot
         DatiC.IRaff.QauxNRenTot = QauxNRenTot
         DatiC.IRaff.QauxRenTot = QauxRenTot
      End If

      ' Consumption and CO2 are computed for every call that reaches this point, including calls
      ' without a cooling section, where Qdel and the auxiliaries are 0.
      ReDim Consumo(11)
      ReDim CO2emdel(0 To 11)

      ' PCI is read again from the copied carrier subtree, replacing the value set by
      ' wLeggiDatiVettoreEnergetico.
      PCI = LoadNum(XMLValueFromPath(recTmp1, "Vettore_Energetico|Potere_Calorifico_Inferiore"))

      ' -- Calcolo i costi
      For i = 0 To 11
         If PCI > 0 Then
            ' With a positive PCI the consumption is Qdel / 1000 / PCI, for example 100000 / 1000
            ' / 10 = 10. Otherwise it is Qdel / 1000.
            Consumo(i) = System.Math.Round(Qdel(i) / 1000 / PCI, 3)
         Else
            Consumo(i) = System.Math.Round(Qdel(i) / 1000, 3)

         End If
         ' Delivered-energy CO2 uses the carrier's coefficient, and auxiliary CO2 uses kemaux.
         ' Both are applied to the energy divided by 1000 and rounded to five decimals.
         CO2emdel(i) = System.Math.Round(coeffemissone * (Qdel(i) / 1000), 5)
         CO2emaux(i) = System.Math.Round(kemaux * ((Qauxe(i) + Qauxd(i) + QauxCp(i) + Qauxgn(i)) / 1000), 5)

      Next i
      If bZona Then
         DatiC.ZoneT(ZGuid).FabbRaff.CO2emdel = CO2emdel
         DatiC.ZoneT(ZGuid).FabbRaff.CO2emaux = CO2emaux
         DatiC.ZoneT(ZGuid).FabbRaff.Combustibile_id192 = XMLValueFromPath(recTmp1, "Vettore_Energetico|Tipo_Combustibile|id192")
         DatiC.ZoneT(ZGuid).FabbRaff.Combustibile_Descrizione = XMLValueFromPath(recTmp1, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
         DatiC.ZoneT(ZGuid).FabbRaff.Combustibile_Unita_Misura = XMLValueFromPath(recTmp1, "Vettore_Energetico|Unita_Misura")
         DatiC.ZoneT(ZGuid).FabbRaff.Combustibile_Consumo = Consumo
      Else
         DatiC.IRaff.CO2emdel = CO2emdel
         DatiC.IRaff.CO2emaux = CO2emaux
         DatiC.IRaff.Combustibile_id192 = XMLValueFromPath(recTmp1, "Vettore_Energetico|Tipo_Combustibile|id192")
         DatiC.IRaff.Combustibile_Descrizione = XMLValueFromPath(recTmp1, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
         DatiC.IRaff.Combustibile_Unita_Misura = XMLValueFromPath(recTmp1, "Vettore_Energetico|Unita_Misura")
         DatiC.IRaff.Combustibile_Consumo = Consumo
      End If


      ' --------------------------------------------
   End Sub

#End Region

#Region "Function di supporto per i calcoli complessi"

   ''' <summary>
   ''' Builds the monthly EER from the load factor. ReDim replaces the caller's array, so any month
   ''' that is not set stays 0.
   ''' </summary>
   Private Sub calcoloEERmensile(ByRef pEER() As Single, ByRef pFk() As Double, ByRef recGeneratore As Xml)

      Dim i As Integer
      Dim recTmp As Xml
      Dim j As Integer
      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      ReDim pEER(0 To 11)
      Dim fktmp As Double
      ' Tipo_Circuito code 3 takes the absorption branch: GUE times a correction read from the Fk
      ' and Cd lists, looked up at fk expressed as a percentage (fk 0.35 is looked up at 35). If
      ' that record is absent, the sub continues past the If and every EER stays 0.
      If Val(XMLValueFromPath(recGeneratore, "Tipo_Circuito|Codice")) = 3 Then
         Dim GUE As Double = LoadNum(XMLValueFromPath(recGeneratore, "GUE"))
         recTmp = XMLPointerToPath(recGeneratore, "Prestazioni_Carico_Ridotto|Fattore_Correzione_Dichiarato_Macchine_Assorbimento")
         If Not recTmp Is Nothing Then
            ' Fk and Cd are parallel semicolon-separated lists; each Fk entry is paired with the
            ' Cd entry at the same index.
            Dim Fk As Object = Split(recTmp.FindChild("Fk").Content, ";")
            Dim CD As Object = Split(recTmp.FindChild("Cd").Content, ";")

            iLinInt.Clear()
            For j = 0 To UBound(Fk)
               iLinInt.AddItem(Fk(j), CD(j))
            Next
            iLinInt.LimitToInterpolation(True)
            For i = 0 To 11
               If pFk(i) > 0 Then
                  fktmp = pFk(i) * 100
                  pEER(i) = Math.Round(GUE * iLinInt.ResValue(fktmp), 4)
               Else
                  pEER(i) = 0
               End If
            Next i
            Exit Sub '--------------<<<
         End If
      Else

         recTmp = XMLPointerToPath(recGeneratore, "Prestazioni_Carico_Ridotto|Fattore_Correzione_Dichiarato_Macchine_Compressione")
         If Not recTmp Is Nothing Then
            iLinInt.Clear()
            ' For compression machines each child adds one point: Valore divided by 100 against
            ' its EER, so a child with Valore 50 adds the point at 0.5.
            For j = 0 To recTmp.NumChildren - 1
               iLinInt.AddItem(CDbl(recTmp.GetChild(j).FindChild("Valore").Content) / 100, LoadNum(recTmp.GetChild(j).FindChild("EER").Content))
            Next
         End If

         For i = 0 To 11
            If pFk(i) > 0 Then
               ' The load factor is clamped to the range 0 to 1 before the lookup, so an
               ' overloaded month uses the full-load EER.
               fktmp = pFk(i)
               If fktmp < 0 Then
                  fktmp = 0
               End If
               If fktmp > 1 Then
                  fktmp = 1
               End If
               iLinInt.Xdescending(True)
               pEER(i) = Math.Round(iLinInt.ResValue(fktmp), 4)
            Else
               pEER(i) = 0
            End If
         Next i
      End If
   End Sub

   ''' <summary>
   ''' Computes the monthly primary-circuit losses QlD and the recovered losses QrD from pipe
   ''' length, linear transmittance and the difference between the circuit temperature Teip and the
   ''' surrounding temperature Tae, over the operating hours. Both outputs are written in place and
   ''' negated at the end.
   ''' </summary>
   Private Sub CalcoloAppendiceARaffrescamento(xmlIn As Xml, QlD() As Double, QrD() As Double)

      Dim Tem As Single
      Dim lae As Single
      Dim Tae(11) As Single
      Dim ULs(11) As Single
      Dim PosizioneTub As Integer
      Dim Teip(11) As Single
      Dim Kr As Single
      Dim i As Integer
      Dim LU As Single
      Dim LUe As Single
      Dim P As Integer = 0
      Dim DTemp As Single
      Dim QlsAuxRh(11) As Single

      ' Posizione delle tubazioni
      PosizioneTub = CInt(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Posizione_Tubazioni|Codice")))

      ' Surrounding temperature by pipe position. Codes 1, 2 and 5 use the fixed 26. Codes 3, 4, 6
      ' and 10 use the monthly outdoor mean. Codes 7 and 8 move from 26 toward outdoor by Kr, so
      ' Kr 0.5 and outdoor 30 give 26 - 0.5 * (26 - 30) = 28. Code 9 uses the seasonal annual
      ' mean. Any other code leaves Tae at 0.
      Select Case PosizioneTub
         Case 1, 2, 5
            ' -- 1 Sotto Pavimento o 2 sopra solaio
            ' -- le temperature esterne (1-2) e varie (5) sono uguali
            AssegnaCostanteAdArray(TEMPERATURA_INTERNA, Tae)

         Case 3, 4, 6
            ' -- all'esterno 3 o 4 incassati nel solaio/soffitto
            For i = 0 To 11
               Tae(i) = DClimatici.Tmae(i)
            Next i

         Case 7, 8
            ' (7)all'interno sotto interrato (8) di mezzanino non riscaldato MNR
            Kr = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Fattore_Di_Correzione_Btrx"))
            For i = 0 To 11
               Tae(i) = CSng(TEMPERATURA_INTERNA - Kr * (TEMPERATURA_INTERNA - DClimatici.Tmae(i)))
            Next i

         Case 10
            For i = 0 To 11
               Tae(i) = DClimatici.Tmae(i)
            Next i

         Case 9
            'Condizione ambientale reale
            ' -- appoggio la temperatura media stagionale annua
            AssegnaCostanteAdArray(CalcoloTMediaStagionaleAnnua(), Tae)

      End Select

      ' A manual source description makes Temp_Media the circuit temperature for every month.
      ' Otherwise the source code is reduced by one, so code 3 reaches Case 2 and also uses
      ' Temp_Media.
      If XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Origine_Dei_Dati|Descrizione") = "Inserimento manuale" Then
         AssegnaCostanteAdArray(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Temp_Media")), Teip)
      Else
         Select Case CInt(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Origine_Dei_Dati|Codice")) - 1)
            Case 0
               Dim Mandata As Single = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Appendice_A4|Temperatura_Mandata"))
               Dim ritorno As Single = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Appendice_A4|Temperatura_Ritorno"))
               Dim potenza As Single = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Appendice_A4|Potenza_Termica_Unita_Terminali"))
               Dim esponenteCurva As Single = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Appendice_A4|Esponente_Curva"))

            Case 2
               AssegnaCostanteAdArray(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Temp_Media")), Teip)
         End Select
      End If

      ' -- serie delle condizioni che (aumentano le perdite)
      ' -- se minore di 0 allora 0

      Dim TipoTubazione As Integer = CInt(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Tipo_Tubazioni|Codice")))
      ' Linear transmittance ULs: position 5 and uninsulated pipes use the entered
      ' Trasmittanza_Elementi. Insulated pipes depend on the outer diameter Tem: the value is
      ' constant for position 2, and otherwise grows with the temperature difference to the power
      ' 0.3, with negative differences clamped to 0.
      If PosizioneTub <> 5 Then

         Select Case TipoTubazione
            Case 1
               ' -- coibentato
               Tem = CSng(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Diametro_Esterno_Tubi")))
               If PosizioneTub = 2 Then
                  ' -- sopra solaio
                  AssegnaCostanteAdArray((CSng((51.83627878423154) * Tem)), ULs)
               Else
                  ' -- sotto pavimento
                  For i = 0 To 11
                     DTemp = Teip(i) - Tae(i)
                     If DTemp < 0 Then
                        DTemp = 0
                     End If

                     ' With Tem 0.05 and a difference of 10, 10 ^ 0.3 is about 1.995, so ULs is
                     ' about 10.178 * 0.05 * 1.995, roughly 1.015.
                     ULs(i) = CSng((10.17876019763092) * Tem * (DTemp ^ (0.3)))

                  Next i
               End If

            Case Else
               ' -- Non coibentato
               AssegnaCostanteAdArray(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")), ULs)
         End Select
      Else
         AssegnaCostanteAdArray(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")), ULs)

      End If

      ' The bracket equivalent length lae is added to the pipe length only when Staffe_Presenti is
      ' True; otherwise it stays 0.
      If IIf(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|Staffe_Presenti") = "True", True, False) Then
         lae = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|Lunghezza_Equivalente"))
      End If


      LU = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Lunghezza_Elementi"))

      ' -- appoggio la percentuale di utilizzo calore
      P = CInt(LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Percentuale_Di_Utilizzo_Recupero")))
      ' Monthly loss = (LU + lae) * ULs * (Teip - Tae) * days * 24. For 10 m, ULs 1, a difference
      ' of -10 and 30 days this is -7200 before the final sign change. The recovered part is the
      ' same product times P / 100, and a P of 0 gives no recovery.
      For i = 0 To 11
         ' -- Perdite orarie

         QlD(i) = (LU + lae) * ULs(i) * (Teip(i) - Tae(i)) * fGiorniFunzionamentoMeseRaffrescamento((i + 1)) * 24
         QlD(i) = System.Math.Round(QlD(i), 0)

         ' -- Perdite recuperate
         If P = 0 Then
            QrD(i) = 0
         Else
            QrD(i) = (LU + lae) * ULs(i) * (Teip(i) - Tae(i)) * fGiorniFunzionamentoMeseRaffrescamento((i + 1)) * 24 * (1) * (P / 100)
         End If
         QrD(i) = System.Math.Round(QrD(i), 0)
      Next i

      ' -- calcolo delle perdite in centrale termica
      If PosizioneTub = 10 Then
         For i = 0 To 11
            DTemp = Teip(i) - Tae(i)
            If DTemp < 0 Then
               DTemp = 0
            End If

            ULs(i) = CSng((10.17876019763092) * Tem * (DTemp ^ (0.3)))
         Next i

         LUe = LoadNum(XMLValueFromPath(xmlIn, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|In_Centrale_Termica|Lunghezza_Equivalente"))
         For i = 0 To 11

            QlsAuxRh(i) = (LUe * ULs(i) * (Teip(i) - Tae(i)) * fGiorniFunzionamentoMeseRaffrescamento((i + 1)) * 24)
            QlsAuxRh(i) = CSng(System.Math.Round(QlsAuxRh(i), 0))
            QlD(i) = QlD(i) + QlsAuxRh(i)

         Next i
      End If

      ' -- calcolo della fabbisogno negativo
      For i = 0 To 11
         If QlD(i) <> 0 Then
            QlD(i) = -1 * QlD(i)
         End If
         If QrD(i) <> 0 Then
            QrD(i) = -1 * QrD(i)
         End If
      Next i

   End Sub

   ''' <summary>
   ''' Computes one distribution subsystem's monthly losses. The four outputs are set to Nothing and
   ''' re-dimensioned on entry, so the caller's arrays are replaced by fresh zeroed ones on every
   ''' call and nothing carries over between subsystems.
   ''' </summary>
   Private Sub calcoloPerditeDistribuzione(ByVal pRecordSottosistema As Xml, ByRef pQlda() As Double, ByRef pQlrhda() As Double, ByRef pQldw() As Double, _
                                           ByRef pQlrhdw() As Double, ByRef pQdout() As Double, ByRef pHor() As Double, ByRef pHk() As Integer)
      ' -- pQlda ()--> perdite nell'ambiente
      ' -- pQlrhda ()--> perdite nell'ambiente recuperate
      ' -- pQldw ()--> perdite all'esterno
      ' -- pQlrhdw ()--> perdite all'esterno recuperate
      ' -- Uscite che forniscono le perdite calcolate.

      Dim rpImp(0 To 11) As Double
      Dim recTmp As Xml
      Dim i As Integer
      Dim h As Double
      Dim iAmbiente As Integer
      Dim rpIrr(0 To 11) As Double
      Dim tai(0 To 11) As Double
      Dim Tmi(0 To 11) As Double
      Dim temAmb As Double = 0
      Dim Qvmk As Double
      Dim btrx As Double
      Dim assorb As Double
      Dim LunTubazPers As Double
      Dim recCanale As Xml
      Dim Rdt As Double
      Dim tmp1(0 To 11) As Double
      Dim DiamTrasmTub As Single
      Dim AmbConfinante As Integer
      Dim CalcoloPer As Integer


      ' -- per lo scambio tra circuito idraulico e trasmittanza lineare
      Dim pHn(0 To 11) As Double

      pQlda = Nothing
      pQldw = Nothing
      pQlrhda = Nothing
      pQlrhdw = Nothing


      ReDim pQlda(0 To 11)
      ReDim pQldw(0 To 11)
      ReDim pQlrhda(0 To 11)
      ReDim pQlrhdw(0 To 11)
      ' Tipo_Distribuzione code 1 is air distribution, whose losses go to pQlda. Any other code is
      ' water distribution, whose losses go to pQldw.
      If LoadNum(XMLValueFromPath(pRecordSottosistema, "Tipo_Distribuzione|Codice")) = 1 Then

         ReDim rpImp(0 To 11)

         ' Air methods: code 3 applies an efficiency to pQdout; code 2 uses the tabulated loss per
         ' metre from calcoloPotenzaFrigoriferaPersa_A_2_3; code 1 sums channel by channel.
         ' Methods 2 and 1 accumulate into rpImp, which is rounded and added to pQlda after the
         ' Select.
         Select Case Val(XMLValueFromPath(pRecordSottosistema, "Metodo_Di_Calcolo|Codice"))
            Case 3
               'Case "Semplificato3"
               Rdt = LoadNum(XMLValueFromPath(pRecordSottosistema, "Rendimento"))
               If Rdt > 0 Then
                  For i = 0 To 11
                     ' For pQdout 2000 and Rdt 0.95, the loss is round(2000 * 0.05 / 0.95) = 105.
                     If pQdout(i) > 0 Then
                        pQlda(i) = pQlda(i) + System.Math.Round(pQdout(i) * ((1 - Rdt) / Rdt), 0)
                     End If
                  Next i
               End If

            Case 2
               'Case "Semplificato2"
               h = 11.574074074074074
               For i = 0 To 11
                  rpIrr(i) = pHor(i) * h
               Next i

               iAmbiente = CInt(Val(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Ubicazione|Ambiente|Codice")))
               ' Surrounding air temperature tai: code 1 takes the 12 monthly values under
               ' Temp_Ambiente; code 2 moves those values toward outdoor by btrx, so 26 with btrx
               ' 0.5 and outdoor 30 gives 28; code 3 uses outdoor; code 4 uses outdoor plus assorb
               ' * rpIrr / 25. With any other code, tai stays 0.
               Select Case iAmbiente
                  Case 1, 2
                     recTmp = XMLPointerToPath(pRecordSottosistema, "Calcolo_Semplificato|Ubicazione|Temp_Ambiente")

                     If iAmbiente = 2 Then
                        btrx = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Ubicazione|btrx"))
                     End If

                     If Not recTmp Is Nothing Then
                        For i = 0 To 11
                           ' Temp_Ambiente is read by child position 0 to 11, one child per month.
                           temAmb = LoadNum(recTmp.GetChild(i).Content)
                           If iAmbiente = 1 Then
                              ' -- conosciuta
                              tai(i) = temAmb
                           Else
                              ' -- con leggero scostamento dall'esterno
                              tai(i) = temAmb - btrx * (temAmb - DClimatici.Tmae(i))
                           End If
                        Next i
                     End If

                  Case 3
                     For i = 0 To 11
                        tai(i) = DClimatici.Tmae(i)
                     Next i
                  Case 4
                     assorb = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Ubicazione|Coefficiente_Assorbimento_Solare"))
                     For i = 0 To 11
                        tai(i) = DClimatici.Tmae(i) + assorb * (rpIrr(i) / 25)
                     Next i
               End Select


               ' AmbConfinante reads the same Ambiente code as iAmbiente and selects the table in
               ' calcoloPotenzaFrigoriferaPersa_A_2_3. The loss per metre found there is
               ' multiplied by the channel length and the month's hours.
               AmbConfinante = CInt(LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Ubicazione|Ambiente|Codice")))

               CalcoloPer = CInt(LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Calcolo_Per|Codice")))
               ' Calcolo_Per code 1 takes the equivalent diameter, and any other code the linear
               ' transmittance. The chosen value becomes the x coordinate of the table lookup.
               If CalcoloPer = 1 Then
                  ' -- Diametro equivalente
                  DiamTrasmTub = CSng(LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Diametro_Equivalente")))
               Else
                  DiamTrasmTub = CSng(LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Trasmittanza_Lineare")))
               End If

               ' -- controllo dell'altezza dell'ambiente in esame
               Dim HeightEnv As Integer = CInt(LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Altezza_Locale")))
               ' -- appoggio lunghezza canali
               LunTubazPers = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Lunghezza_Canali"))

               ' -- condizioni di calcolo della formula A.2-3
               For i = 0 To 11
                  ' -- determinazione della potenza frigorifera persa per unità di lunghezza (W/m) del canale
                  Qvmk = calcoloPotenzaFrigoriferaPersa_A_2_3(AmbConfinante, CalcoloPer, DiamTrasmTub, tai(i), HeightEnv, False)
                  ' -- calcolo del fabbisogno di raffrescamento
                  rpImp(i) = System.Math.Round(Qvmk * LunTubazPers * pHk(i), 0)
               Next i

            Case 1

               'Case "Analitico"
               h = 11.574074074074074
               For i = 0 To 11
                  rpIrr(i) = pHor(i) * h
               Next i

               iAmbiente = CInt(Val(XMLValueFromPath(pRecordSottosistema, "Calcolo_Analitico|Ubicazione|Ambiente|Codice")))
               Select Case iAmbiente
                  Case 1, 2
                     ' -- temperatura conosciuta
                     recTmp = XMLPointerToPath(pRecordSottosistema, "Calcolo_Analitico|Ubicazione|Temp_Ambiente")

                     If iAmbiente = 2 Then
                        btrx = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Analitico|Ubicazione|btrx"))
                     End If
                     If Not recTmp Is Nothing Then
                        For i = 0 To 11
                           temAmb = LoadNum(recTmp.GetChild(i).Content)

                           If iAmbiente = 1 Then
                              ' -- conosciuta
                              tai(i) = temAmb
                           Else
                              ' -- con leggero scostamento dall'esterno
                              tai(i) = temAmb - btrx * (temAmb - DClimatici.Tmae(i))
                           End If
                        Next i

                     End If
                  Case 3
                     'Case "AEsterna"
                     For i = 0 To 11
                        tai(i) = DClimatici.Tmae(i)
                     Next i

                  Case 4
                     assorb = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Analitico|Ubicazione|Coefficiente_Assorbimento_Solare"))
                     For i = 0 To 11
                        tai(i) = DClimatici.Tmae(i) + assorb * (rpIrr(i) / 25)
                     Next i

               End Select

               ' -- assegnazione della temperatura del circuito idraulico
               temAmb = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Analitico|Temperatura_Mandata_Progetto"))

               ' The channel fluid temperature Tmi is the design supply temperature for every
               ' month.
               For i = 0 To 11
                  Tmi(i) = temAmb
               Next i

               recCanale = XMLPointerToPath(pRecordSottosistema, "Calcolo_Analitico|Canali|Canale")
               ' Each Canale adds U * (tai - Tmi) * length * hours. With U 0.5, tai 30, Tmi 14, 10
               ' m and 720 hours this is 0.5 * 16 * 10 * 720 = 57600.
               Do While Not recCanale Is Nothing
                  ' -- Tmi(i) temperatura del canale
                  ' -- tai(i) temperatura ambiente
                  ' -- appoggio la trasmittanza termica
                  temAmb = LoadNum(XMLValueFromPath(recCanale, "Trasmittanza_Termica"))
                  LunTubazPers = LoadNum(XMLValueFromPath(recCanale, "Lunghezza"))
                  ' -- calcolo perdite
                  For i = 0 To 11
                     rpImp(i) = rpImp(i) + (temAmb * (tai(i) - Tmi(i)) * LunTubazPers * pHk(i))
                  Next i
                  recCanale = recCanale.NextSibling
               Loop

         End Select

         For i = 0 To 11
            pQlda(i) = pQlda(i) + System.Math.Round(rpImp(i), 0)
         Next i

      Else
         ' Water methods: code 2 reads its efficiency from Calcolo_Semplificato; code 1 delegates
         ' to CalcoloAppendiceARaffrescamento and returns directly; any other code reads
         ' Rendimento at the subsystem level.
         Select Case CInt(LoadNum(XMLValueFromPath(pRecordSottosistema, "Metodo_Di_Calcolo|Codice")))
            Case 2
               'Case "Semplificato"
               Rdt = LoadNum(XMLValueFromPath(pRecordSottosistema, "Calcolo_Semplificato|Rendimento"))

            Case 1
               'Case "Analitico"
               recTmp = XMLPointerToPath(pRecordSottosistema, "Calcolo_Analitico")
               If Not recTmp Is Nothing Then
                  CalcoloAppendiceARaffrescamento(recTmp, tmp1, pHn)
               End If

               For i = 0 To 11
                  ' The Appendix A results already carry inverted signs, and are added as they are
                  ' to the outdoor loss and its recovered part.
                  pQldw(i) = pQldw(i) + tmp1(i)
                  pQlrhdw(i) = pQlrhdw(i) + pHn(i)
               Next i

               Exit Sub

            Case Else
               ' -- Originale "Tabella 8 UNI EN 11300-2 Appendice F"
               Rdt = LoadNum(XMLValueFromPath(pRecordSottosistema, "Rendimento"))
         End Select

         ' Efficiency-based water losses use the same (1 - Rdt) / Rdt form as air method 3, and
         ' only in months with a positive load.
         If Rdt > 0 Then
            For i = 0 To 11
               If pQdout(i) > 0 Then
                  pQldw(i) = pQldw(i) + System.Math.Round(pQdout(i) * ((1 - Rdt) / Rdt), 0)
               End If
            Next i

         End If
      End If

   End Sub
   ''' <summary>Determinazione della potenza frigorifera persa per unità di lunghezza
   ''' </summary>
   ''' <param name="AmbienteConfinante"></param>
   ''' <param name="CalcoloPer"></param>
   ''' <param name="DiametroTrasmittanza"></param>
   ''' <param name="temperaturaAriaEsternaCanale"></param>
   ''' <param name="Altezza"></param>
   ''' <param name="bEsternoFunzionamento10h"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function calcoloPotenzaFrigoriferaPersa_A_2_3(ByVal AmbienteConfinante As Integer, ByVal CalcoloPer As Integer, ByVal DiametroTrasmittanza As Single, ByVal temperaturaAriaEsternaCanale As Single, ByVal Altezza As Integer, ByVal bEsternoFunzionamento10h As Boolean) As Double

      ' Two-step table lookup. Each loss row is interpolated along Din at DiametroTrasmittanza,
      ' giving one value per row in DTra; then DTra is interpolated along the temperatures in AE
      ' at temperaturaAriaEsternaCanale.
      Dim ILin As cInterpolazioneLineare = New cInterpolazioneLineare

      ' --- Variabili Temporanee all'interno della funzione
      Dim Din
      Dim DTra
      Dim pHeight2_7
      Dim pHeight2_8
      Dim pHeight2_9
      Dim pHeight2_10
      Dim pHeight2_11

      Dim i As Integer
      Dim AE

      ' Altezza 6 selects the Din abscissas for that height, and any other height uses the second
      ' set. CalcoloPer 1 and 2 choose diameter or linear-transmittance abscissas. Each set has 13
      ' points, matching the 13-entry rows.
      If Altezza = 6 Then
         Select Case CalcoloPer
            Case 1  ' -- Calcolato con il Diametro equivalente
               Din = {0.532, 0.651, 0.752, 0.921, 1.064, 1.189, 1.303, 1.407, 1.505, 1.596, 1.682, 1.843, 1.99}
            Case 2 ' -- Calcolato con la Trasmittanza Lineare 
               Din = {2.49, 3.03, 3.47, 4.23, 4.86, 5.42, 5.92, 6.39, 6.82, 7.23, 7.61, 8.33, 8.98}
         End Select
      Else
         Select Case CalcoloPer
            Case 1  ' -- Calcolato con il Diametro equivalente
               Din = {0.376, 0.461, 0.532, 0.651, 0.752, 0.841, 0.921, 0.995, 1.064, 1.128, 1.189, 1.303, 1.407}
            Case 2 ' -- Calcolato con la Trasmittanza Lineare 
               Din = {1.8, 2.18, 2.49, 3.03, 3.47, 3.87, 4.23, 4.56, 4.86, 5.15, 5.42, 5.92, 6.39}
         End Select
      End If


      ' AmbienteConfinante up to 2 uses four rows against AE 26 to 32; codes 3 and 4 use five rows
      ' against the AE lists given. Those two branches only fill the rows when
      ' bEsternoFunzionamento10h is False, which is the value calcoloPerditeDistribuzione passes.
      Select Case AmbienteConfinante
         Case Is <= 2   'MACCHINA 2-7
            AE = {26, 28, 30, 32}   ' -- Temperatura Aria Esterna
            If Altezza = 6 Then
               pHeight2_7 = {10.5, 12.7, 14.6, 17.8, 20.4, 22.8, 24.9, 26.8, 28.6, 30.4, 32, 35, 37.7}
               pHeight2_8 = {15.5, 18.8, 21.5, 26.2, 30.1, 33.6, 36.7, 39.6, 42.3, 44.8, 47.2, 51.6, 55.7}
               pHeight2_9 = {20.5, 24.8, 28.5, 34.7, 39.9, 44.4, 48.6, 52.4, 55.9, 59.3, 62.4, 68.3, 73.7}
               pHeight2_10 = {25.4, 30.9, 35.4, 43.1, 49.6, 55.3, 60.4, 65.2, 69.6, 73.7, 77.6, 84.9, 91.6}
            Else

               pHeight2_7 = {7.6, 9.1, 10.5, 12.7, 14.6, 16.3, 17.8, 19.1, 20.4, 21.6, 22.8, 24.9, 26.8}
               pHeight2_8 = {11.2, 13.5, 15.5, 18.8, 21.5, 24, 26.2, 28.2, 30.1, 31.9, 33.6, 36.7, 39.6}
               pHeight2_9 = {14.8, 17.9, 20.5, 24.8, 28.5, 31.7, 34.7, 37.4, 39.9, 42.2, 44.4, 48.6, 52.4}
               pHeight2_10 = {18.4, 22.2, 25.4, 30.9, 35.4, 39.5, 43.1, 46.5, 49.6, 52.5, 55.3, 60.4, 65.2}
            End If
         Case 3
            If Not bEsternoFunzionamento10h Then
               AE = {25, 24, 23.5, 21.5, 16}
               pHeight2_7 = {5.7, 6.9, 8, 9.7, 11.1, 12.4, 13.5, 14.6, 15.6, 16.5, 17.4, 19, 20.5}
               pHeight2_8 = {4, 4.8, 5.5, 6.7, 7.6, 8.5, 9.3, 10, 10.7, 11.3, 11.9, 13.1, 14.1}
               pHeight2_9 = {3.1, 3.7, 4.3, 5.1, 5.9, 6.6, 7.2, 7.7, 8.2, 8.8, 9.2, 10.1, 10.9}
               pHeight2_10 = New Integer(12) {}
               pHeight2_11 = New Integer(12) {}
            End If
         Case 4
            If Not bEsternoFunzionamento10h Then
               ' -- originale vedi nota A2.11
               AE = {28, 27, 26.5, 24, 18}
               pHeight2_7 = {11.2, 13.5, 15.5, 18.8, 21.5, 24, 26.2, 28.2, 30.1, 31.9, 33.6, 36.7, 39.6}
               pHeight2_8 = {9.4, 11.3, 13, 15.7, 18.5, 20.1, 22, 23.7, 25.3, 26.8, 28.2, 30.8, 33.2}

               pHeight2_9 = {8.5, 10.2, 11.7, 14.2, 16.3, 18.2, 19.9, 21.4, 22.8, 24.2, 25.5, 27.8, 30}
               pHeight2_10 = {4, 4.8, 5.5, 6.7, 7.6, 8.5, 9.3, 10, 10.7, 11.3, 11.9, 13.1, 14.1}
               pHeight2_11 = New Integer(12) {}
            End If
      End Select
      'BOX 2-8
      If AmbienteConfinante <= 2 Then
         ' -- primo caso diverso dalla sala macchine , in questo caso ci sono 4 tipi di isolamento
         ReDim DTra(0 To 3)
      Else
         ' -- terzo caso le trasmittanze 4 e cinque a seconda se sia all'esterno o all'interno
         ReDim DTra(0 To 4)
      End If
      ' -- calcolo del valore per trasmittanza isolato
      ILin.Clear()
      ' DTra has 4 entries for AmbienteConfinante up to 2 and 5 otherwise, matching the number of
      ' AE temperatures. The fifth entry is filled from pHeight2_11 only in the second case.
      ILin.LimitToInterpolation(False)
      For i = 0 To 12
         ILin.AddItem(Din(i), pHeight2_7(i))
      Next i
      DTra(0) = ILin.ResValue(DiametroTrasmittanza)

      ' -- calcolo per il valore piccolo
      ILin.Clear()
      For i = 0 To 12
         ILin.AddItem(Din(i), pHeight2_8(i))
      Next i
      DTra(1) = ILin.ResValue(DiametroTrasmittanza)

      ' -- calcolo per il valore piccolo
      ILin.Clear()
      For i = 0 To 12
         ILin.AddItem(Din(i), pHeight2_9(i))
      Next i
      DTra(2) = ILin.ResValue(DiametroTrasmittanza)

      ' -- calcolo per il valore piccolo
      ILin.Clear()
      For i = 0 To 12
         ILin.AddItem(Din(i), pHeight2_10(i))
      Next i
      DTra(3) = ILin.ResValue(DiametroTrasmittanza)


      If AmbienteConfinante > 2 Then

         ' -- calcolo per le condizioni interne
         ILin.Clear()
         For i = 0 To 12
            ILin.AddItem(Din(i), pHeight2_11(i))
         Next i
         DTra(4) = ILin.ResValue(DiametroTrasmittanza)

      End If

      ' -- calcolo del valore de Qvm ( I valori sono dipendenti nell'interpolazione all'altezza dell'ambiente climatizzato)
      ILin.Clear()
      ' The final lookup pairs AE(i) with DTra(i). For the code 3 and 4 lists, the temperatures
      ' decrease along the index.
      For i = 0 To UBound(DTra)
         ILin.AddItem(AE(i), DTra(i))
      Next i

      calcoloPotenzaFrigoriferaPersa_A_2_3 = ILin.ResValue(temperaturaAriaEsternaCanale)

   End Function

   ''' <summary>
   ''' Computes one subsystem's fan electricity (pQauxdvn) and pump electricity (pQauxdpo) per
   ''' month. Both outputs are replaced with fresh zeroed arrays on each call, so the caller can add
   ''' them subsystem by subsystem.
   ''' </summary>
   Private Sub calcoloPerditeDistribuzioneAusiliari(ByVal pRecordSottosistema As Xml, ByRef pFk() As Double, ByRef pHk() As Integer, ByRef pQauxdpo() As Double, ByRef pQauxdvn() As Double)

      Dim Fpe As Double
      Dim i As Integer
      Dim ftht As Double
      Dim aa As Integer
      Dim bFunzionamento(0 To 11) As Double


      pQauxdpo = Nothing
      pQauxdvn = Nothing


      ReDim pQauxdpo(0 To 11)
      ReDim pQauxdvn(0 To 11)
      If Val(XMLValueFromPath(pRecordSottosistema, "Tipo_Distribuzione|Codice")) = 1 Then
         ' -- distribuzione ad aria
         Fpe = LoadNum(XMLValueFromPath(pRecordSottosistema, "Fabbisogni_Elettrici|Potenza"))
         aa = LoadNum(XMLValueFromPath(pRecordSottosistema, "Fabbisogni_Elettrici|Funzionamento_Ventilatore|Codice"))

         ' Air: fan power times hours, scaled by the load factor only when the fan operating code
         ' is 3. For Fpe 200, fk 0.3 and 720 hours, code 3 gives 43200 and any other code gives
         ' 144000.
         If Fpe > 0 Then
            For i = 0 To 11
               If aa = 3 Then
                  ftht = pFk(i)
               Else
                  ftht = 1
               End If
               pQauxdvn(i) = ftht * Fpe * pHk(i)
            Next i
         End If
      Else
         ' -- distribuzione ad acqua
         If XMLValueFromPath(pRecordSottosistema, "Fabbisogni_Elettrici|Ausiliari_Presenti") = "True" Then
            Fpe = LoadNum(XMLValueFromPath(pRecordSottosistema, "Fabbisogni_Elettrici|Potenza"))
            Dim bh As Integer = LoadNum(XMLValueFromPath(pRecordSottosistema, "Fabbisogni_Elettrici|Tipo_Funzionamento|Codice"))

            If bh <> 1 Then
               For i = 0 To 11
                  bFunzionamento(i) = pFk(i)
                  If bFunzionamento(i) > 1 Then
                     bFunzionamento(i) = 1
                  End If
               Next i
            Else
               For i = 0 To 11
                  bFunzionamento(i) = 1
               Next i
            End If
            If Fpe > 0 Then
               For i = 0 To 11
                  ' These values are not rounded here; the caller rounds the summed totals.
                  pQauxdpo(i) = Fpe * bFunzionamento(i) * pHk(i)
               Next i
            End If
         End If
      End If

   End Sub


   ''' <summary>
   ''' Fills eta1 with the part-load coefficient per month. All months start at 1, and absorption
   ''' machines (code 3) keep that value. Otherwise only months with fk above 0 are recomputed
   ''' through wCoefficienteAppendiceC.
   ''' </summary>
   Private Sub coefficientiAppendiceC(ByRef peta1() As Single, ByRef pFk() As Double, ByRef recGeneratore As Xml)

      Dim xmlTmp As Chilkat.Xml = New Chilkat.Xml
      Dim Gruppo As Integer
      Dim TW As Double
      Dim TA As Double
      Dim i As Integer

      For i = 0 To 11
         peta1(i) = 1
      Next i

      ' ----------------------
      ' -- Appendice C
      If Val(XMLValueFromPath(recGeneratore, "Tipo_Circuito|Codice")) = 3 Then

         Exit Sub
      Else

         xmlTmp.LoadXmlFile(PercorsoTabelle & "\UNITS113003_AppendiceC.xml")

         ' -- controllo del gruppo
         Gruppo = wGruppoAppendiceC(recGeneratore)


         ' TA is the evaporator reference: the indoor wet-bulb air temperature when the
         ' cold-source code is 1, and the leaving water temperature otherwise.
         If Val(XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Evaporatore|Sorgente_Fredda|Codice")) = 1 Then
            ' -- sorgente fredda con il bulbo umido(1)
            TA = LoadNum(XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Evaporatore|Temperatura_Bu_Aria_Interna"))
         Else
            TA = LoadNum(XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Evaporatore|Temperatura_Acqua_Uscita"))
         End If

         ' The condenser side gives the other curve input: the monthly outdoor mean when the
         ' hot-sink code is 1, otherwise the fixed inlet water temperature.
         If Val(XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Condensatore|Pozzo_Caldo|Codice")) = 1 Then
            ' -- Temperatura di riferimento: temperatura media esterna mensile
            For i = 0 To 11
               If pFk(i) > 0 Then
                  peta1(i) = wCoefficienteAppendiceC(DClimatici.Tmae(i), TA, pFk(i), Gruppo)
               End If
            Next i
         Else
            ' -- temperatura acqua ingresso (TW)
            TW = LoadNum(XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Condensatore|Temperatura_Acqua_Ingresso"))
            For i = 0 To 11
               If pFk(i) > 0 Then
                  peta1(i) = wCoefficienteAppendiceC(TW, TA, pFk(i), Gruppo)
               End If
            Next i
         End If

         xmlTmp = Nothing
      End If


   End Sub

   ''' <summary>
   ''' Joins the condenser hot-sink code and the evaporator cold-source code as text, so condenser 1
   ''' with evaporator 2 makes "12", which is group 1. Any other combination returns the default 0,
   ''' which matches no group in wCoefficienteAppendiceC or coefficientiAppendiceD.
   ''' </summary>
   Private Function wGruppoAppendiceC(ByVal recGeneratore As Xml) As Integer

      Dim sGruppo As String = XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Condensatore|Pozzo_Caldo|Codice") _
                              & XMLValueFromPath(recGeneratore, "Condizioni_di_Riferimento|Evaporatore|Sorgente_Fredda|Codice")


      ' -- controllo del gruppo
      Select Case sGruppo
         Case "11"
            wGruppoAppendiceC = 3
         Case "12"
            wGruppoAppendiceC = 1
         Case "21"
            wGruppoAppendiceC = 4
         Case "22"
            wGruppoAppendiceC = 2
      End Select
   End Function


   ''' <summary>
   ''' Picks the two table curves that bracket the load factor and interpolates between them. Load
   ''' factors below 0.25 are raised to 0.25, which uses a single curve. For group 1 and x 0.6,
   ''' curves C.2 and C.3 are evaluated at (TWe, TA), and the result is interpolated at 0.6 between
   ''' the points (0.75, C.2 value) and (0.5, C.3 value).
   ''' </summary>
   Private Function wCoefficienteAppendiceC(ByVal valoreX As Object, ByVal valoreY As Double, ByVal CR As Double, ByVal Gruppo As Integer) As Double

      ' -- Valore X, Y --> Le condizioni al contorno per la determinazione dei coefficienti
      Dim id_curvaInf As String
      Dim id_curvaSop As String
      Dim XR As Double
      Dim XS As Double
      Dim curvaInf As Double
      Dim curvaSop As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      Dim TWe As Double = CType(valoreX, Double)
      Dim TA As Double = valoreY
      Dim x As Double = CR

      If x < 0.25 Then
         x = 0.25
      End If

      ' -- Controllo del gruppo
      Select Case Gruppo

         Case 1

            ' The cases test x against 0.25, 0.5 and 0.75 in order, so any x above 0.75, including
            ' overloaded months above 1, uses the pair for the highest band.
            Select Case x
               Case 0.25
                  id_curvaInf = "C.4"
                  id_curvaSop = "C.4"
                  XS = 0.25
                  XR = XS
               Case <= 0.5
                  id_curvaInf = "C.3"
                  id_curvaSop = "C.4"
                  XS = 0.5
                  XR = XS - 0.25
               Case <= 0.75
                  id_curvaInf = "C.2"
                  id_curvaSop = "C.3"
                  XS = 0.75
                  XR = XS - 0.25
               Case Else
                  id_curvaInf = "C.1"
                  id_curvaSop = "C.2"
                  XS = CDbl(1)
                  XR = XS - 0.25
            End Select

         Case 2

            Select Case x
               Case 0.25
                  id_curvaInf = "C.8"
                  id_curvaSop = "C.8"
                  XS = 0.25
                  XR = XS
               Case <= 0.5
                  id_curvaInf = "C.7"
                  id_curvaSop = "C.8"
                  XS = 0.5
                  XR = XS - 0.25
               Case <= 0.75
                  id_curvaInf = "C.6"
                  id_curvaSop = "C.7"
                  XS = 0.75
                  XR = XS - 0.25
               Case Else
                  id_curvaInf = "C.5"
                  id_curvaSop = "C.6"
                  XS = CDbl(1)
                  XR = XS - 0.25
            End Select

         Case 3
            Select Case x
               Case 0.25
                  id_curvaInf = "C.12"
                  id_curvaSop = "C.12"
                  XS = 0.25
                  XR = XS
               Case <= 0.5
                  id_curvaInf = "C.11"
                  id_curvaSop = "C.12"
                  XS = 0.5
                  XR = XS - 0.25
               Case <= 0.75
                  id_curvaInf = "C.10"
                  id_curvaSop = "C.11"
                  XS = 0.75
                  XR = XS - 0.25
               Case Else
                  id_curvaInf = "C.9"
                  id_curvaSop = "C.10"
                  XS = CDbl(1)
                  XR = XS - 0.25

            End Select

         Case 4
            Select Case x

               Case 0.25
                  id_curvaInf = "C.16"
                  id_curvaSop = "C.16"
                  XS = 0.25
                  XR = XS
               Case <= 0.5
                  id_curvaInf = "C.15"
                  id_curvaSop = "C.16"
                  XS = 0.5
                  XR = XS - 0.25
               Case <= 0.75
                  id_curvaInf = "C.14"
                  id_curvaSop = "C.15"
                  XS = 0.75
                  XR = XS - 0.25
               Case Else
                  id_curvaInf = "C.13"
                  id_curvaSop = "C.14"
                  XS = CDbl(1)
                  XR = XS - 0.25
            End Select
      End Select


      ' Each curve is a two-variable table lookup in CalcoloCurva; the two curve values are then
      ' placed at XS and XR for the final interpolation.
      curvaInf = CalcoloCurva(id_curvaInf, TWe, TA)
      curvaSop = CalcoloCurva(id_curvaSop, TWe, TA)

      ' -- appoggio le curve per il successivo calcolo di Y = Y(X1, Y1), Y = Y(X2, Y2)
      iLinInt.Clear()

      iLinInt.AddItem(XS, curvaInf)
      iLinInt.AddItem(XR, curvaSop)

      wCoefficienteAppendiceC = iLinInt.ResValue(x)

   End Function

   ''' <summary>
   ''' Evaluates one curve id from the table file by interpolating in two directions: along the
   ''' semicolon list of X values in child 0, then across the rows whose attribute holds the Y key.
   ''' The file is loaded again on every call. If no rec has that id, the function returns 0.
   ''' </summary>
   Private Function CalcoloCurva(ByVal id_curva As String, ByVal valore_X As Double, ByVal valore_Y As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare

      ' -- Variabili temporanee a disposizione esclusivamente alle funzioni
      Dim y1 As Double
      Dim y2 As Double
      ' -- caricamento del file di configurazione
      Dim RecordAppendiceC As Chilkat.Xml = New Chilkat.Xml
      RecordAppendiceC.LoadXmlFile(PercorsoTabelle & "\UNITS113003_AppendiceC.xml")

      ' -- 1. Ricerca della curva di riferimento
      Dim recordCurva As Xml = RecordAppendiceC.GetChildWithAttr("rec", "id", id_curva)
      Dim i As Integer
      Dim ValoreRif As Double
      Dim nUltimo As Integer
      Dim valoreVarSup As Integer
      Dim valoreVarInf As Integer
      Dim ListaVlaori As Object
      Dim posSup As Integer
      Dim posInf As Integer


      ' -- 3. Calcolo del variabile indipendente appartenente all'ingresso della formulazione

      If Not recordCurva Is Nothing Then
         nUltimo = recordCurva.NumChildren - 1
         'ci stabiliamo se le chiavi stanno salendo o scendendo
         Dim tipo As Boolean
         Dim val2 As Double
         tipo = True
         ' The key order is taken from the first two rows: keys that do not increase take the
         ' descending branch. Y is then clamped between the first and last row keys.
         ValoreRif = Val(recordCurva.GetChild(1).GetAttributeValue(0))
         val2 = Val(recordCurva.GetChild(2).GetAttributeValue(0))
         If ValoreRif < val2 Then
            tipo = False
         End If
         If tipo Then
            ' -- Caso1 il cR del valore va dal maggiore al minore
            ' -- 1.a Condizione di limitazione che fa si che il valore sia interno al massimo
            ValoreRif = Val(recordCurva.GetChild(1).GetAttributeValue(0))
            If valore_Y > ValoreRif Then
               valore_Y = ValoreRif
            End If

            ' -- 1.b Condizione di limitazione fa si che il valore sia interno al minimo
            ValoreRif = Val(recordCurva.GetChild(nUltimo).GetAttributeValue(0))
            If valore_Y < ValoreRif Then
               valore_Y = ValoreRif
            End If

            ' Descending keys: the first row whose key is below Y becomes valoreVarSup, and the
            ' row before it valoreVarInf. With keys 30, 25, 20 and Y 27 this gives rows 2 and 1.
            ' An exact key match uses that row twice.
            valoreVarSup = 1
            valoreVarInf = 1

            ' -- 2. Identificazione del valore limite
            For i = 1 To nUltimo
               ValoreRif = Val(recordCurva.GetChild(i).GetAttributeValue(0))
               If ValoreRif = valore_Y Then
                  ' -- estremi uguali non si lavora per interpolazione
                  valoreVarSup = i
                  valoreVarInf = i
                  Exit For
               ElseIf ValoreRif < valore_Y Then
                  valoreVarSup = i
                  valoreVarInf = i - 1
                  If Not valoreVarInf < 1 Then
                     Exit For
                  Else
                     valoreVarInf = 1
                     Exit For
                  End If
               End If
            Next
         Else
            ' -- Caso2 il cR del valore va dal minore al maggiore
            ' -- 1.a Condizione di limitazione che fa si che il valore sia interno al minimo
            ValoreRif = Val(recordCurva.GetChild(1).GetAttributeValue(0))
            If valore_Y < ValoreRif Then
               valore_Y = ValoreRif
            End If
            ' -- 1.b Condizione di limitazione fa si che il valore sia interno al massimo
            ValoreRif = Val(recordCurva.GetChild(nUltimo).GetAttributeValue(0))
            If valore_Y > ValoreRif Then
               valore_Y = ValoreRif
            End If

            ' -- 2. Identificazione del valore limite
            valoreVarSup = nUltimo
            valoreVarInf = nUltimo

            For i = nUltimo To 1 Step -1
               ValoreRif = Val(recordCurva.GetChild(i).GetAttributeValue(0))
               If ValoreRif = valore_Y Then
                  ' -- estremi uguali non si lavora per interpolazione
                  valoreVarSup = i
                  valoreVarInf = i
                  Exit For
               ElseIf ValoreRif < valore_Y Then
                  valoreVarSup = i
                  valoreVarInf = i + 1
                  If Not valoreVarInf < 1 Then
                     Exit For
                  Else
                     valoreVarInf = 1
                     Exit For
                  End If
               End If
            Next
         End If


         ' -- lista dei valori della variabile indipendente
         ListaVlaori = Split(recordCurva.GetChild(0).GetAttributeValue(0), ";")

         ' -- 4. ricerca del valore minore e maggiore della variable indipendente
         posInf = CInt(ListaVlaori(0))
         posSup = CInt(ListaVlaori(UBound(ListaVlaori)))

         ' -- 4. Condizioni di limitazione della curva al valori estremi
         If valore_X < posInf Then
            valore_X = posInf
         End If

         If valore_X > posSup Then
            valore_X = posSup
         End If

         ' Scanning the columns from the end, the first X value below the input gives posInf, and
         ' the next column gives posSup. With X values 15, 20, 25, 30 and input 22, columns 1 and
         ' 2 are used. An exact match, or the last column, uses one column twice.
         For i = UBound(ListaVlaori) To 0 Step -1
            ValoreRif = CDbl(ListaVlaori(i))
            If ValoreRif = valore_X Then
               ' -- estremi uguali non si lavora per interpolazione
               posInf = i
               posSup = i
               Exit For
            ElseIf valore_X > ValoreRif Then
               posInf = i
               ' -- Interpolazione
               If Not (i < UBound(ListaVlaori)) Then
                  posSup = i
                  Exit For
               End If
               posSup = i + 1
               Exit For
            End If
         Next


         ' -- 5. Calcolo della PrimaBeta lineare
         iLinInt.Clear()
         ' Each row is interpolated along X between its posInf and posSup values, giving y1 for
         ' valoreVarSup and y2 for valoreVarInf. The final step interpolates y1 and y2 by their
         ' row keys at the clamped Y.
         iLinInt.AddItem(ListaVlaori(posInf), CDbl(Val(Split(recordCurva.GetChild(valoreVarSup).Content, ";", , CompareMethod.Text)(posInf))))
         iLinInt.AddItem(ListaVlaori(posSup), CDbl(Val(Split(recordCurva.GetChild(valoreVarSup).Content, ";", , CompareMethod.Text)(posSup))))

         y1 = iLinInt.ResValue(valore_X)

         ' -- 6. Calcolo della SecondaBeta lineare
         iLinInt.Clear()
         iLinInt.AddItem(ListaVlaori(posInf), CDbl(Val(Split(recordCurva.GetChild(valoreVarInf).Content, ";", , CompareMethod.Text)(posInf))))
         iLinInt.AddItem(ListaVlaori(posSup), CDbl(Val(Split(recordCurva.GetChild(valoreVarInf).Content, ";", , CompareMethod.Text)(posSup))))
         y2 = iLinInt.ResValue(valore_X)

         iLinInt.Clear()
         iLinInt.AddItem(CDbl(Val(recordCurva.GetChild(valoreVarSup).GetAttributeValue(0))), y1)
         iLinInt.AddItem(CDbl(Val(recordCurva.GetChild(valoreVarInf).GetAttributeValue(0))), y2)
         iLinInt.Xdescending(True)

         ' -- appoggio finale condiviso valore_X fisso
         CalcoloCurva = iLinInt.ResValue(valore_Y)
      End If

   End Function

#End Region

   ''' <summary>
   ''' Sets the six correction factors by machine group. All start at 1, so a missing
   ''' Coefficienti_Di_Correzione record, or a group with no case, leaves them at 1. Groups 3 and 4
   ''' read D_1 to D_10, and groups 1 and 2 read D_11 to D_21, each through the matching
   ''' wCoefficiente function.
   ''' </summary>
   Private Sub coefficientiAppendiceD(ByRef eta2 As Double, ByRef eta3 As Double, ByRef eta4 As Double, ByRef eta5 As Double, ByRef eta6 As Double, ByRef eta7 As Double, _
                                      ByRef recGeneratore As Xml)

      eta2 = 1
      eta3 = 1
      eta4 = 1
      eta5 = 1
      eta6 = 1
      eta7 = 1
      ' ----------------------
      ' -- Appendice D
      Dim recTmp1 As Xml = XMLPointerToPath(recGeneratore, "Coefficienti_Di_Correzione")
      If Not recTmp1 Is Nothing Then
         Select Case wGruppoAppendiceC(recGeneratore)
            Case 3  ' gruppo chiller

               eta2 = wCoefficiente_D1_D5(recTmp1.FindChild("D_1").GetAttributeValue(0))
               eta3 = wCoefficiente_D2_D6(LoadNum(recTmp1.FindChild("D_2").GetAttributeValue(0)))
               eta4 = wCoefficiente_D3_D7(LoadNum(recTmp1.FindChild("D_3").GetAttributeValue(0)))
               ' Sound-attenuating baffles replace the D_4 lookup with a fixed 0.93.
               If recTmp1.FindChild("Setti_Insonorizzanti").GetAttributeValue(0) = "True" Then
                  eta5 = 0.93
               Else
                  eta5 = wCoefficiente_D4(LoadNum(recTmp1.FindChild("D_4").GetAttributeValue(0)))
               End If

            Case 4

               'Case "GruppoCondens"
               ' -- motocondensante evaporazione ad aria (condensazione ad aria evaporazione ad aria)
               ' --- Vedi tabella D 28
               eta2 = wCoefficiente_D1_D5(recTmp1.FindChild("D_5").GetAttributeValue(0))
               eta3 = wCoefficiente_D2_D6(LoadNum(recTmp1.FindChild("D_6").GetAttributeValue(0)))
               eta4 = wCoefficiente_D3_D7(LoadNum(recTmp1.FindChild("D_7").GetAttributeValue(0)))

               ' When the pressure valve is flagged True, eta5 to eta7 keep their value of 1.
               If recTmp1.FindChild("Valvola_Pressostatica").GetAttributeValue(0) <> "True" Then
                  eta5 = wCoefficiente_D8(LoadNum(recTmp1.FindChild("D_8").GetAttributeValue(0)))
                  eta6 = wCoefficiente_D9_D20(LoadNum(recTmp1.FindChild("D_9").GetAttributeValue(0)))
                  eta7 = wCoefficiente_D10_D21(LoadNum(recTmp1.FindChild("D_10").GetAttributeValue(0)))
               End If
            Case 1

               'Case "gruppoEvapor"
               ' ---  Tabella D 11
               eta2 = wCoefficiente_D11_D16(LoadNum(recTmp1.FindChild("D_11").GetAttributeValue(0)))
               eta3 = wCoefficiente_D12_D17(LoadNum(recTmp1.FindChild("D_12").GetAttributeValue(0)))
               eta4 = wCoefficiente_D13_D18(LoadNum(recTmp1.FindChild("D_13").GetAttributeValue(0)))

               If recTmp1.FindChild("Setti_Insonorizzanti").GetAttributeValue(0) = "True" Then
                  eta5 = 0.93
               Else
                  eta5 = wCoefficiente_D14(LoadNum(recTmp1.FindChild("D_14").GetAttributeValue(0)))
               End If
               ' Group 1 sets eta6 from D_15 and leaves eta7 at 1.
               eta6 = wCoefficiente_D15(LoadNum(recTmp1.FindChild("D_15").GetAttributeValue(0)))

            Case 2
               ' -- Motocondensante evaporazione ad acqua vedi tabella D 34
               eta2 = wCoefficiente_D11_D16(LoadNum(recTmp1.FindChild("D_16").GetAttributeValue(0)))
               eta3 = wCoefficiente_D12_D17(LoadNum(recTmp1.FindChild("D_17").GetAttributeValue(0)))
               eta4 = wCoefficiente_D13_D18(LoadNum(recTmp1.FindChild("D_18").GetAttributeValue(0)))

               If recTmp1.FindChild("Valvola_Pressostatica").GetAttributeValue(0) <> "True" Then
                  eta5 = wCoefficiente_D19(LoadNum(recTmp1.FindChild("D_19").GetAttributeValue(0)))
                  eta6 = wCoefficiente_D9_D20(LoadNum(recTmp1.FindChild("D_20").GetAttributeValue(0)))
                  eta7 = wCoefficiente_D10_D21(LoadNum(recTmp1.FindChild("D_21").GetAttributeValue(0)))
               End If
         End Select
      End If

   End Sub


#Region "Coefficienti Appendice D"
   ''' <summary>
   ''' Maps fan speed codes 1, 2 and 3 to 1, 0.99 and 0.98. Any other code leaves the function's
   ''' default of 0, which makes the generator efficiency product 0.
   ''' </summary>
   Private Function wCoefficiente_D1_D5(ByVal velocitaVentilatore As String) As Double

      Select Case Val(velocitaVentilatore)
         Case 1
            wCoefficiente_D1_D5 = 1
         Case 2
            wCoefficiente_D1_D5 = 0.99
         Case 3
            wCoefficiente_D1_D5 = 0.98
      End Select

   End Function

   Private Function wCoefficiente_D10_D21(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      ' Inputs below 10 return 1. From 10 upward the value comes from the three points at 10, 20
      ' and 30, so 15 gives about 0.990.
      If PX < 10 Then
         wCoefficiente_D10_D21 = 1
      Else
         iLinInt.LimitToInterpolation(True)
         iLinInt.AddItem(10, 0.991)
         iLinInt.AddItem(20, 0.989)
         iLinInt.AddItem(30, 0.985)
         wCoefficiente_D10_D21 = iLinInt.ResValue(PX)
      End If

   End Function

   Private Function wCoefficiente_D11_D16(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      ' Interpolated from four points; for example, 5.5 falls midway between 1 and 1.01 and gives
      ' 1.005.
      iLinInt.LimitToInterpolation(True)
      iLinInt.AddItem(4, 0.99)
      iLinInt.AddItem(5, 1)
      iLinInt.AddItem(6, 1.01)
      iLinInt.AddItem(7, 1.03)
      wCoefficiente_D11_D16 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D12_D17(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Five points on the input axis: 0.04403 gives exactly 1, and larger inputs lower the
      ' factor.
      iLinInt.AddItem(0.02202, 1.007)
      iLinInt.AddItem(0.04403, 1)
      iLinInt.AddItem(0.08806, 0.986)
      iLinInt.AddItem(0.13209, 0.974)
      iLinInt.AddItem(0.17612, 0.95)
      wCoefficiente_D12_D17 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D13_D18(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      ' Outside 10 to 30 the factor is 1. Inside that range, 25 gives about 0.973, midway between
      ' 0.977 and 0.969.
      If PX < 10 Or PX > 30 Then
         wCoefficiente_D13_D18 = 1
      Else
         iLinInt.LimitToInterpolation(True)
         iLinInt.AddItem(10, 0.986)
         iLinInt.AddItem(20, 0.977)
         iLinInt.AddItem(30, 0.969)
         wCoefficiente_D13_D18 = iLinInt.ResValue(PX)
      End If

   End Function

   Private Function wCoefficiente_D14(ByVal PX As Double) As Double
      ' -- Scheda F
      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Points from 80 to 120: 100 gives 1, and 95 gives 0.99.
      iLinInt.AddItem(80, 0.96)
      iLinInt.AddItem(90, 0.98)
      iLinInt.AddItem(100, 1)
      iLinInt.AddItem(110, 1.02)
      iLinInt.AddItem(120, 1.03)
      wCoefficiente_D14 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D15(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      ' Outside 10 to 50 the factor is 1. Inside, 35 lies midway between 0.908 and 0.866 and gives
      ' 0.887.
      If PX < 10 Or PX > 50 Then
         wCoefficiente_D15 = 1
      Else
         iLinInt.LimitToInterpolation(True)
         iLinInt.AddItem(10, 0.974)
         iLinInt.AddItem(15, 0.953)
         iLinInt.AddItem(20, 0.937)
         iLinInt.AddItem(30, 0.908)
         iLinInt.AddItem(40, 0.866)
         iLinInt.AddItem(50, 0.801)
         wCoefficiente_D15 = iLinInt.ResValue(PX)
      End If

   End Function


   Private Function wCoefficiente_D19(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Eight points from 3 to 10: 5 gives 1, and 5.5 gives 0.983.
      iLinInt.AddItem(3, 1.047)
      iLinInt.AddItem(4, 1.021)
      iLinInt.AddItem(5, 1)
      iLinInt.AddItem(6, 0.966)
      iLinInt.AddItem(7, 0.956)
      iLinInt.AddItem(8, 0.929)
      iLinInt.AddItem(9, 0.907)
      iLinInt.AddItem(10, 0.88)
      wCoefficiente_D19 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D2_D6(ByVal PX As Double) As Double
      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Points from 3 to 50: 7.5 gives 1, and 12.5 gives 0.965.
      iLinInt.AddItem(3, 1.04)
      iLinInt.AddItem(7.5, 1)
      iLinInt.AddItem(10, 0.975)
      iLinInt.AddItem(15, 0.955)
      iLinInt.AddItem(20, 0.94)
      iLinInt.AddItem(30, 0.915)
      iLinInt.AddItem(40, 0.875)
      iLinInt.AddItem(50, 0.81)
      wCoefficiente_D2_D6 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D3_D7(ByVal PX As Double) As Double
      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Same points as wCoefficiente_D14, so 110 gives 1.02.
      iLinInt.AddItem(80, 0.96)
      iLinInt.AddItem(90, 0.98)
      iLinInt.AddItem(100, 1)
      iLinInt.AddItem(110, 1.02)
      iLinInt.AddItem(120, 1.03)
      wCoefficiente_D3_D7 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D4(ByVal PX As Double) As Double
      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Points from 80 to 120; 85 gives 0.955.
      iLinInt.AddItem(80, 0.94)
      iLinInt.AddItem(90, 0.97)
      iLinInt.AddItem(100, 1)
      iLinInt.AddItem(110, 1.02)
      iLinInt.AddItem(120, 1.04)
      wCoefficiente_D4 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D8(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Three points; 115 lies midway between 100 and 130 and gives 1.025.
      iLinInt.AddItem(65, 0.91)
      iLinInt.AddItem(100, 1)
      iLinInt.AddItem(130, 1.05)
      wCoefficiente_D8 = iLinInt.ResValue(PX)

   End Function

   Private Function wCoefficiente_D9_D20(ByVal PX As Double) As Double

      Dim iLinInt As cInterpolazioneLineare = New cInterpolazioneLineare
      iLinInt.LimitToInterpolation(True)
      ' Same abscissas as wCoefficiente_D12_D17 but with steeper values; 0.08806 gives 0.961.
      iLinInt.AddItem(0.02202, 1.006)
      iLinInt.AddItem(0.04403, 1)
      iLinInt.AddItem(0.08806, 0.961)
      iLinInt.AddItem(0.13209, 0.934)
      iLinInt.AddItem(0.17612, 0.907)
      wCoefficiente_D9_D20 = iLinInt.ResValue(PX)

   End Function

#End Region

End Module
