' Computes, for each integer outdoor-temperature bin, a heat pump's effective COP, its delivered
' heating, its RH-column output and its auxiliary-motor energy, reading the data from an XML node.
' First the performance grid is interpolated at the supply temperature TetaC. Each COP is then
' divided by a Carnot-style reference to get a normalised factor. Each bin then multiplies the
' reference COP at that bin by the interpolated factor and, outside hot-water mode, by a part-load
' correction. wCOPeffettivoACS repeats the same pipeline without the part-load step. It reports
' capacity instead of capped delivered heat.
Option Compare Text
Imports System.Math

Partial Module mGeneratori


#Region "Funct"

    ''' <summary>
    ''' Fills the caller's dictionaries with one entry per bin from TetaFmin to TetaFmax, using Add,
    ''' so they must not already hold those keys. FiHhpoutbin must hold a demand for every bin,
    ''' because Item throws on a missing key. The return value is 1 when a temperature falls more
    ''' than 5 degrees outside the tabulated range, or when "Prestazioni" is missing. It is -1
    ''' otherwise, and it stays at the Integer default of 0 when xNodePDC is Nothing.
    ''' </summary>
    Private Function wCOPeffettivo(ByVal TetaC As Single, ByVal TetaFmin As Single, ByVal TetaFmax As Single, ByVal xNodePDC As Chilkat.Xml, ByVal FiHhpoutbin As Generic.Dictionary(Of Integer, Double), ByVal Fi1Hhpoutbin As Generic.Dictionary(Of Integer, Double), ByVal Fi1rhbin As Generic.Dictionary(Of Integer, Double), ByVal Qauxmotore As Generic.Dictionary(Of Integer, Double), ByRef COPEffettivo As Generic.Dictionary(Of Integer, Double), ByVal ACSmode As Boolean) As Integer

        Dim COP As Double
        Dim j As Integer
        Dim k As Integer
        Dim TeAmbAUX As Single
        Dim FC As Single
        Dim xNodeP As Chilkat.Xml, xNodeT As Chilkat.Xml, xNodeC As Chilkat.Xml
        Dim iFunz As Integer
        Dim span As Integer
        Dim Fibinmax As Single
        Dim nPrCR As Integer
        Dim xArrayTemp, xArrayCop, xArrayCoNH, xArrayPRH, xArrayPH, xArrayPaux As Single()
        Dim Flag As Boolean
        Dim xNodePc As Chilkat.Xml, xNodeEl As Chilkat.Xml
        Dim k2 As Single, wk1 As Single
        Dim Codpozzocal As Integer
        Dim ModFunzionamentoCR As Integer
        Dim FcMod As Single

        Dim tpc As Integer
        Dim TGen As Single
        Dim Paux As Double

        Dim TetaF As Single
        Dim ccr As Single
        Dim fCR As Double
        Dim fldValue As Double
        Dim GUEBin As Double
        Dim LI As New cInterpolazioneLineare

        Flag = False
        If Not xNodePDC Is Nothing Then

            ' The Pozzo_Caldo and Tipo_Circuito codes are read without a Nothing check, so those
            ' nodes must exist or reading Content fails.
            Codpozzocal = LoadNum(xNodePDC.FindChild("Riscaldamento|Pozzo_Caldo|Codice").Content)


            If xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Modalita_Funzionamento") Is Nothing Then
                ModFunzionamentoCR = TipoMFCR.NonDefinita
            Else
                ModFunzionamentoCR = LoadNum(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Modalita_Funzionamento|Codice").Content)
            End If
            ' A missing mode node yields TipoMFCR.NonDefinita, and any value below 1 is lifted to
            ' 1. Only mode 2 is tested later, so every other mode follows the same branches.
            If ModFunzionamentoCR < 1 Then
                ModFunzionamentoCR = 1
            End If

            tpc = CInt(xNodePDC.FindChild("Riscaldamento|Tipo_Circuito|Codice").Content)

            ' With no Temperatura_Generatore node, TGen stays 0, and the Air_HP reference formula
            ' then uses 0 degrees for it.
            TGen = 0
            If Not xNodePDC.FindChild("Riscaldamento|Temperatura_Generatore") Is Nothing Then
                TGen = LoadNum(xNodePDC.FindChild("Riscaldamento|Temperatura_Generatore").Content)
            End If

            Dim myCRSplit As Object
            Dim myGUESplit As Object
            Dim myRHSplit As Object
            Dim xArrayPercPLR() As Object
            Dim xArrayGUECR() As Object
            Dim xArrayRHCR() As Object

            ' The twelve default slots stay Nothing unless the circuit is Water_HP, and they are
            ' read only in the Water_HP part-load case.
            ReDim xArrayPercPLR(11)
            ReDim xArrayGUECR(11)
            ReDim xArrayRHCR(11)

            If tpc = TipoCircuitoPDC.Water_HP Then

                ' Each semicolon list is parsed with Val, so an empty or non-numeric entry becomes
                ' 0. Split always returns at least one element, so an empty string gives a single
                ' 0.
                myCRSplit = Split(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|CR").Content, ";")
                nPrCR = UBound(myCRSplit)
                If nPrCR >= 0 Then
                    ReDim xArrayPercPLR(nPrCR)
                    For span = 0 To nPrCR
                        xArrayPercPLR(span) = Val(myCRSplit(span))
                    Next
                End If

                myGUESplit = Split(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|GUE").Content, ";")
                nPrCR = UBound(myGUESplit)
                If nPrCR >= 0 Then
                    ReDim xArrayGUECR(nPrCR)
                    For span = 0 To nPrCR
                        xArrayGUECR(span) = Val(myGUESplit(span))
                    Next
                End If

                myRHSplit = Split(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|RH").Content, ";")
                nPrCR = UBound(myRHSplit)
                If nPrCR >= 0 Then
                    ReDim xArrayRHCR(nPrCR)
                    For span = 0 To nPrCR
                        xArrayRHCR(span) = Val(myRHSplit(span))
                    Next
                End If

            End If


            ' "Prestazioni" holds one child per source temperature. Each child has a "Temperatura"
            ' value plus one row per supply temperature with Cop, PH, Prh and Paux.
            xNodeP = xNodePDC.FindChild("Riscaldamento|Prestazioni")

            If Not xNodeP Is Nothing Then
                If xNodeP.NumChildren > 0 Then

                    ReDim xArrayTemp(xNodeP.NumChildren - 1)
                    ReDim xArrayCop(xNodeP.NumChildren - 1)
                    ReDim xArrayPH(xNodeP.NumChildren - 1)
                    ReDim xArrayCoNH(xNodeP.NumChildren - 1)
                    ReDim xArrayPRH(xNodeP.NumChildren - 1)
                    ReDim xArrayPaux(xNodeP.NumChildren - 1)

                    For j = 0 To xNodeP.NumChildren - 1

                        xNodeT = xNodeP.GetChild(j)

                        xArrayTemp(j) = LoadNum(xNodeT.FindChild("Temperatura").Content)

                        ' Rows are stored at index k-1, which relies on "Temperatura" being child
                        ' 0. For example, 4 children give iFunz = 3, row arrays 0..2, and loop k =
                        ' 0..3 with k = 0 skipped.
                        iFunz = xNodeT.NumChildren - 1
                        Dim xArrayTemp1(iFunz - 1) As Single
                        Dim xArrayCoNH2(iFunz - 1) As Single
                        Dim xArrayPH2(iFunz - 1) As Single
                        Dim xArrayPrh2(iFunz - 1) As Single
                        Dim xArrayPAux2(iFunz - 1) As Single

                        For k = 0 To iFunz
                            xNodeC = xNodeT.GetChild(k)
                            If xNodeC.Tag <> "Temperatura" Then
                                xArrayTemp1(k - 1) = LoadNum(xNodeC.FindChild("Temperatura").Content)
                                xArrayCoNH2(k - 1) = LoadNum(xNodeC.FindChild("Cop").Content)
                                xArrayPH2(k - 1) = LoadNum(xNodeC.FindChild("PH").Content)
                                xArrayPrh2(k - 1) = LoadNum(xNodeC.FindChild("Prh").Content)
                                xArrayPAux2(k - 1) = LoadNum(xNodeC.FindChild("Paux").Content)
                            End If
                        Next
                        ' The out-of-range flag is raised when TetaC is more than 5 degrees below
                        ' the first or above the last supply temperature in this row set. It is
                        ' never cleared afterwards.
                        If TetaC + 5 < xArrayTemp1(0) Then
                            Flag = True
                        End If
                        If TetaC - 5 > xArrayTemp1(UBound(xArrayTemp1)) Then
                            Flag = True
                        End If

                        xArrayCop(j) = Round(InterpLineare(xArrayTemp1, xArrayCoNH2, iFunz - 1, TetaC), 4)
                        ' PH and Prh are multiplied by 1000 and rounded to whole numbers. For
                        ' example, PH 8.2 becomes 8200.
                        xArrayPH(j) = Round((InterpLineare(xArrayTemp1, xArrayPH2, iFunz - 1, TetaC)) * 1000, 0)
                        If tpc = TipoCircuitoPDC.Water_HP Then
                            xArrayPRH(j) = Round((InterpLineare(xArrayTemp1, xArrayPrh2, iFunz - 1, TetaC)) * 1000, 0)
                            xArrayPaux(j) = Round(InterpLineare(xArrayTemp1, xArrayPAux2, iFunz - 1, TetaC), 3)
                        End If

                        TeAmbAUX = xArrayTemp(j)
                        If tpc = TipoCircuitoPDC.Air_HP Then
                            ' Dividing by the reference COP at this source temperature means that
                            ' multiplying back later reproduces the table. For Water_HP with TetaC
                            ' 35, source 7 and table COP 4.4, the reference is 308.15/28 ≈ 11.005,
                            ' the factor is ≈ 0.400, and 11.005 × 0.400 ≈ 4.4.
                            xArrayCoNH(j) = xArrayCop(j) / ((TetaC + 273.15) / (TGen + 273.15) * (TGen - TeAmbAUX) / (TetaC - TeAmbAUX))
                        Else
                            xArrayCoNH(j) = (xArrayCop(j) * (TetaC - TeAmbAUX)) / (TetaC + 273.15)
                        End If

                    Next


                    ' When these nodes are absent, FcMod and FC keep their default of 0.
                    If Not xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Valore_Minimo_Modulazione") Is Nothing Then
                        FcMod = CSng(LoadNum(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Valore_Minimo_Modulazione").Content))
                    End If
                    If Not xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Fattore_Correzione_Dichiarato") Is Nothing Then
                        FC = LoadNum(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Fattore_Correzione_Dichiarato").Content)
                    End If


                    ' TetaF steps by 1 and is used as the Integer key of every dictionary. A bin
                    ' repeated after conversion would make Add throw.
                    For TetaF = TetaFmin To TetaFmax

                        ' For example, with source temperatures -7..20, a bin of -15 gives -10 <
                        ' -7, so the flag is raised.
                        If TetaF + 5 < xArrayTemp(0) Then
                            Flag = True
                        End If
                        If TetaF - 5 > xArrayTemp(UBound(xArrayTemp)) Then
                            Flag = True
                        End If


                        ' Fibinmax holds the heating capacity interpolated from the PH column at this
                        ' bin.
                        Fibinmax = Round(InterpLineare(xArrayTemp, xArrayPH, UBound(xArrayPH), TetaF), 0)

                        ' ccr is the ratio of demand to available capacity, and the delivered heat
                        ' is capped at capacity. For example, demand 6000 against capacity 8000
                        ' gives ccr 0.75 and stores 6000. Demand 10000 gives ccr 1.25 and stores
                        ' 8000.
                        ccr = 1
                        If Fibinmax > 0 Then
                            ccr = FiHhpoutbin.Item(TetaF) / Fibinmax
                            Fi1Hhpoutbin.Add(TetaF, IIf(ccr > 1, Fibinmax, FiHhpoutbin.Item(TetaF)))
                            If tpc = TipoCircuitoPDC.Water_HP Then
                                ' The RH value is stored here before the wk1 scaling, which is
                                ' applied after the COP step further down.
                                GUEBin = Round(InterpLineare(xArrayTemp, xArrayPRH, UBound(xArrayPRH), TetaF), 0)

                                Fi1rhbin.Add(TetaF, GUEBin)
                                Paux = Round(InterpLineare(xArrayTemp, xArrayPaux, UBound(xArrayPaux), TetaF), 3)

                            Else
                                Fi1rhbin.Add(TetaF, 0)
                            End If
                        Else
                            ' When there is no capacity, ccr stays 1, and the delivered heat and
                            ' RH are both 0.
                            Fi1Hhpoutbin.Add(TetaF, 0)
                            Fi1rhbin.Add(TetaF, 0)
                        End If

                        ' k2 scales the COP and wk1 scales the RH output. Both stay 1 in hot-water
                        ' mode (ACSmode) and whenever no branch below sets them.
                        k2 = 1
                        wk1 = 1

                        If Not ACSmode Then
                            Select Case tpc
                                Case TipoCircuitoPDC.Water_HP

                                    ' The point list starts at (0,0) and ends at (1,1). In between
                                    ' are the declared pairs, with percent divided by 100, taken
                                    ' from last to first and skipping any pair with a zero entry.
                                    ' k2 is then read at ccr.
                                    If Not xArrayPercPLR Is Nothing And Not xArrayGUECR Is Nothing Then
                                        LI.Clear()
                                        LI.AddItem(0, 0)
                                        ' The loop indexes xArrayPercPLR by the bounds of the GUE
                                        ' list (and of the RH list below), so the CR list needs at
                                        ' least as many entries as each of them.
                                        For k = UBound(xArrayGUECR) To 0 Step -1
                                            If xArrayPercPLR(k) <> 0 And xArrayGUECR(k) <> 0 Then
                                                LI.AddItem(xArrayPercPLR(k) / 100, xArrayGUECR(k))
                                            End If
                                        Next
                                        LI.AddItem(1, 1)
                                        k2 = LI.ResValue(ccr)
                                    End If

                                    If Not xArrayPercPLR Is Nothing And Not xArrayRHCR Is Nothing Then
                                        LI.Clear()
                                        LI.AddItem(0, 0)
                                        For k = UBound(xArrayRHCR) To 0 Step -1
                                            If xArrayPercPLR(k) <> 0 And xArrayRHCR(k) <> 0 Then
                                                LI.AddItem(xArrayPercPLR(k) / 100, xArrayRHCR(k))
                                            End If
                                        Next
                                        LI.AddItem(1, 1)

                                        wk1 = LI.ResValue(ccr)

                                    End If

                                Case TipoCircuitoPDC.Air_HP
                                    LI.Clear()
                                    ' Mode 2 selects the first fixed table and every other mode
                                    ' the second. Both tables reach 1 at a ratio of 0.9 or more.
                                    If ModFunzionamentoCR = 2 Then
                                        LI.AddItem(0.1, 0.72)
                                        LI.AddItem(0.2, 0.81)
                                        LI.AddItem(0.3, 0.88)
                                        LI.AddItem(0.4, 0.93)
                                        LI.AddItem(0.5, 0.97)
                                        LI.AddItem(0.6, 0.99)
                                        LI.AddItem(0.7, 1)
                                        LI.AddItem(0.8, 1)
                                        LI.AddItem(0.9, 1)
                                        LI.AddItem(1, 1)
                                    Else
                                        LI.AddItem(0.1, 0.68)
                                        LI.AddItem(0.2, 0.77)
                                        LI.AddItem(0.3, 0.84)
                                        LI.AddItem(0.4, 0.89)
                                        LI.AddItem(0.5, 0.92)
                                        LI.AddItem(0.6, 0.95)
                                        LI.AddItem(0.7, 0.97)
                                        LI.AddItem(0.8, 0.99)
                                        LI.AddItem(0.9, 1)
                                        LI.AddItem(1, 1)
                                    End If
                                    k2 = LI.ResValue(ccr)

                                Case Else
                                    xNodePc = xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto")
                                    If Not xNodePc Is Nothing Then
                                        'Modulante Nuovo metodo
                                        If xNodePc.FindChild("Dati_UNIEN14825").Content <> "True" Then
                                            ' The "True" test ignores case under Option Compare
                                            ' Text. Outside mode 2, FcMod becomes 1, so the
                                            ' correction applies whenever ccr < 1. In mode 2 it
                                            ' applies only below the declared minimum modulation.
                                            If ModFunzionamentoCR <> 2 Then FcMod = 1
                                            If ccr < FcMod Then
                                                If Codpozzocal = 1 Then
                                                    ' Example with FC 0.9 and ccr 0.5: the Codpozzocal =
                                                    ' 1 form gives 1 − 0.9 × 0.5 = 0.55, and the other
                                                    ' form gives 0.5 / (0.45 + 0.1) ≈ 0.909. With FC 0,
                                                    ' the first form gives 1 and the second gives ccr.
                                                    k2 = 1 - FC * (1 - ccr)
                                                Else
                                                    k2 = ccr / (FC * ccr + (1 - FC))
                                                End If
                                            End If

                                        Else
                                            'Modulante Nuovo metodo da linea retta
                                            LI.Clear()
                                            ' This curve starts at (1,1), and Choose with I3 =
                                            ' 2..4 looks up the elements whose id is "B", "C" and
                                            ' "D", adding each one's CR and FCOP pair.
                                            LI.Xdescending(True)
                                            LI.AddItem(1, 1)
                                            For I3 = 2 To 4
                                                xNodeEl = xNodePc.SearchForAttribute(Nothing, "Elemento", "id", Choose(I3, "A", "B", "C", "D"))
                                                If Not xNodeEl Is Nothing Then
                                                    fCR = LoadNum(xNodeEl.FindChild("CR").Content)
                                                    fldValue = LoadNum(xNodeEl.FindChild("FCOP").Content)
                                                    LI.AddItem(fCR, fldValue)
                                                End If
                                            Next

                                            k2 = LI.ResValue(ccr)
                                        End If

                                    End If

                            End Select

                        End If


                        ' This is the reference COP at the bin's temperature, the same expression
                        ' used for the normalisation. When TetaC equals TetaF, the COP stays 0,
                        ' and the effective COP and auxiliary energy for that bin become 0.
                        If tpc = TipoCircuitoPDC.Air_HP Then
                            COP = 0
                            If TetaC - TetaF <> 0 Then
                                COP = (TetaC + 273.15) / (TGen + 273.15) * (TGen - TetaF) / (TetaC - TetaF)
                            End If
                            ' The effective COP is the reference COP × the normalised factor
                            ' interpolated at TetaF × k2, rounded to 4 decimals.
                            COPEffettivo.Add(TetaF, Math.Round(COP * InterpLineare(xArrayTemp, xArrayCoNH, UBound(xArrayTemp), TetaF) * k2, 4))
                        Else
                            COP = 0
                            If TetaC - TetaF <> 0 Then
                                COP = (TetaC + 273.15) / (TetaC - TetaF)
                            End If
                            COPEffettivo.Add(TetaF, Math.Round(COP * InterpLineare(xArrayTemp, xArrayCoNH, UBound(xArrayTemp), TetaF) * k2, 4))

                        End If

                        If tpc = TipoCircuitoPDC.Water_HP Then

                            If Fibinmax > 0 Then
                                ' The RH entry added earlier is now scaled by wk1, which is why
                                ' the RH value was added before this step.
                                Fi1rhbin(TetaF) = Fi1rhbin(TetaF) * wk1
                                If COPEffettivo(TetaF) > 0 Then
                                    ' The auxiliary energy is the delivered heat divided by the
                                    ' effective COP, times Paux as a percentage. For example, 6000
                                    ' / 4 × 5 / 100 = 75. Paux is set in this same bin under the
                                    ' same Water_HP and capacity > 0 conditions.
                                    Qauxmotore.Add(TetaF, Fi1Hhpoutbin(TetaF) / COPEffettivo(TetaF) * (Paux / 100))
                                Else
                                    Qauxmotore.Add(TetaF, 0)
                                End If
                            Else
                                Qauxmotore.Add(TetaF, 0)
                            End If
                        Else
                            Qauxmotore.Add(TetaF, 0)
                        End If

                    Next

                End If
            Else
                Flag = True
            End If

            ' When "Prestazioni" has no children, the bin loop never runs, the dictionaries stay
            ' empty, and -1 is returned.
            If Flag = True Then
                wCOPeffettivo = 1
            Else
                wCOPeffettivo = -1
            End If

        End If

    End Function

    ''' <summary>
    ''' This is the hot-water variant of wCOPeffettivo. It uses the same grid parsing,
    ''' normalisation, return codes and Add-based filling. Fibinmax here is an output dictionary of
    ''' raw capacity per bin, and no demand ratio or part-load factor enters the COP.
    ''' </summary>
    Private Function wCOPeffettivoACS(ByVal TetaC As Single, ByVal TetaFmin As Single, ByVal TetaFmax As Single, ByVal xNodePDC As Chilkat.Xml,
                                           ByVal Fibinmax As Generic.Dictionary(Of Integer, Double),
                                           ByVal Fi1rhbin As Generic.Dictionary(Of Integer, Double),
                                           ByVal Qauxmotore As Generic.Dictionary(Of Integer, Double),
                                           ByVal COPEffettivo As Generic.Dictionary(Of Integer, Double)) As Integer


        Dim j As Integer
        Dim k As Integer
        Dim TeAmbAUX As Single
        Dim xNodeP As Chilkat.Xml, xNodeT As Chilkat.Xml, xNodeC As Chilkat.Xml
        Dim iFunz As Integer
        Dim xArrayCoNH, xArrayPRH, xArrayPaux As Single()

        Dim ModFunzionamentoCR As Integer
        Dim TetaF As Single
        Dim TGen As Single
        Dim Flag As Boolean
        Dim Codpozzocal As Integer
        Dim tpc As Integer
        Dim COP As Double
        Dim Prh1 As Double
        Dim Paux1 As Double
        Flag = False

        If Not xNodePDC Is Nothing Then

            ' As in wCOPeffettivo, these code nodes must exist. The part-load mode is read here
            ' but does not affect any result in this function.
            Codpozzocal = LoadNum(xNodePDC.FindChild("Riscaldamento|Pozzo_Caldo|Codice").Content)

            If xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Modalita_Funzionamento") Is Nothing Then
                ModFunzionamentoCR = TipoMFCR.NonDefinita
            Else
                ModFunzionamentoCR = LoadNum(xNodePDC.FindChild("Riscaldamento|Prestazioni_Carico_Ridotto|Modalita_Funzionamento|Codice").Content)
            End If
            If ModFunzionamentoCR < 1 Then
                ModFunzionamentoCR = 1
            End If


            tpc = CInt(xNodePDC.FindChild("Riscaldamento|Tipo_Circuito|Codice").Content)

            If Not xNodePDC.FindChild("Riscaldamento|Temperatura_Generatore") Is Nothing Then
                TGen = LoadNum(xNodePDC.FindChild("Riscaldamento|Temperatura_Generatore").Content)
            End If

            xNodeP = xNodePDC.FindChild("Riscaldamento|Prestazioni")

            If Not xNodeP Is Nothing Then
                If xNodeP.NumChildren > 0 Then


                    ReDim xArrayCoNH(xNodeP.NumChildren - 1)
                    ReDim xArrayPRH(xNodeP.NumChildren - 1)
                    ReDim xArrayPaux(xNodeP.NumChildren - 1)
                    ' Each array has one slot per source temperature and is filled in the same
                    ' order as the "Prestazioni" children.
                    Dim xArrayTemp = New Single(xNodeP.NumChildren - 1) {}
                    Dim xArrayCop = New Single(xNodeP.NumChildren - 1) {}
                    Dim xArrayPH = New Single(xNodeP.NumChildren - 1) {}


                    For j = 0 To xNodeP.NumChildren - 1

                        xNodeT = xNodeP.GetChild(j)

                        xArrayTemp(j) = LoadNum(xNodeT.FindChild("Temperatura").Content)

                        iFunz = xNodeT.NumChildren - 1
                        Dim xArrayTemp1(iFunz - 1) As Single
                        Dim xArrayCoNH2(iFunz - 1) As Single
                        Dim xArrayPH2(iFunz - 1) As Single
                        Dim xArrayPrh2(iFunz - 1) As Single
                        Dim xArrayPAux2(iFunz - 1) As Single


                        For k = 0 To iFunz
                            xNodeC = xNodeT.GetChild(k)
                            If xNodeC.Tag <> "Temperatura" Then
                                xArrayTemp1(k - 1) = LoadNum(xNodeC.FindChild("Temperatura").Content)
                                xArrayCoNH2(k - 1) = LoadNum(xNodeC.FindChild("Cop").Content)
                                xArrayPH2(k - 1) = LoadNum(xNodeC.FindChild("PH").Content)
                                xArrayPrh2(k - 1) = LoadNum(xNodeC.FindChild("Prh").Content)
                                xArrayPAux2(k - 1) = LoadNum(xNodeC.FindChild("Paux").Content)
                            End If
                        Next
                        ' The same 5-degree tolerance as in wCOPeffettivo flags TetaC outside this
                        ' row set's supply temperatures.
                        If TetaC + 5 < xArrayTemp1(0) Then
                            Flag = True
                        End If
                        If TetaC - 5 > xArrayTemp1(UBound(xArrayTemp1)) Then
                            Flag = True
                        End If
                        ' As in wCOPeffettivo, xArrayCop holds the COP interpolated at TetaC and
                        ' xArrayCoNH the factor-normalised value.
                        xArrayCop(j) = Round(InterpLineare(xArrayTemp1, xArrayCoNH2, iFunz - 1, TetaC), 4)

                        xArrayPH(j) = Round((InterpLineare(xArrayTemp1, xArrayPH2, iFunz - 1, TetaC)) * 1000, 0)
                        If tpc = TipoCircuitoPDC.Water_HP Then
                            xArrayPRH(j) = Round((InterpLineare(xArrayTemp1, xArrayPrh2, iFunz - 1, TetaC)) * 1000, 0)
                            xArrayPaux(j) = Round(InterpLineare(xArrayTemp1, xArrayPAux2, iFunz - 1, TetaC), 3)
                        End If
                        TeAmbAUX = xArrayTemp(j)
                        If tpc = TipoCircuitoPDC.Air_HP Then
                            xArrayCoNH(j) = xArrayCop(j) / ((TetaC + 273.15) / (TGen + 273.15) * (TGen - TeAmbAUX) / (TetaC - TeAmbAUX))
                        Else
                            xArrayCoNH(j) = (xArrayCop(j) * (TetaC - TeAmbAUX)) / (TetaC + 273.15)
                        End If

                    Next

                    ' Every bin adds one key to each of the four dictionaries, so the caller's
                    ' dictionaries must not already hold these integer keys.
                    For TetaF = TetaFmin To TetaFmax


                        If TetaF + 5 < xArrayTemp(0) Then
                            Flag = True
                        End If
                        If TetaF - 5 > xArrayTemp(UBound(xArrayTemp)) Then
                            Flag = True
                        End If

                        'Fibinmax  in base a TBU ---> Fi1max=interp(TU;Tbs;Fi1maxs;Tu)
                        Fibinmax.Add(TetaF, Round(InterpLineare(xArrayTemp, xArrayPH, UBound(xArrayPH), TetaF), 0))

                        ' The RH value is stored unscaled, since there is no wk1 factor in
                        ' hot-water mode. Paux1 is kept for the auxiliary-energy step of this bin.
                        If tpc = TipoCircuitoPDC.Water_HP Then
                            Prh1 = Round(InterpLineare(xArrayTemp, xArrayPRH, UBound(xArrayPRH), TetaF), 0)
                            'fi1rh (in rh= in GUE )


                            Fi1rhbin.Add(TetaF, Prh1)


                            'Paux (in acs)
                            Paux1 = Round(InterpLineare(xArrayTemp, xArrayPaux, UBound(xArrayPaux), TetaF), 3)


                        Else
                            Fi1rhbin.Add(TetaF, 0)

                        End If

                        If tpc = TipoCircuitoPDC.Air_HP Then

                            COP = 0
                            If TetaC - TetaF <> 0 Then
                                COP = (TetaC + 273.15) / (TGen + 273.15) * (TGen - TetaF) / (TetaC - TetaF)
                            End If
                            ' There is no k2 factor, so the effective COP is the reference COP ×
                            ' the normalised factor, rounded to 4 decimals.
                            COPEffettivo.Add(TetaF, Math.Round(COP * InterpLineare(xArrayTemp, xArrayCoNH, UBound(xArrayTemp), TetaF), 4))
                        Else
                            COP = 0
                            If TetaC - TetaF <> 0 Then
                                COP = (TetaC + 273.15) / (TetaC - TetaF)
                            End If
                            COPEffettivo.Add(TetaF, Math.Round(COP * InterpLineare(xArrayTemp, xArrayCoNH, UBound(xArrayTemp), TetaF), 4))

                        End If

                        If tpc = TipoCircuitoPDC.Water_HP Then

                            ' The auxiliary energy uses the full capacity rather than a capped
                            ' demand, and it is 0 whenever the capacity or the COP is not
                            ' positive.
                            If Fibinmax(TetaF) > 0 Then

                                If COPEffettivo(TetaF) > 0 Then
                                    Qauxmotore.Add(TetaF, Fibinmax(TetaF) / COPEffettivo(TetaF) * (Paux1 / 100))
                                Else
                                    Qauxmotore.Add(TetaF, 0)
                                End If
                            Else
                                Qauxmotore.Add(TetaF, 0)
                            End If

                        Else
                            Qauxmotore.Add(TetaF, 0)
                        End If


                    Next

                End If
            Else
                Flag = True
            End If

            'Qauxmotore=FIHHpoutMax/CopACS*PauxACS
            If Flag = True Then
                ' The return codes match wCOPeffettivo: 1 if out of range or "Prestazioni" is
                ' missing, -1 otherwise, and 0 when xNodePDC is Nothing.
                wCOPeffettivoACS = 1
            Else
                wCOPeffettivoACS = -1
            End If

        End If

    End Function


#End Region


End Module
