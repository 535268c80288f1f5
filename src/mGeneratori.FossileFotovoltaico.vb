' Computes the monthly energy balance of a precalculated fossil generator and the monthly output
' of a photovoltaic system, both from XML nodes read with Chilkat. gPrecalcolatoFossile turns type
' and correction codes into one full-load efficiency and applies it, together with an
' auxiliary-power rate, to the combined heating and hot-water demand. It splits the results back
' with the Ph/Pw shares, derives primary energy, CO2 and fuel quantity, and stores them in two
' Sottosistema objects that it registers in the zone or plant Gen collections under the generator
' guid. It then clears the demand arrays it served and adds its auxiliary energy into the caller's
' totals. gSolareFotovoltaico computes monthly production from module, system and irradiance data
' and writes it back into the XML. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text

Partial Module mGeneratori

    ''' <summary>
    ''' Reads one generator node and produces two results: xttg for heating and xttg2 for hot water.
    ''' The steps run in a fixed order. It reads the fuel data, builds one full-load efficiency from
    ''' the type and correction codes, derives monthly losses and auxiliary energy from the combined
    ''' demand, splits them back with Ph/Pw, then converts them to primary energy, CO2 and fuel.
    ''' QgnOutH/QgnOutW and QAUxH/QAUxW are the caller's arrays, so the writes into them at the end
    ''' are visible to the caller.
    ''' </summary>
    Private Sub gPrecalcolatoFossile(ByVal xmlG As Chilkat.Xml, _
                                     ByVal QgnOutH() As Double, ByVal QgnOutW() As Double, _
                                     ByVal QAUxH() As Double, ByVal QAUxW() As Double, _
                                     ByVal poggetto As String, ByVal sguid As String)

        ' ====================================================================================================================================
        ' ===               GENERATORI PRECALCOLATI secondo UNI TS 11300-2
        ' ====================================================================================================================================

        Dim codUtilizzo As Integer

        ' Each monthly array runs from index 0 to 11, one slot per month. Every loop below also
        ' reads the input arrays over that same range.
        Dim CO2emH() As Double = New Double(11) {}
        Dim CO2emW() As Double = New Double(11) {}

        Dim QPdelH_GEN() As Double = New Double(11) {}
        Dim QPdelW_GEN() As Double = New Double(11) {}

        Dim QAuxH_GEN() As Double = New Double(11) {}
        Dim QAuxW_GEN() As Double = New Double(11) {}

        Dim Qgnlt_H() As Double = New Double(11) {}
        Dim Qgnlt_W() As Double = New Double(11) {}

        Dim QgnOutH_NEC() As Double = New Double(11) {}
        Dim QgnOutW_NEC() As Double = New Double(11) {}

        Dim Ph() As Single = New Single(11) {}
        Dim Pw() As Single = New Single(11) {}

        Dim CO2emH_DE() As Double = New Double(11) {}
        Dim CO2emW_DE() As Double = New Double(11) {}

        Dim Comb_Quantita_H() As Double = New Double(11) {}
        Dim Comb_Quantita_W() As Double = New Double(11) {}

        Dim OreMese() As Double = New Double(11) {}
        Dim QgnOutTot() As Double = New Double(11) {}

        Dim PCI_Fossile, fp_El, fpnren, fpren As Single

        Dim QPdel_H_DE() As Double = New Double(11) {}
        Dim QPren_H_DE() As Double = New Double(11) {}
        Dim QPtot_H_DE() As Double = New Double(11) {}
        Dim QPren_EL_H() As Double = New Double(11) {}
        Dim QPdel_EL_H() As Double = New Double(11) {}
        Dim Qel_H() As Double = New Double(11) {}
        Dim QPdel_W_DE() As Double = New Double(11) {}
        Dim QPren_W_DE() As Double = New Double(11) {}
        Dim QPtot_W_DE() As Double = New Double(11) {}
        Dim QPren_EL_W() As Double = New Double(11) {}
        Dim QPdel_EL_W() As Double = New Double(11) {}
        Dim Qel_W() As Double = New Double(11) {}


        Dim xmlGen As New Chilkat.Xml

        Dim kemel As Double
        Dim sguidg As String

        ' When the guid attribute is missing, a new one is written into the generator node, so the
        ' XML keeps it. That guid is the key used when the subsystems are added to the Gen
        ' collections at the end.
        If (xmlG.GetAttrValue("guid") Is Nothing) Then
            sguidg = common.getGUID()
            xmlG.AddAttribute("guid", sguidg)
        Else
            sguidg = xmlG.GetAttrValue("guid")
        End If

        Dim xttg As New Sottosistema
        Dim xttg2 As New Sottosistema

        Dim sDescrGen As String

        ' Without a Descrizione child, the fixed label is used for both subsystems.
        If Not xmlG.FindChild("Descrizione") Is Nothing Then
            sDescrGen = xmlG.FindChild("Descrizione").Content
        Else
            sDescrGen = "Generatore di calore"
        End If

        xttg.Descrizione = sDescrGen
        xttg2.Descrizione = sDescrGen

        ' xttg and xttg2 receive the same identification data. They differ only in which service's
        ' figures are stored into them further down.
        xttg.TipoCod = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Codice"))
        xttg.TipoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Descrizione")
        xttg.UtilizzoCod = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        xttg.UtilizzoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        xttg.SpecificaTecnica = mFunctionXml.XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        xttg2.TipoCod = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Codice"))
        xttg2.TipoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Descrizione")
        xttg2.UtilizzoCod = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        xttg2.UtilizzoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        xttg2.SpecificaTecnica = mFunctionXml.XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        Dim xmlVett As Chilkat.Xml
        xmlVett = xmlG.FindChild("Vettore_Energetico")
        ' If Vettore_Energetico is absent, the Vett fields keep whatever Sottosistema starts with.
        ' A PCI not above zero then skips the fuel-quantity step below.
        If Not xmlVett Is Nothing Then
            ' Inside the vector node each child is dereferenced directly, so every one of these
            ' tags must be present.
            xttg.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            xttg.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            xttg.Vett.TipoCombId192 = mGlobalFunctions.LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            xttg.Vett.fpnren = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            xttg.Vett.fpren = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            xttg.Vett.fCo2 = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)

            xttg.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            ' PCI is stored multiplied by 1000, e.g. 9.5 becomes 9500. Fuel quantity is later
            ' delivered energy divided by this value.
            xttg.Vett.PCI = mGlobalFunctions.LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            xttg2.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            xttg2.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            xttg2.Vett.TipoCombId192 = mGlobalFunctions.LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            xttg2.Vett.fpnren = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            xttg2.Vett.fpren = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            xttg2.Vett.fCo2 = mGlobalFunctions.LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)

            xttg2.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            xttg2.Vett.PCI = mGlobalFunctions.LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

        End If


        fpnren = xttg.Vett.fpnren
        fpren = xttg.Vett.fpren

        kemel = xttg.Vett.fCo2
        PCI_Fossile = xttg.Vett.PCI

        ' tipoComb is compared with "0" below. That test decides whether renewable primary energy
        ' goes to the electric _EL arrays or to the _DE arrays.
        Dim tipoComb As String = xttg.Vett.TipoCombId192

        ' fp_El is the total conversion factor and is stored as fptot, e.g. fpnren 1.05 plus fpren
        ' 0 gives 1.05.
        fp_El = fpnren + fpren

        ' The arrays are replaced by fresh zero-filled ones before wRapportoFabbisogno writes into
        ' Ph and Pw.
        QgnOutTot = Nothing
        Comb_Quantita_H = Nothing
        Comb_Quantita_W = Nothing
        Ph = Nothing
        Pw = Nothing

        QgnOutTot = New Double(11) {}
        Comb_Quantita_H = New Double(11) {}
        Comb_Quantita_W = New Double(11) {}
        Ph = New Single(11) {}
        Pw = New Single(11) {}

        ' Losses and auxiliary energy are computed on this combined heating plus hot-water demand
        ' and shared back later by Ph/Pw.
        For i As Integer = 0 To 11
            QgnOutTot(i) = QgnOutH(i) + QgnOutW(i)
        Next

        ' This fills Ph and Pw, which are used below as the per-month heating and hot-water
        ' multipliers.
        Call wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, 3)

        ' codUtilizzo is read from the same path as UtilizzoCod. It decides which subsystems get
        ' filled and registered, and which demand arrays get cleared.
        codUtilizzo = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))


        ' calcolo delle ore del mese
        For i As Integer = 0 To 11
            ' GGMese gives days per month, so a 31-day month gives 744 hours. The hour count
            ' guards the auxiliary formula against zero-hour months.
            OreMese(i) = GGMese(i) * 24
        Next


        '======================================================================================================================
        '        DETERMINAZIONE DEL TIPO DI GENERATORE E RICERCA DEL RENDIMENTO NOMINALE A PIENO CARICO
        '======================================================================================================================

        ' --- ricerca rendimento nominale a pieno carico [Pn=Potenza nominale]

        Dim temp_ingr(11) As Double

        With xmlG
            ' Codice values are shifted down by one into zero-based indices, so Codice 1 gives
            ' type 0. The same shift is applied to the three correction codes below.
            Dim n_tipo_generatore As Integer = CDbl(.SearchForTag(Nothing, "Classificazione_Generatore").GetChildContent("Codice")) - 1

            Dim xmlTmp_T As Chilkat.Xml

            Dim xmlFattoriCorrezione As Chilkat.Xml

            xmlTmp_T = .SearchForTag(Nothing, "Dati_Generali")
            ' Pn is Potenza_Termica_Utile times 1000, e.g. 24 becomes 24000.
            Dim Pn As Double = LoadNum(xmlTmp_T.GetChildContent("Potenza_Termica_Utile")) * 1000
            Dim Pausi As Double = LoadNum(xmlTmp_T.GetChildContent("Potenza_Ausiliari_Potenza_Nominale"))
            Dim Pausi_nom As Double

            ' With a primary pump, the term 100 + 2·(Pn/1000) is added to the auxiliary power. Pn
            ' 24000 gives 148, so Pausi 0 yields Pausi_nom 148, the value used in the Qaux example
            ' below.
            If (LoadBool(xmlTmp_T.GetChildContent("Presenza_Pompa_Primaria"))) Then
                Dim Pausi_nom1 As Double = 100 + 2.0 * ((Pn / 1000) ^ 1)
                Pausi_nom = Pausi + Pausi_nom1
            Else
                Pausi_nom = Pausi
            End If

            xmlFattoriCorrezione = .SearchForTag(Nothing, "Fattori_Di_Correzione")
            ' Each Codice minus one, so code 1 means index 0. fc_Tacqua and fc_DT select the
            ' return-water correction, and fc_potenze selects the nominal-power correction.
            Dim fc_potenze As Integer = CDbl(xmlFattoriCorrezione.SearchForTag(Nothing, "Rapporto_Potenze").GetChildContent("Codice")) - 1
            Dim fc_DT As Integer = CDbl(xmlFattoriCorrezione.SearchForTag(Nothing, "DT_Fumi_Acqua").GetChildContent("Codice")) - 1
            Dim fc_Tacqua As Integer = CDbl(xmlFattoriCorrezione.SearchForTag(Nothing, "Temperatura_Ritorno_In_Caldaia").GetChildContent("Codice")) - 1
            ' These Boolean flags choose which of the per-type correction points are added into
            ' cor_rend_pc_1 further down.
            Dim fc_Techn As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Gen_Antecedente_Al_1996"))
            Dim fc_exstall As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Gen_Installato_Esterno"))
            Dim fc_Econd_est As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Gen_Condensazione_accumulo_Esterno"))
            Dim fc_Camino10m As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Camino_Maggiore_10m"))
            Dim fc_Tmedcald As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Temperatura_Media_caldaia"))
            Dim fc_gen_mono As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Generatore_Monostadio"))
            Dim fc_chiu_aria As Boolean = LoadBool(xmlFattoriCorrezione.GetChildContent("Assenza_Chiusura_Aria_Comburente"))

            ' Determinazione temperatura ingresso generatore
            If fc_exstall Then
                ' temp_ingr takes the monthly outdoor temperature Tmae for an outdoor installation
                ' and 20 for every month otherwise.
                For i As Integer = 0 To 11
                    temp_ingr(i) = DClimatici.Tmae(i)
                Next
            Else
                For i As Integer = 0 To 11
                    temp_ingr(i) = 20
                Next
            End If

            ' Determinazione del rendimento a pieno carico a seconda del tipo di generatore
            Dim rend_PC_B As Integer

            ' Caldaia standard 1 fascio di tubi
            If n_tipo_generatore = 0 Then
                ' Base full-load efficiency in percent per type index. Index 5 matches no branch
                ' here and keeps the Integer default 0 unless the fc_DT step below assigns a
                ' value.
                rend_PC_B = 88

                ' Caldaia standard 2 o 3 fasci di tibi
            ElseIf n_tipo_generatore = 1 Then
                rend_PC_B = 90

                ' Caldaia standard ad acqua calda
            ElseIf n_tipo_generatore = 2 Then
                rend_PC_B = 93

                ' Macchina frigo
            ElseIf n_tipo_generatore = 3 Then
                rend_PC_B = 88

                ' pompa di calore
            ElseIf n_tipo_generatore = 4 Then
                rend_PC_B = 90

                ' Caldaia solidi biomassa
            ElseIf n_tipo_generatore = 6 Or n_tipo_generatore = 7 Then
                rend_PC_B = 90

                ' Gen. aria calda condensazione
            ElseIf n_tipo_generatore = 8 Or n_tipo_generatore = 9 Then
                rend_PC_B = 93

                ' caldaia radiante bassa temperatura
            ElseIf n_tipo_generatore = 10 Then
                rend_PC_B = 100

            End If

            ' Determinazione fattore correzione relativo a c_temp°
            Dim c_pot_nomin As Integer
            Dim c_temp_ingr As Integer
            Dim c_ris_negativa_Tmae As Integer
            Dim c_durata_funz_res As Integer
            Dim c_ris_negativa_UA As Integer
            Dim c_chiusura_aria As Integer

            ' c_temp_ingr_mot rappresenta la correzione per diminuzione temperatura ingresso acqua quando il corpo continua a funzionare 
            'dopo lo spegnimento del gruppo bollitore
            Dim c_temp_ingr_mot As Integer

            ' Sets the per-type correction points, each added later only if its flag is set. Case
            ' 5 does not assign c_durata_funz_res or c_temp_ingr_mot, which stay 0. fc_Techn
            ' lowers the base to 84 for types 0 and 1 and to 86 for types 3 and 4.
            Select Case n_tipo_generatore
                Case 0, 1
                    c_ris_negativa_Tmae = -9
                    c_temp_ingr = -2
                    c_ris_negativa_UA = -2
                    c_durata_funz_res = 0
                    c_chiusura_aria = 0
                    c_temp_ingr_mot = 0

                    If fc_Techn = True Then rend_PC_B = 84
                    '_______________________________________________________________________________________________
                Case 2
                    c_ris_negativa_Tmae = -4
                    c_temp_ingr = 0
                    c_ris_negativa_UA = -1
                    c_durata_funz_res = 0
                    c_chiusura_aria = 0
                    c_temp_ingr_mot = 0

                Case 3, 4
                    c_ris_negativa_Tmae = -1
                    c_temp_ingr = 0
                    c_ris_negativa_UA = -1
                    c_durata_funz_res = -1
                    c_chiusura_aria = -2
                    c_temp_ingr_mot = 0

                    If fc_Techn = True Then rend_PC_B = 86
                    '_______________________________________________________________________________________________
                Case 5
                    c_pot_nomin = 0
                    c_ris_negativa_Tmae = -1
                    c_temp_ingr = 0
                    c_ris_negativa_UA = 0
                    c_chiusura_aria = 0

                Case 6, 7
                    c_pot_nomin = 0
                    c_ris_negativa_Tmae = -3
                    c_temp_ingr = 0
                    c_ris_negativa_UA = 0
                    c_durata_funz_res = 0
                    c_chiusura_aria = 0
                    c_temp_ingr_mot = 0

                Case 8, 9
                    c_pot_nomin = 0
                    c_ris_negativa_Tmae = -2
                    c_temp_ingr = 0
                    c_ris_negativa_UA = 0
                    c_durata_funz_res = 0
                    c_chiusura_aria = 0
                    c_temp_ingr_mot = 0

                Case 10
                    c_pot_nomin = 0
                    c_ris_negativa_Tmae = -1
                    c_temp_ingr = 0
                    c_ris_negativa_UA = 0
                    c_durata_funz_res = 0
                    c_chiusura_aria = 0
                    c_temp_ingr_mot = 0

            End Select
            ' Fine select case

            ' FINE DETERMINAZIONE DEL TIPO DI GENERATORE E DEL RENDIMENTO NOMINALE A PIENO CARICO
            ' ================================================================================================================================================================ 

            ' ================================================================================================================================================================ 
            '--------------------------------------------------------------------------------------------------------------------------
            ' RICERCA FATTORI DI CORREZIONE 
            '--------------------------------------------------------------------------------------------------------------------------

            ' determinazione corr. temperatura acqua di ritorno
            Select Case fc_Tacqua
                ' The return-temperature index and the flue-water DT index together pick
                ' c_temp_ingr_mot, replacing the per-type value. For example, fc_Tacqua 2 with
                ' fc_DT 1 gives -3, while fc_Tacqua 0 gives no correction.
                Case 0
                    c_temp_ingr_mot = 0
                Case 1
                    Select Case fc_DT
                        Case 0
                            c_temp_ingr_mot = -4
                        Case 1
                            c_temp_ingr_mot = -2
                        Case 2
                            c_temp_ingr_mot = -1
                    End Select
                Case 2
                    Select Case fc_DT
                        Case 0
                            c_temp_ingr_mot = -6
                        Case 1
                            c_temp_ingr_mot = -3
                        Case 2
                            c_temp_ingr_mot = -2
                    End Select
                Case 3
                    Select Case fc_DT
                        Case 0
                            c_temp_ingr_mot = -7
                        Case 1
                            c_temp_ingr_mot = -4
                        Case 2
                            c_temp_ingr_mot = -3
                    End Select
            End Select
            ' determinazione corr. potenza nominale
            Select Case fc_potenze
                ' The nominal-power correction grows with fc_potenze and is zero for types 5 to
                ' 10. For example, type 1 with fc_potenze 2 gives -6.
                Case 0
                    c_pot_nomin = 0
                Case 1
                    Select Case n_tipo_generatore ' ---------- tipol. gen-------------                  
                        Case 0, 1, 2
                            c_pot_nomin = -2
                        Case 3, 4
                            c_pot_nomin = -1
                        Case 5, 6, 7, 8, 9, 10
                            c_pot_nomin = 0
                    End Select
                    '_______________________________________________________________________________________________
                Case 2
                    Select Case n_tipo_generatore ' ---------- tipol. gen-------------                  
                        Case 0, 1
                            c_pot_nomin = -6
                        Case 2
                            c_pot_nomin = -5
                        Case 3, 4
                            c_pot_nomin = -2

                        Case 5, 6, 7, 8, 9, 10
                            c_pot_nomin = 0
                    End Select

            End Select

            ' Whenever fc_DT is 0, 1 or 2, the base efficiency is set from it (104, 101, 99). This
            ' replaces the type-based value and any fc_Techn adjustment, and also sets
            ' c_durata_funz_res.
            Select Case fc_DT
                Case 0
                    rend_PC_B = 104
                    c_durata_funz_res = -3
                Case 1
                    rend_PC_B = 101
                    c_durata_funz_res = -3
                Case 2
                    rend_PC_B = 99
                    c_durata_funz_res = -2
            End Select

            ' With accumulation outside, c_ris_negativa_Tmae becomes -3 whatever the type.
            If fc_Econd_est = True Then c_ris_negativa_Tmae = -3

            ' Calc. coeff.correzione rend. pieno carico
            Dim cor_rend_pc_1 As Integer
            ' cor_rend_pc_1 starts at the nominal-power correction and gains each term whose flag
            ' is set.
            cor_rend_pc_1 = c_pot_nomin

            If fc_exstall = True Or fc_Econd_est = True Then cor_rend_pc_1 = cor_rend_pc_1 + c_ris_negativa_Tmae
            If fc_Camino10m = True Then cor_rend_pc_1 = cor_rend_pc_1 + c_temp_ingr
            If fc_Tmedcald = True Then cor_rend_pc_1 = cor_rend_pc_1 + c_ris_negativa_UA
            If fc_gen_mono = True Then cor_rend_pc_1 = cor_rend_pc_1 + c_durata_funz_res
            If fc_chiu_aria = True Then cor_rend_pc_1 = cor_rend_pc_1 + c_chiusura_aria
            ' fc_DT is -1 only for Codice 0; in every other case the return-temperature correction
            ' is added.
            If fc_DT <> (-1) Then cor_rend_pc_1 = cor_rend_pc_1 + c_temp_ingr_mot

            Dim rend As Double
            Dim rend_PC(11) As Double
            Dim QPdel_tot(11) As Double
            Dim Qmese_ass(11) As Double
            Dim Qaux(11) As Double
            Dim QgnOutMensili(11) As Double

            ' Integer percentages are summed, then divided by 100. Example: base 101, c_pot_nomin
            ' -6, outdoor -9 and c_temp_ingr_mot -2 sum to 84, so rend is 0.84 for all twelve
            ' months.
            rend = (rend_PC_B + cor_rend_pc_1) / 100
            For i As Integer = 0 To 11
                rend_PC(i) = rend
            Next

            ' --- calcolo perdite al mantello
            For i As Integer = 0 To 11
                ' Losses are QgnOutTot·(1−rend)/rend, which equals QgnOutTot/rend minus QgnOutTot.
                ' With rend 0.84, a demand of 1,000,000 gives 190,476.2.
                Qmese_ass(i) = QgnOutTot(i) * ((1 - rend) / rend)
            Next

            ' ================================================================================================================================================================
            ' ================================================================================================================================================================


            ' --- calcolo Qaux di ciascun mese
            Qaux = Nothing
            QgnOutMensili = Nothing
            Qaux = New Double(11) {}
            QgnOutMensili = New Double(11) {}

            Dim qaux100 As Double

            For i As Integer = 0 To 11
                If OreMese(i) > 0 Then
                    ' qaux100 is the monthly load factor. Qaux simplifies to QgnOutTot * Pausi_nom /
                    ' Pn. Example: QgnOutTot 2,000,000, Pn 24000 and Pausi_nom 148 give 12333.3.
                    ' Months with zero hours keep Qaux = 0.
                    qaux100 = QgnOutTot(i) / (Pn * OreMese(i))
                    Qaux(i) = qaux100 * Pausi_nom * OreMese(i)
                    QgnOutMensili(i) = 0
                End If
            Next


            ' --- calcolo fabbisogno impianto
            For i As Integer = 0 To 11
                ' QgnOutMensili holds zero in every month, so QPdel_tot equals QgnOutTot/rend;
                ' 1,000,000 at 0.84 gives 1,190,476.
                QPdel_tot(i) = QgnOutTot(i) + Qmese_ass(i) - QgnOutMensili(i)
            Next

            For i As Integer = 0 To 11

                ' Ph/Pw split the combined totals back into heating and hot-water shares.
                ' The values are rounded to whole units below.
                QPdelH_GEN(i) = QPdel_tot(i) * Ph(i)
                QPdelW_GEN(i) = QPdel_tot(i) * Pw(i)

                ' Auxiliary energy and losses are split with the same monthly shares as the
                ' delivered energy.
                QAuxH_GEN(i) = Qaux(i) * Ph(i)
                QAuxW_GEN(i) = Qaux(i) * Pw(i)

                Qgnlt_H(i) = Qmese_ass(i) * Ph(i)
                Qgnlt_W(i) = Qmese_ass(i) * Pw(i)


                QgnOutH_NEC(i) = 0
                QgnOutW_NEC(i) = 0

                ' Rounding happens after the split, so the heating and hot-water shares can
                ' together differ from the unrounded total by up to one unit.
                QPdelH_GEN(i) = Math.Round(QPdelH_GEN(i), 0)
                QPdelW_GEN(i) = Math.Round(QPdelW_GEN(i), 0)
                QAuxH_GEN(i) = Math.Round(QAuxH_GEN(i), 0)
                QAuxW_GEN(i) = Math.Round(QAuxW_GEN(i), 0)
                Qgnlt_H(i) = Math.Round(Qgnlt_H(i), 0)
                Qgnlt_W(i) = Math.Round(Qgnlt_W(i), 0)

                QgnOutH_NEC(i) = 0
                QgnOutW_NEC(i) = 0

            Next

            ' Fresh arrays make every month start at zero. In each month only one set of renewable
            ' arrays, _DE or _EL, is filled.
            QPdel_H_DE = Nothing
            QPren_H_DE = Nothing
            QPtot_H_DE = Nothing
            QPdel_W_DE = Nothing
            QPren_W_DE = Nothing
            QPtot_W_DE = Nothing


            QPdel_H_DE = New Double(11) {}
            QPren_H_DE = New Double(11) {}
            QPtot_H_DE = New Double(11) {}
            QPdel_W_DE = New Double(11) {}
            QPren_W_DE = New Double(11) {}
            QPtot_W_DE = New Double(11) {}

            '--------------------------------------------------------------------------------------------------------------------
            For i As Integer = 0 To 11

                ' Non-renewable primary energy is computed for every fuel, e.g. 1,190,476 × 1.05
                ' rounds to 1,250,000.
                QPdel_W_DE(i) = Math.Round(QPdelW_GEN(i) * fpnren, 0)
                QPdel_H_DE(i) = Math.Round(QPdelH_GEN(i) * fpnren, 0)

                ' For tipoComb "0", the delivered energy is also recorded as electricity in Qel
                ' and its primary split goes to the _EL arrays. Other fuels put the renewable part
                ' into QPren_*_DE.
                If tipoComb = "0" Then

                    Qel_W(i) = QPdelW_GEN(i)
                    Qel_H(i) = QPdelH_GEN(i)

                    QPdel_EL_H(i) = Math.Round(QPdelH_GEN(i) * fpnren, 0)
                    QPren_EL_H(i) = Math.Round(QPdelH_GEN(i) * fpren, 0)

                    QPdel_EL_W(i) = Math.Round(QPdelW_GEN(i) * fpnren, 0)
                    QPren_EL_W(i) = Math.Round(QPdelW_GEN(i) * fpren, 0)

                Else
                    ' Altro vettore energetico 
                    QPren_W_DE(i) = Math.Round(QPdelW_GEN(i) * fpren, 0)
                    QPren_H_DE(i) = Math.Round(QPdelH_GEN(i) * fpren, 0)
                End If

                ' For a given month only one renewable term can be nonzero, so QPtot is the
                ' non-renewable plus the renewable primary energy.
                QPtot_H_DE(i) = QPdel_H_DE(i) + QPren_H_DE(i) + QPren_EL_H(i)
                QPtot_W_DE(i) = QPdel_W_DE(i) + QPren_W_DE(i) + QPren_EL_W(i)

            Next

            'Determinazione emissioni CO2 equivalente degli ausiliari
            CO2emH_DE = Nothing
            CO2emW_DE = Nothing

            CO2emH_DE = New Double(11) {}
            CO2emW_DE = New Double(11) {}

            ' Auxiliary CO2 is kemaux times the auxiliary energy divided by 1000, kept to five
            ' decimals. Months with no auxiliary energy stay at 0.
            For i As Integer = 0 To 11
                If QAuxH_GEN(i) > 0 Then
                    CO2emH_DE(i) = Math.Round(kemaux * (QAuxH_GEN(i) / 1000), 5)

                End If

                If QAuxW_GEN(i) > 0 Then
                    CO2emW_DE(i) = Math.Round(kemaux * (QAuxW_GEN(i) / 1000), 5)
                End If
            Next


            ' codUtilizzo 2 is heating, 1 is hot water and 3 is both. This matches the bit tests at the
            ' end: bit 2 for heating, bit 1 for hot water.
            If codUtilizzo = 2 Or codUtilizzo = 3 Then

                ' Riscaldamento

                For i As Integer = 0 To 11

                    ' determinazione emissioni di CO2 eq per riscaldamento
                    If QPdelH_GEN(i) > 0 Then

                        ' CO2 is kemel times delivered energy divided by 1000, to five decimals.
                        ' kemel 0.2 with 1,190,476 gives 238.09524.
                        CO2emH(i) = Math.Round(kemel * (QPdelH_GEN(i) / 1000), 5)
                        ' Determinazione quantita combustibile fossile consumato

                        If PCI_Fossile > 0 Then
                            ' Fuel quantity is delivered energy over PCI, to three decimals:
                            ' 1,190,476 / 9500 gives 125.313. A PCI of 0, as with no
                            ' Vettore_Energetico, leaves the quantity at 0.
                            Comb_Quantita_H(i) = Math.Round(QPdelH_GEN(i) / PCI_Fossile, 3)

                        End If

                    End If

                    ' Q1gnout and Qgnout both receive the heating demand as passed in, before that
                    ' array is cleared at the end.
                    xttg.Q1gnout(i) = QgnOutH(i)
                    xttg.Qgnout(i) = QgnOutH(i)

                Next

                ' Imposta valori del generatore fossile per Riscaldamento

                xttg.GenPrecalc.Qgnlt = Qgnlt_H

                xttg.GenPrecalc.aEtaGn = rend_PC 'rendimento del generatore

                xttg.GenPrecalc.QgnAux = QAuxH_GEN

                ' Qgnin and Qdel both receive the rounded delivered heating energy, which includes
                ' the generator losses.
                xttg.Qgnin = QPdelH_GEN ' fabbisogno generatore

                xttg.Qdel = QPdelH_GEN

                xttg.fpnren = fpnren
                xttg.fpren = fpren
                xttg.fptot = fp_El

                xttg.QPdel = QPdel_H_DE
                xttg.QPren = QPren_H_DE
                xttg.QPtot = QPtot_H_DE

                xttg.Qel = Qel_H
                xttg.QPdel_EL = QPdel_EL_H
                xttg.QPren_EL = QPren_EL_H

                xttg.CO2emdel = CO2emH
                xttg.kemdel = kemel

                xttg.Qaux = QAuxH_GEN
                For i As Integer = 0 To 11
                    ' QAUxH belongs to the caller, so this adds onto what it already holds rather
                    ' than replacing it.
                    QAUxH(i) += QAuxH_GEN(i)
                Next

                xttg.fpaux = fpaux
                xttg.CO2emaux = CO2emH_DE

                xttg.kemaux = kemaux

                ' Fuel identity, description and unit come from the Vett block read at the start.
                xttg.Combustibile_id192 = tipoComb
                xttg.Combustibile_Descrizione = xttg.Vett.TipoCombDescr
                xttg.Combustibile_Unita_Misura = xttg.Vett.Umisura
                xttg.Combustibile_Consumo = Comb_Quantita_H
                xttg.Energia_da_rete = QAuxH_GEN



            End If


            ' The hot-water branch follows the heating one, using the _W arrays and xttg2. Its
            ' descriptive fuel data is taken from xttg.Vett, which was filled with the same values
            ' as xttg2.Vett.
            If codUtilizzo = 1 Or codUtilizzo = 3 Then

                For i As Integer = 0 To 11
                    ' determinazione emissioni di CO2 eq per acs
                    If QPdelW_GEN(i) > 0 Then
                        CO2emW(i) = Math.Round(kemel * (QPdelW_GEN(i) / 1000), 5)

                        If PCI_Fossile > 0 Then
                            Comb_Quantita_W(i) = Math.Round(QPdelW_GEN(i) / PCI_Fossile, 3)

                        End If

                    End If

                    xttg2.Qgnout(i) = QgnOutW(i)
                    xttg2.Q1gnout(i) = QgnOutW(i)
                Next

                ' Imposta valori del generatore fossile per ACS

                xttg2.GenPrecalc.Qgnlt = Qgnlt_W

                xttg2.GenPrecalc.aEtaGn = rend_PC 'rendimento del generatore

                xttg2.GenPrecalc.QgnAux = QAuxW_GEN

                xttg2.Qgnin = QPdelW_GEN ' fabbisogno generatore

                xttg2.Qdel = QPdelW_GEN

                xttg2.fpnren = fpnren
                xttg2.fpren = fpren
                xttg2.fptot = fp_El

                xttg2.Qgnin = QPdelW_GEN

                xttg2.QPdel = QPdel_W_DE
                xttg2.QPren = QPren_W_DE
                xttg2.QPtot = QPtot_W_DE


                xttg2.Qel = Qel_W
                xttg2.QPdel_EL = QPdel_EL_W
                xttg2.QPren_EL = QPren_EL_W


                xttg2.CO2emdel = CO2emW
                xttg2.kemdel = kemel

                xttg2.Qaux = QAuxW_GEN
                For i As Integer = 0 To 11
                    ' Adds onto the caller's QAUxW contents.
                    QAUxW(i) += QAuxW_GEN(i)
                Next

                xttg2.fpaux = fpaux
                xttg2.fpaux = fpaux
                xttg2.CO2emaux = CO2emW_DE

                xttg2.kemaux = kemaux

                xttg2.Combustibile_id192 = tipoComb
                xttg2.Combustibile_Descrizione = xttg.Vett.TipoCombDescr
                xttg2.Combustibile_Unita_Misura = xttg.Vett.Umisura
                xttg2.Combustibile_Consumo = Comb_Quantita_W
                xttg2.Energia_da_rete = QAuxW_GEN

            End If

        End With

        ' codUtilizzo 1 registers only xttg2 and 2 only xttg. Any other code, including 3, registers
        ' both under the same guid.
        Select Case codUtilizzo
            ' A "Zona" owner registers under the zone keyed by sguid; anything else registers
            ' under the plant-level IRisc/IACS. Option Compare Text makes the "Zona" match ignore
            ' case.
            Case 1

                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidg, xttg2)
                Else
                    DatiC.IACS.gt.Gen.Add(sguidg, xttg2)
                End If

            Case 2

                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidg, xttg)
                Else
                    DatiC.IRisc.gt.Gen.Add(sguidg, xttg)
                End If

            Case Else

                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidg, xttg)
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidg, xttg2)
                Else
                    DatiC.IRisc.gt.Gen.Add(sguidg, xttg)
                    DatiC.IACS.gt.Gen.Add(sguidg, xttg2)
                End If

        End Select
        ' The caller's demand is cleared for each service this generator covered. With codUtilizzo 3
        ' both arrays are cleared.
        If (codUtilizzo And 2) > 0 Then
            ' An array passed ByVal still refers to the caller's storage, so this clearing is seen
            ' by the caller.
            For i As Integer = 0 To 11
                QgnOutH(i) = 0
            Next
        End If

        If (codUtilizzo And 1) > 0 Then
            For i As Integer = 0 To 11
                QgnOutW(i) = 0
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns True when production is given as data (Origine_Dei_Dati code 1) or after computing
    ''' it. If Dati_Modulo, Sistema or the Riflettanza node is missing, it reaches End Function
    ''' without a Return and yields the Boolean default False.
    ''' </summary>
    Function gSolareFotovoltaico(ByVal xmlG As Chilkat.Xml) As Boolean

        Dim xmlPV As Chilkat.Xml = xmlG.FindChild("Fotovoltaico")
        Dim xmlMod, xmlSys As Chilkat.Xml
        Dim tilt As Double
        Dim azim As Double
        Dim efficienza As Double
        Dim riflettanza As Double
        Dim potpicco As Double

        Dim It, pi(11), s As Double


        ' xmlPV is dereferenced directly, so a Fotovoltaico child is required. Paths containing |
        ' walk nested children.
        If mGlobalFunctions.LoadNum(xmlPV.FindChild("Origine_Dei_Dati|Codice").Content) = 1 Then
            Return True
        Else
            xmlMod = xmlPV.FindChild("Dati_Modulo")
            If Not (xmlMod Is Nothing) Then
                s = mGlobalFunctions.LoadNum(xmlMod.FindChild("Superficie").Content)
                tilt = mGlobalFunctions.LoadNum(xmlMod.FindChild("Inclinazione").Content)
                azim = mGlobalFunctions.LoadNum(xmlMod.FindChild("Azimut").Content)

                xmlSys = xmlPV.FindChild("Sistema")
                If Not (xmlSys Is Nothing) Then
                    potpicco = mGlobalFunctions.LoadNum(xmlSys.FindChild("Potenza_Picco|Valore").Content)
                    efficienza = mGlobalFunctions.LoadNum(xmlSys.FindChild("Efficienza").Content)

                    xmlSys = xmlPV.FindChild("Irradianza|Riflettanza|Valore")
                    If Not (xmlSys Is Nothing) Then
                        For im As Integer = 0 To 11
                            ' Reflectance is read per month from the attribute named
                            ' gMonthDesc(im) on the Riflettanza Valore node.
                            riflettanza = mGlobalFunctions.LoadNum(xmlSys.GetAttrValue(gMonthDesc(im)))
                            ' Monthly irradiation is wIrradianza's result times the days in the
                            ' month divided by 3.6; a result of 10 in a 31-day month gives 86.1.
                            It = wIrradianza(xmlPV.FindChild("Irradianza"), im, DClimatici.HdH(im), DClimatici.Hbh(im), azim, DClimatici.platitudine, riflettanza, tilt) * GGMese(im) / 3.6

                            ' Production is irradiation × peak power × efficiency, so 86.1 × 3 ×
                            ' 0.8 gives 206.64.
                            pi(im) = It * potpicco * efficienza
                        Next

                        xmlSys = xmlG.FindChild("Fotovoltaico|Energia_Elettrica_Prodotta")
                        If Not (xmlSys Is Nothing) Then
                            For im As Integer = 0 To 11
                                ' Each month's value is converted with CStr and passed through
                                ' ReplaceComma into an attribute named by gMonthDesc. This happens
                                ' only when Energia_Elettrica_Prodotta exists, and True is
                                ' returned in either case.
                                xmlSys.UpdateAttribute(gMonthDesc(im), ReplaceComma(CStr(pi(im))))
                            Next
                        End If

                        Return True
                    End If
                End If
            End If
        End If

    End Function

End Module
