Option Compare Text

Module mAllineamentoStrutture

    ''' <summary>
    ''' Per-layer arrays are parallel, indexed by layer from the rsi side to the rse side; codice,
    ''' massa, condutti, capter and Intonaco need at least as many elements as spess.
    ''' </summary>
    Structure StrutturaOpacoInput
        Dim GUIDM() As String
        Dim codice() As String
        Dim spess() As Double
        Dim massa() As Single
        Dim condutti() As Single
        Dim condutza() As Single
        Dim capter() As Single
        Dim Categ() As String
        Dim Intonaco() As Boolean
        Dim resistenza() As Single
        Dim rsi As Single
        Dim rse As Single
        Dim Mu() As Double 'resistenza al vapore dei materiali
        Dim NFourier() As Double
        Dim NNodi() As Integer
        Dim Dx() As Double
        Dim CapacitaSpecifica() As Double


    End Structure

    Structure RisultatiOpaco

        '''' <summary>
        '''' spessore totale struttura
        '''' </summary>
        Dim SpessoreTot As Double
        '''' <summary>
        '''' riporta la Massa superficiale della struttura se calcolabile
        '''' </summary>
        Dim MassaSup As Single
        '''' <summary>
        '''' riporta la Massa frontale della struttura se calcolabile
        '''' </summary>
        Dim MassaFront As Single
        '''' <summary>
        '''' riporta la Massa totale della struttura se calcolabile
        '''' </summary>
        Dim MassaTOT As Single

        Dim CtaINT As Single

        Dim CtaEst As Single

        Dim Y12Value As Single

        Dim Y12FA As Single

        Dim Y12TS As Single

        Dim ResistenzaMat As Single

        Dim ResistenzaTot As Single
        Dim trasmittanza As Single

    End Structure
    ''' <summary>
    ''' calcola spessore, masse, parametri dinamici, resistenza e trasmittanza della struttura opaca
    ''' </summary>
    ''' <param name="Stru">La Struttura da analizzare</param>
    ''' <param name="RisultatiStru">i risultati del calcolo</param>
    Public Function CalcoloOpachi(ByRef Stru As StrutturaOpacoInput, ByRef RisultatiStru As RisultatiOpaco) As Boolean
        ' Results are written into RisultatiStru; CtaINT, CtaEst, Y12Value, Y12FA and Y12TS stay 0
        ' when Calcolo13786 fails.
        Dim i As Integer
        Dim txtMat As Collection
        txtMat = New Collection

        Dim spess As Single
        spess = 0

        Dim tmpB As Boolean
        Dim xmlNode As Chilkat.Xml

        'calcolo lo spessore
        For i = 0 To Stru.spess.GetUpperBound(0)
            spess = CSng(spess + Stru.spess(i))
        Next

        'calcolo della massa totale
        RisultatiStru.MassaTOT = 0
        For i = 0 To Stru.spess.GetUpperBound(0)
            ' Total mass is the sum of thickness times density, e.g. 0.3 × 1800 gives 540.
            RisultatiStru.MassaTOT = CSng(RisultatiStru.MassaTOT + (Stru.spess(i) * Stru.massa(i)))
        Next

        For i = 0 To Stru.spess.GetUpperBound(0)
            ' The library file is searched before the user file, so the library entry wins for a
            ' repeated id.
            tmpB = False
            xmlNode = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", Stru.codice(i))
            If Not xmlNode Is Nothing Then
                'materiale di LIBRERIA
                tmpB = CBool(xmlNode.GetChildContent("Isolante"))
            Else
                'materiale utente
                xmlNode = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", Stru.codice(i))
                If Not xmlNode Is Nothing Then
                    tmpB = CBool(xmlNode.GetChildContent("Isolante"))
                End If
            End If

            txtMat.Add(Stru.condutti(i) & vbCrLf & Stru.spess(i) & vbCrLf & Stru.massa(i) & vbCrLf & Stru.Intonaco(i) & vbCrLf & tmpB)
        Next

        RisultatiStru.SpessoreTot = spess
        RisultatiStru.MassaSup = MassaSuperficiale(txtMat)
        RisultatiStru.MassaFront = MassaFrontale(txtMat)


        Dim XmlNode1 As Chilkat.Xml
        Dim XmlChild As Chilkat.Xml
        Dim XmlChild2 As Chilkat.Xml
        'calcolo caso opaco verticale



        XmlNode1 = xml13786
        ' xml13786 is shared, and Clear drops any earlier input and Output before the new request
        ' is built.
        XmlNode1.Clear()
        XmlNode1.Tag = "dataroot"
        XmlNode1.NewChild("Period", CStr(24))
        XmlChild = XmlNode1.NewChild("Layers", "")
        'aggiungo resistenza soglia
        XmlChild2 = XmlChild.NewChild("Layer", "")
        ' Type 1 layers carry only a resistance: rsi first, rse last, with the material layers in
        ' array order between them.
        XmlChild2.NewChild("Type", CStr(1))
        XmlChild2.NewChild("Density", "")
        XmlChild2.NewChild("Thermal_conductivity", "")
        XmlChild2.NewChild("Specific_heat_capacity", "")
        XmlChild2.NewChild("Thickness", "")
        ' CStr formats with the current culture, so every number here goes through ReplaceComma.
        XmlChild2.NewChild("Thermal_resistance", ReplaceComma(CStr(Stru.rsi)))

        For i = 0 To Stru.spess.GetUpperBound(0)
            XmlChild2 = XmlChild.NewChild("Layer", "")
            XmlChild2.NewChild("Type", CStr(2))
            XmlChild2.NewChild("Density", ReplaceComma(CStr(Stru.massa(i))))
            XmlChild2.NewChild("Thermal_conductivity", ReplaceComma(CStr(Stru.condutti(i))))

            XmlChild2.NewChild("Specific_heat_capacity", ReplaceComma(CStr(Stru.capter(i))))

            XmlChild2.NewChild("Thickness", ReplaceComma(CStr(Stru.spess(i))))
            XmlChild2.NewChild("Thermal_resistance", "")
        Next
        'aggiungo resistenza soglia
        XmlChild2 = XmlChild.NewChild("Layer", "")
        XmlChild2.NewChild("Type", CStr(1))
        XmlChild2.NewChild("Density", "")
        XmlChild2.NewChild("Thermal_conductivity", "")
        XmlChild2.NewChild("Specific_heat_capacity", "")
        XmlChild2.NewChild("Thickness", "")
        XmlChild2.NewChild("Thermal_resistance", ReplaceComma(CStr(Stru.rse)))


        If m13786.Calcolo13786(xml13786) Then
            XmlChild = xml13786.FindChild("Output")
            RisultatiStru.CtaINT = CSng(LoadNum(XmlChild.FindChild("HeatCapacity|Internal").Content))
            RisultatiStru.CtaEst = CSng(LoadNum(XmlChild.FindChild("HeatCapacity|External").Content))
            RisultatiStru.Y12Value = CSng(LoadNum(XmlChild.FindChild("Periodic_Thermal_Transmittance|Value").Content))
            RisultatiStru.Y12FA = CSng(LoadNum(XmlChild.FindChild("Periodic_Thermal_Transmittance|DecrementFactor").Content))
            RisultatiStru.Y12TS = CSng(LoadNum(XmlChild.FindChild("Periodic_Thermal_Transmittance|TimeShift").Content))
        Else
            'esiste un errore nei dati
            RisultatiStru.CtaINT = 0
            RisultatiStru.CtaEst = 0
            RisultatiStru.Y12Value = 0
            RisultatiStru.Y12FA = 0
            RisultatiStru.Y12TS = 0
        End If

        'fine calcolo



        'calcolo della resistenza attraverso gli elementi opachi
        RisultatiStru.ResistenzaMat = 0
        Dim valoretmp As Single
        ' The loop length comes from resistenza, but condutti, condutza and spess are indexed, so
        ' they need at least as many elements.
        For i = 0 To Stru.resistenza.GetUpperBound(0)
            valoretmp = CSng(CalcoloResistenza(Stru.condutti(i), Stru.condutza(i), Stru.spess(i)))
            RisultatiStru.ResistenzaMat = RisultatiStru.ResistenzaMat + valoretmp
        Next

        'applico la resistenza
        RisultatiStru.ResistenzaTot = RisultatiStru.ResistenzaMat + Stru.rsi + Stru.rse

        ' A zero total leaves trasmittanza as the caller passed it.
        If RisultatiStru.ResistenzaTot = 0 Then

        Else
            RisultatiStru.trasmittanza = 1 / RisultatiStru.ResistenzaTot
            RisultatiStru.trasmittanza = CSng(Math.Round(RisultatiStru.trasmittanza, 3))

        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns 0 for an empty list and -1 if any layer has zero thickness or density. Plaster is
    ''' excluded only on the first and last layer; inner layers always count.
    ''' </summary>
    Public Function MassaSuperficiale(wc As Microsoft.VisualBasic.Collection) As Single
        Dim SplitTemp
        Dim massaSup As Single
        Dim arrMat() As Single
        Dim arrSpess() As Single
        Dim arrMass() As Single
        Dim arrBool() As Boolean
        Dim i As Integer
        Dim n As Integer

        If wc.Count = 0 Then Return 0

        ReDim arrMat(wc.Count - 1)
        ReDim arrSpess(wc.Count - 1)
        ReDim arrMass(wc.Count - 1)
        ReDim arrBool(wc.Count - 1)
        i = 0
        For Each item In wc
            SplitTemp = Split(CStr(item), vbNewLine)
            arrMat(i) = CSng(SplitTemp(0))
            arrSpess(i) = CSng(SplitTemp(1))
            arrMass(i) = CSng(SplitTemp(2))
            arrBool(i) = CBool(SplitTemp(3))
            i = i + 1
        Next

        'se i materiali hanno massa 0 non posso calcolare
        'la massa superficiale
        For n = 0 To i - 1
            If arrSpess(n) = 0 Or arrMass(n) = 0 Then
                'non posso calcolare la massa superficiale
                Return -1 'comunico all codice chiamante con -1
            End If

        Next

        'calcolo della massa superficiale
        massaSup = 0
        ' For plaster 0.015×1400, brick 0.25×800 and plaster 0.015×1400, only the brick counts,
        ' giving 200.
        If arrBool(0) = False Then
            'procedo solo se non intonaco nel caso di intonaco non considero lo strato
            massaSup = massaSup + (arrMass(0) * arrSpess(0))
        End If

        For n = 1 To i - 2
            massaSup = massaSup + arrMass(n) * arrSpess(n)
        Next

        'se esiste un ultimo elemento distinto dal primo ed il telemento non è un intonaco procedo
        If i > 1 Then
            If arrBool(i - 1) = False Then
                massaSup = massaSup + (arrMass(i - 1) * arrSpess(i - 1))
            End If
        End If

        Return massaSup
    End Function

    ''' <summary>
    ''' prende un collection e resituisce la massa frontale
    ''' </summary>
    Public Function MassaFrontale(wc As Microsoft.VisualBasic.Collection) As Single
        Dim SplitTemp
        Dim arrMat() As Single
        Dim arrSpess() As Single
        Dim arrMass() As Single
        Dim arrBool() As Boolean
        Dim i As Integer
        Dim N As Integer
        Dim spessoreTot As Single

        If wc.Count = 0 Then Return 0

        ReDim arrMat(wc.Count - 1)
        ReDim arrSpess(wc.Count - 1)
        ReDim arrMass(wc.Count - 1)
        ReDim arrBool(wc.Count - 1)
        i = 0
        For Each item In wc
            SplitTemp = Split(CStr(item), vbNewLine)
            arrMat(i) = CSng(SplitTemp(0))
            arrSpess(i) = CSng(SplitTemp(1))
            arrMass(i) = CSng(SplitTemp(2))
            arrBool(i) = CBool(SplitTemp(4))
            i = i + 1
        Next

        'se i materiali hanno massa 0 non posso calcolare
        'la massa frontale
        For N = 0 To i - 1
            If arrSpess(N) = 0 Or arrMass(N) = 0 Then
                'non posso calcolare la massa frontale
                Return -1 'comunico all codice chiamante con -1
            End If

        Next


        'spessore totale
        spessoreTot = 0
        For N = 0 To i - 1
            spessoreTot = spessoreTot + arrSpess(N)
        Next

        Dim sommatmp As Single
        Dim massaTemp As Single
        sommatmp = 0
        massaTemp = 0
        For N = 0 To i - 1
            ' And binds tighter than Or: a layer stops the sum when its conductivity is between 0
            ' and 0.05 or it is flagged insulating.
            If N > 0 AndAlso (arrMat(N) > 0 And arrMat(N) < 0.05 Or arrBool(N) = True) Then
                'mi fermo al primo strato isolante
                Exit For
            End If
            ' Thicknesses 0.1 and 0.2 give a half of 0.15; with densities 1000 and 800 the result
            ' is 100 + 800×0.05 = 140.
            If sommatmp + arrSpess(N) > spessoreTot / 2 Then
                'devo calcolare il valore di x 
                massaTemp = massaTemp + (arrMass(N) * (spessoreTot / 2 - sommatmp))
                Exit For
            End If
            massaTemp = massaTemp + (arrMass(N) * arrSpess(N))

            sommatmp = sommatmp + arrSpess(N)
        Next
        Return massaTemp
    End Function
    ''' <summary>
    ''' ritorna la resistenza al vapore secca in m2h/kPa 
    ''' </summary>
    ''' <param name="Pva">permeananza dell'aria</param>
    ''' <remarks>resistenza al vapore dell'aria secca</remarks>
    Public Function CalcoloResVapDry(Pva As Single) As Single
        ' 187.52/Pva is rounded to an integer, so Pva 2 gives 93.76 and then 94; Math.Round sends
        ' exact midpoints to the even value.
        Dim Temp As Single = 0
        If Pva <> 0 Then
            'm2h/kg
            Temp = CSng(Format(Math.Round(187.52 / Pva, 0), "0"))
        End If

        Return Temp
    End Function
    ''' <summary>
    ''' Commas become dots before splitting, so d must not be a comma; arrRit must already hold at
    ''' least as many elements as there are parts.
    ''' </summary>
    Public Sub SPLITStr(ByVal strSplit As String, ByRef arrRit() As Single, d As String)
        Dim arrStr() As String
        'Inserito QUI in sostituzione della virgola con il punto

        Call SG(strSplit)

        arrStr = Split(strSplit, d)
        Call StToSg(arrStr, arrRit)
    End Sub
    ''' <summary>
    ''' Inverse of SPLITStr: the values of arr joined into strRit, separated by d, each written with
    ''' a decimal point ({20.5, 21} gives "20.5;21").
    ''' </summary>
    Public Sub JOINStr(ByVal arr() As Single, ByRef strRit As String, Optional d As String = ";")
        Dim parti(arr.Length - 1) As String
        For i As Integer = 0 To arr.Length - 1
            parti(i) = ReplaceCommastr(CStr(arr(i)))
        Next i
        strRit = String.Join(d, parti)
    End Sub
    ''' <summary>
    ''' Converter a  ,  in  . giusto in LoadXml e SplitStr in opaccTrasp
    ''' </summary>
    ''' <param name="st"></param>
    Public Sub SG(ByRef st As String)
        st = Replace(st, ",", ".")
    End Sub
    Public Sub StToSg(ByVal strArr() As String, ByRef sngarr() As Single)
        Dim i As Integer
        For i = 0 To strArr.GetUpperBound(0)
            ' Val reads a dot as the decimal separator whatever the culture, and returns 0 for
            ' text without a leading number.
            sngarr(i) = CSng(Val(Replace(strArr(i), ",", common.separatoreDecimale)))
        Next i
    End Sub

End Module
