' Adds up a zone's heat-transfer coefficients and monthly solar gains from the XML that describes
' its building elements. wTrasmissione walks the outward elements and wTerreno the ground
' elements, summing U times area (or Hg times Btrg) into heating and cooling totals and into
' per-category totals on mDatiCalcolo. wApportiSolari walks all five boundary groups and sums the
' monthly arrays that wApportiSolariElemento fills for each element. Every accumulator is passed
' ByRef and only added to, so the caller must zero it beforehand. Option Compare Text makes string
' tests such as "OP", "D" or "True" case-insensitive.
Option Compare Text

Imports System.Math
Imports Chilkat


Partial Module mTrasmissione

    Public mOreFunzionamentoImpiantoAeraulico As Double
    Public initDatiAnnualiTemperatura As Boolean
    ' TEMPERATURE RAFFRESCAMENTO
    Public TmaeRaff(11) As Double
    ''' <summary>
    ''' Has 365 slots, indexes 0 to 364.
    ''' </summary>
    Dim aTaeday(364) As Double
    Const ERRRORE_DEFINITO_DALLUTENTE = 200

    ''' <summary>
    ''' Walks the siblings under Elementi|Esterno|Elemento and keeps only those whose
    ''' Ambiente_confinante acronym is "D". It then branches on the component type OP, TR or PT and
    ''' adds each element's contribution to the ByRef totals. It returns True whenever the loop
    ''' ends.
    ''' </summary>
    Public Function wTrasmissione(ByVal xmlIn As Xml, ByRef pHdH As Double, ByRef pHdC As Double, ByRef pAwH As Single, ByRef pAwC As Single,
                                  ByRef sd As Single, ByRef Ag As Single, ByRef Ht As Double, ByRef s As Double, ByVal mheatingZ As mDatiCalcolo) As Boolean
        Dim wkXml1 As Xml
        Dim retVal As Boolean
        Dim Area, SuperficieVetroTotale, Valore, TrasmittanzaTermica As Double
        Dim Acr_abbry As String
        retVal = False

        '''''''''''''''''''''''''''''''''
        ' --- Elementi verso l'esterno
        '''''''''''''''''''''''''''''''''
        wkXml1 = XMLPointerToPath(xmlIn, "Elementi|Esterno|Elemento")
        ' The loop ends when NextSibling returns Nothing. Elements without children are skipped
        ' without reading any value.
        While Not (wkXml1 Is Nothing)
            If wkXml1.NumChildren > 0 Then
                Acr_abbry = XMLValueFromPath(wkXml1, "Ambiente_confinante|Acronimo")
                If Acr_abbry = "D" Then
                    Dim InR As Boolean
                    Dim InC As Boolean
                    Dim C_type As String
                    Dim Bebind_Exposed As Boolean
                    Dim Wk_xml_2 As Xml
                    ' The Riscaldamento and Raffrescamento children must hold Boolean or numeric
                    ' text, since CBool raises an exception for any other string.
                    InR = CBool(wkXml1.GetChildContent("Riscaldamento"))
                    InC = CBool(wkXml1.GetChildContent("Raffrescamento"))
                    C_type = XMLValueFromPath(wkXml1, "Tipo_Di_Componente|Acronimo")

                    If C_type = "OP" Then
                        '''''''''''''''''
                        ' Parete OPACA
                        '''''''''''''''''

                        ' I componenti opachi sono considerati sempre esposti al loro valore di trasmittanza
                        ' dato che la resistenza aggiuntiva delle schermature non consente di monetizzare
                        ' il maggiore apporto termico invernale a reciproco compenso con il maggiore fabbisogno estivo
                        TrasmittanzaTermica = LoadNum(XMLValueFromPath(wkXml1, "Trasmittanza_Termica"))
                        ' A missing Esposizione section leaves the element counted as exposed.
                        ' Otherwise a Codice of zero sends it to Ucopertura instead of Uopachi.
                        Wk_xml_2 = wkXml1.FindChild("Esposizione")
                        Bebind_Exposed = True
                        ' Se il componente non contiene la sezione esposizione, sempre esposto.
                        If Wk_xml_2 IsNot Nothing Then
                            Bebind_Exposed = LoadNum(Wk_xml_2.GetChildContent("Codice")) <> 0
                        End If
                        Valore = 0
                        Area = 0
                        ' When both flags are set, the cooling block overwrites Area and Valore.
                        ' Uopachi or Ucopertura then receives the cooling figures; with only
                        ' heating set it gets the heating figures, and with neither it gets zeros.
                        ' Example: U 0.3 and heating area 20 give Valore 6, so pHdH rises by 6 and
                        ' sd by 20.
                        If InR = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Riscaldamento"))
                            Valore = TrasmittanzaTermica * Area
                            ' Only elements flagged Ht "True" also feed the Ht and s totals, which
                            ' are kept apart from pHdH and sd.
                            If XMLValueFromPath(wkXml1, "Ht") = "True" Then
                                Ht = Ht + Valore
                                s = s + Area
                            End If

                            pHdH = pHdH + Valore
                            sd = sd + Area
                        End If
                        If InC = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Raffrescamento"))
                            Valore = TrasmittanzaTermica * Area
                            pHdC = pHdC + Valore
                        End If
                        If Bebind_Exposed Then
                            mheatingZ.Uopachi.Htot = mheatingZ.Uopachi.Htot + Valore
                            mheatingZ.Uopachi.Stot = mheatingZ.Uopachi.Stot + Area

                        Else
                            mheatingZ.Ucopertura.Htot = mheatingZ.Ucopertura.Htot + Valore
                            mheatingZ.Ucopertura.Stot = mheatingZ.Ucopertura.Stot + Area
                        End If
                    ElseIf C_type = "TR" Then
                        ' Weight applied to the version of U that includes the closure's added
                        ' resistance; the plain U keeps the remaining 0.4.
                        Dim fshut As Double = 0.6
                        ' Trasmittanza Trasparente
                        TrasmittanzaTermica = 0
                        TrasmittanzaTermica = LoadNum(XMLValueFromPath(wkXml1, "Trasmittanza_Termica"))
                        Dim Denominatore As Double
                        Denominatore = LoadNum(XMLValueFromPath(wkXml1, "Chiusure_Oscuranti|Resistenza_Termica_Addizionale"))
                        Dim TrasmittanzaTermica_Nuova As Double
                        If Denominatore > 0 Then
                            ' Series sum of the glazing resistance and the added resistance,
                            ' blended with the plain U. Example: U 2.0 and R 0.2 give 1/(0.5+0.2)
                            ' = 1.429, then 1.429*0.6 + 2.0*0.4 = 1.657. A missing or non-positive
                            ' resistance keeps U unchanged.
                            Valore = 1 / (1 / TrasmittanzaTermica + Denominatore)
                            TrasmittanzaTermica_Nuova = Valore * fshut + TrasmittanzaTermica * (1 - fshut)
                        Else
                            TrasmittanzaTermica_Nuova = TrasmittanzaTermica
                        End If

                        Valore = 0
                        Area = 0
                        If InR = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Riscaldamento"))
                            SuperficieVetroTotale = LoadNum(XMLValueFromPath(wkXml1, "Superficie_Vetro_Totale|Riscaldamento"))

                            Valore = TrasmittanzaTermica_Nuova * Area

                            If XMLValueFromPath(wkXml1, "Ht") = "True" Then
                                Ht = Ht + Valore
                                s = s + Area
                            End If

                            pHdH = pHdH + Valore

                            ' Window area (Single) and glass area for heating are summed here. The
                            ' cooling branch adds only to pAwC.
                            pAwH = pAwH + Area
                            Ag = Ag + SuperficieVetroTotale

                            sd = sd + Area
                        End If
                        If InC = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Raffrescamento"))
                            SuperficieVetroTotale = LoadNum(XMLValueFromPath(wkXml1, "Superficie_Vetro_Totale|Raffrescamento"))
                            Valore = TrasmittanzaTermica_Nuova * Area

                            pHdC = pHdC + Valore

                            pAwC = pAwC + Area
                        End If

                        ' The overwrite rule above applies here too: with both flags set,
                        ' Utrasparenti receives the cooling area and value.
                        mheatingZ.Utrasparenti.Htot = mheatingZ.Utrasparenti.Htot + Valore
                        mheatingZ.Utrasparenti.Stot = mheatingZ.Utrasparenti.Stot + Area


                    ElseIf C_type = "PT" Then
                        ' PT elements add U times area to pHdH, pHdC and Ht only. They touch
                        ' neither sd, s nor any mheatingZ category, and they do not reset Valore
                        ' or Area first.
                        TrasmittanzaTermica = LoadNum(XMLValueFromPath(wkXml1, "Trasmittanza_Termica"))
                        If InR = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Riscaldamento"))

                            Valore = TrasmittanzaTermica * Area

                            If XMLValueFromPath(wkXml1, "Ht") = "True" Then
                                Ht = Ht + Valore
                            End If
                            pHdH = pHdH + Valore
                        End If
                        If InC = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Raffrescamento"))
                            Valore = TrasmittanzaTermica * Area
                            pHdC = pHdC + Valore
                        End If

                    End If

                End If
            End If
            wkXml1 = wkXml1.NextSibling()

        End While

        ' The rounding applies to the whole running total passed in, including whatever the caller
        ' had already accumulated.
        pHdH = Math.Round(pHdH, 3)
        pHdC = Math.Round(pHdC, 3)
        retVal = True
        wTrasmissione = retVal     ' Return Value

    End Function

    ''' <summary>
    ''' Walks the siblings under Elementi|Terreno|Elemento with acronym "G". PV elements contribute
    ''' the stored Hg times Btrg; PT elements contribute U times area. Like wTrasmissione, it only
    ''' adds to the ByRef totals and returns True once the loop ends.
    ''' </summary>
    Public Function wTerreno(ByVal xmlIn As Xml, ByRef pHdH As Double, ByRef pHdC As Double,
                             ByRef sd As Single, ByRef Ht As Double, ByRef s As Double, mheatingZ As mDatiCalcolo) As Boolean


        Dim wkXml1 As Xml
        Dim retVal As Boolean
        Dim Area, Btrg, Valore, TrasmittanzaTermica, Hg As Double
        Dim Acr_abbry As String

        retVal = False

        '''''''''''''''''''''''''''
        ' --- Elementi OPACHI terra
        ' --- Vespaio presente     ------- PV
        ' --- Vespiao non presente ------- PT
        '''''''''''''''''''''''''''
        wkXml1 = XMLPointerToPath(xmlIn, "Elementi|Terreno|Elemento")
        While Not (wkXml1 Is Nothing)
            If wkXml1.NumChildren > 0 Then
                Acr_abbry = XMLValueFromPath(wkXml1, "Ambiente_confinante|Acronimo")
                If Acr_abbry = "G" Then
                    Dim InR As Boolean, InC As Boolean, C_type As String
                    InR = CBool(wkXml1.GetChildContent("Riscaldamento"))
                    InC = CBool(wkXml1.GetChildContent("Raffrescamento"))

                    C_type = XMLValueFromPath(wkXml1, "Tipo_Di_Componente|Acronimo")
                    If C_type = "PV" Then
                        ' TrasmittanzaTermica is read here, but the PV contribution is computed
                        ' from Hg, not from U times area.
                        TrasmittanzaTermica = LoadNum(XMLValueFromPath(wkXml1, "Trasmittanza_Termica"))
                        Hg = LoadNum(XMLValueFromPath(wkXml1, "Hg"))


                        ' valore nullo per Btrg
                        Btrg = LoadNum(wkXml1.GetChildContent("Btrg"))
                        ' A missing or zero Btrg is treated as 1, so Hg passes through unchanged.
                        ' Example: Hg 12.5 with an empty Btrg adds 12.5.
                        If Btrg = 0 Then Btrg = 1

                        Valore = 0
                        Area = 0
                        If InR = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Riscaldamento"))
                            ' Area is read only for sd, s and Ubasamento.Stot; the heat term
                            ' itself does not depend on it.
                            Valore = Hg * Btrg
                            pHdH = pHdH + Valore
                            sd = sd + Area
                            If XMLValueFromPath(wkXml1, "Ht") = "True" Then
                                Ht = Ht + Valore
                                s = s + Area
                            End If
                        End If

                        If InC = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Raffrescamento"))

                            Valore = Hg * Btrg
                            pHdC = pHdC + Valore
                        End If

                        ' With both flags set, Ubasamento receives the cooling pass's figures
                        ' because they overwrite the heating ones.
                        mheatingZ.Ubasamento.Htot = mheatingZ.Ubasamento.Htot + Valore
                        mheatingZ.Ubasamento.Stot = mheatingZ.Ubasamento.Stot + Area


                    ElseIf C_type = "PT" Then
                        ' Ground PT elements add to pHdH, pHdC and Ht only, with no area totals
                        ' and no mheatingZ category.
                        TrasmittanzaTermica = LoadNum(XMLValueFromPath(wkXml1, "Trasmittanza_Termica"))
                        If InR = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Riscaldamento"))

                            Valore = TrasmittanzaTermica * Area
                            pHdH = pHdH + Valore

                            If XMLValueFromPath(wkXml1, "Ht") = "True" Then
                                Ht = Ht + Valore
                            End If

                        End If
                        If InC = True Then
                            Area = LoadNum(XMLValueFromPath(wkXml1, "Valore|Raffrescamento"))

                            Valore = TrasmittanzaTermica * Area
                            pHdC = pHdC + Valore

                        End If
                    End If

                End If
            End If
            wkXml1 = wkXml1.NextSibling()

        End While

        pHdH = Math.Round(pHdH, 3)
        pHdC = Math.Round(pHdC, 3)
        retVal = True
        wTerreno = retVal     ' Return Value

    End Function

    ''' <summary>
    ''' Walks the elements of every boundary group in Temp_Types. For each element that is active
    ''' for heating or cooling, faces the Ambiente_confinante code INDEX_AC_ESTERNO and is OP or TR,
    ''' it calls wApportiSolariElemento and adds the twelve monthly values into the caller's arrays.
    ''' Those arrays need at least 12 slots. If an element call fails, the function returns False,
    ''' and the sums already added for earlier elements stay in the arrays.
    ''' </summary>
    Public Function wApportiSolari(ByVal xmlIn As Xml, ByRef FIsol_OP_H() As Double, ByRef FIsol_OP_C() As Double, ByRef FIsol_TR_H() As Double,
                               ByRef FIsol_TR_C() As Double, ByRef QsolXS_OP_H() As Double, ByRef QsolXS_OP_C() As Double,
                               ByRef QsolXS_TR_H() As Double, ByRef QsolXS_TR_C() As Double, ByVal infodebug As Boolean) As Boolean
        ' Sums the solar contributions of every active element, month by month

        Dim MCITipoComponente_Acronimo As String
        Dim index As Integer

        Dim wkXml1 As Xml

        Dim sup_in_OP_H(11), sup_in_OP_C(11), sup_in_TR_H(11), sup_in_TR_C(11) As Double
        Dim Qsol_sXS_OP_H(11), Qsol_sXS_OP_C(11) As Double

        Dim retVal As Boolean

        retVal = False

        ' <Elementi>
        ' -   <Esterno>
        ' -       <Elemento>
        ' -   <Terreno>
        ' -       <Elemento>
        ' -   <Non_Climatizzato>
        ' -       <Elemento>
        ' -   <Climatizzato>
        ' -       <Elemento>
        ' -   <Serra_Solare>
        ' -       <Elemento>

        Dim Temp_Types(4) As String
        Temp_Types(0) = "Esterno"
        Temp_Types(1) = "Terreno"
        Temp_Types(2) = "Non_Climatizzato"
        Temp_Types(3) = "Climatizzato"
        Temp_Types(4) = "Serra_Solare"

        Dim guidZ As String
        Dim idtype_ As Integer


        ' xmlIn must sit two levels below a node carrying the guid attribute that is passed to
        ' every element call.
        guidZ = xmlIn.GetParent().GetParent().GetAttrValue("guid")


        For idtype_ = 0 To 4

            wkXml1 = XMLPointerToPath(xmlIn, "Elementi|" & Temp_Types(idtype_) & "|Elemento")

            While Not (wkXml1 Is Nothing)

                If wkXml1.NumChildren > 0 Then

                    wkXml1.GetAttrValue("guid")

                    Dim wk_isHeating As Boolean
                    Dim wk_isCooling As Boolean

                    ' These flags come from a text comparison with "True", so a missing child
                    ' simply counts as inactive here. wTrasmissione and wTerreno use CBool
                    ' instead.
                    wk_isHeating = XMLValueFromPath(wkXml1, "Riscaldamento") = "True"
                    wk_isCooling = XMLValueFromPath(wkXml1, "Raffrescamento") = "True"

                    If wk_isHeating Or (wk_isCooling) Then
                        ' It is an active component

                        ' Only surrounding type "1"
                        If LoadNum(XMLValueFromPath(wkXml1, "Ambiente_confinante|Codice")) = INDEX_AC_ESTERNO Then

                            MCITipoComponente_Acronimo = XMLValueFromPath(wkXml1, "Tipo_Di_Componente|Acronimo")

                            If MCITipoComponente_Acronimo = "OP" Or MCITipoComponente_Acronimo = "TR" Then
                                ' this is solar radiation element

                                ReDim sup_in_OP_H(11), sup_in_OP_C(11), sup_in_TR_H(11), sup_in_TR_C(11)

                                ' The ReDim just above zeroes the four sup_in arrays, so each
                                ' element's monthly results are added on their own. The two
                                ' Qsol_sXS arrays are passed as they stand.
                                If Not wApportiSolariElemento(wkXml1, sup_in_OP_H, sup_in_OP_C, sup_in_TR_H, sup_in_TR_C, infodebug, False, False, guidZ, Qsol_sXS_OP_H, Qsol_sXS_OP_C) Then
                                    Exit Function
                                End If

                                For index = 0 To 11
                                    FIsol_OP_H(index) = FIsol_OP_H(index) + sup_in_OP_H(index)
                                    FIsol_OP_C(index) = FIsol_OP_C(index) + sup_in_OP_C(index)

                                    FIsol_TR_H(index) = FIsol_TR_H(index) + sup_in_TR_H(index)
                                    FIsol_TR_C(index) = FIsol_TR_C(index) + sup_in_TR_C(index)

                                Next index

                                ' Parete trasparente
                                If MCITipoComponente_Acronimo = "TR" Then
                                    ' The same pair of Qsol_sXS arrays is routed to the TR totals
                                    ' for transparent elements and to the OP totals otherwise.
                                    For index = 0 To 11
                                        QsolXS_TR_H(index) = QsolXS_TR_H(index) + Qsol_sXS_OP_H(index)
                                        QsolXS_TR_C(index) = QsolXS_TR_C(index) + Qsol_sXS_OP_C(index)

                                    Next index
                                Else
                                    For index = 0 To 11
                                        QsolXS_OP_H(index) = QsolXS_OP_H(index) + Qsol_sXS_OP_H(index)
                                        QsolXS_OP_C(index) = QsolXS_OP_C(index) + Qsol_sXS_OP_C(index)


                                    Next
                                End If

                            End If

                        End If
                    End If
                End If

                wkXml1 = wkXml1.NextSibling()
            End While

        Next
        ' Also reached when no element matched, in which case the arrays are left untouched.
        retVal = True
        wApportiSolari = retVal

    End Function


End Module
