''' <summary>
''' Computes the periodic thermal behaviour of a multilayer wall from an XML description and appends
''' the results to that same XML. Calcolo13786 reads the Period in hours and each child of Layers. A
''' child is either a fixed thermal resistance (Type 1) or a homogeneous layer (Type 2) with
''' density, conductivity, specific heat and thickness, and for each homogeneous layer it derives a
''' penetration depth and a thickness ratio. TransferMatrix builds one 2×2 complex matrix per layer
''' and chains them in document order. It then writes the matrix elements, admittances, heat
''' capacities, U-value and periodic transmittance under a new Output child. The module field pi is
''' set at the start of each Calcolo13786 call and read only in that function.
''' </summary>
Module m13786
    Dim pi As Double

    Public Function Calcolo13786(xmlCT As Chilkat.Xml) As Boolean
        pi = 4 * Math.Atan(1)
        ' Any runtime error from here on jumps to ErrorExitCatch, so the function returns the
        ' Boolean default False instead of raising. This includes a missing Layers element, where
        ' xmlLays stays Nothing.
        On Error GoTo ErrorExitCatch

        ' Val reads the leading number using a period as decimal separator and yields 0 for
        ' non-numeric text.
        Dim period As Double = Val(xmlCT.GetChildContent("Period"))

        Const conductivity As Integer = 1
        Const layer As Integer = 2
        Dim numLayers As Integer = 0

        Dim xmlLays As Chilkat.Xml = xmlCT.FindChild("Layers")
        If Not xmlLays Is Nothing Then
            numLayers = xmlLays.NumChildren
        End If
        ' VB array bounds are inclusive, so each array has numLayers+1 slots; only indices 0 to
        ' numLayers-1 are filled and read.
        Dim layerType(numLayers) As Integer
        Dim lambda(numLayers) As Double
        Dim density(numLayers) As Double
        Dim thermCap(numLayers) As Double
        Dim thick(numLayers) As Double

        Dim Res(numLayers) As Double
        Dim ppd(numLayers) As Double
        Dim xi(numLayers) As Double


        ' FirstChild2 moves the Chilkat cursor object itself onto the first layer, so xmlLays now
        ' stands for the current layer rather than the Layers element.
        xmlLays.FirstChild2()
        Dim ly As Integer = -1
        While Not xmlLays Is Nothing
            ly += 1
            layerType(ly) = xmlLays.GetChildIntValue("Type")
            ' Layers whose Type is neither 1 nor 2 leave all their array slots at zero.
            If layerType(ly) = conductivity Then
                'Conducibilità
                Res(ly) = Val(xmlLays.GetChildContent("Thermal_resistance"))
            ElseIf layerType(ly) = layer Then
                density(ly) = Val(xmlLays.GetChildContent("Density"))
                lambda(ly) = Val(xmlLays.GetChildContent("Thermal_conductivity"))
                thermCap(ly) = Val(xmlLays.GetChildContent("Specific_heat_capacity"))
                thick(ly) = Val(xmlLays.GetChildContent("Thickness"))
            End If

            ' NextSibling2 returns 0 when no sibling follows; clearing xmlLays is the only way the
            ' loop ends.
            If xmlLays.NextSibling2() = 0 Then
                xmlLays = Nothing
            End If
        End While

        For ly = 0 To numLayers - 1
            If layerType(ly) = layer Then
                ' Penetration depth in metres, with the period converted to seconds. Example: λ
                ' 1.0, density 2000, heat capacity 1000, period 24 h gives
                ' sqrt(86400/(π·2,000,000)) ≈ 0.1173 m.
                ppd(ly) = Math.Sqrt(lambda(ly) * (period * 3600) / (pi * density(ly) * thermCap(ly)))
                ' Thickness relative to penetration depth; a 0.2 m layer with the depth above
                ' gives ξ ≈ 1.705.
                xi(ly) = thick(ly) / ppd(ly)

            End If
        Next ly


        TransferMatrix(period, numLayers, layerType, lambda, thick, Res, ppd, xi, xmlCT)
        ' Turns the error handler off before the normal return so the label below is reached only
        ' through an error.
        On Error GoTo 0

        Return True
ErrorExitCatch:
    End Function
    Sub TransferMatrix(period As Double, numLayers As Integer, ByRef typ() As Integer, ByRef cond() As Double, ByRef thick() As Double, ByRef Res() As Double, ByRef ppd() As Double, ByRef xi() As Double, xmlOutx As Chilkat.Xml)

        Dim i As Integer
        Dim tempD As Double, phi As Double

        Dim Overallmatrix As CComplexMatrix
        Dim [single] As New CComplexMatrix
        [single].z11 = New CComplexNumber
        [single].z12 = New CComplexNumber
        [single].z21 = New CComplexNumber
        [single].z22 = New CComplexNumber


        Dim tempain As CComplexNumber

        Dim jobj(numLayers - 1) As CComplexMatrix


        ' Converts a phase angle in radians to hours of the period: phi = T/2π, so with T = 24 an
        ' angle of π/2 becomes 6 hours.
        phi = period / (8 * Math.Atan(1))

        For i = 0 To numLayers - 1

            jobj(i) = New CComplexMatrix
            jobj(i).z11 = New CComplexNumber
            jobj(i).z12 = New CComplexNumber
            jobj(i).z21 = New CComplexNumber
            jobj(i).z22 = New CComplexNumber

            ' A pure resistance R contributes the real matrix [[1, −R], [0, 1]].
            If typ(i) = 1 Then
                jobj(i).z11.x = 1
                jobj(i).z12.x = -Res(i)

                jobj(i).z22.x = 1
            ElseIf typ(i) = 2 Then
                ' A homogeneous layer's elements are built from cosh, sinh, cos and sin of ξ. The
                ' off-diagonal terms are scaled by depth/(2λ) and λ/depth, and z22 equals z11.
                tempD = xi(i)
                jobj(i).z11.x = cosh(tempD) * Math.Cos(tempD)
                jobj(i).z11.y = sinh(tempD) * Math.Sin(tempD)

                jobj(i).z12.x = -(ppd(i) / (2 * cond(i))) * (sinh(tempD) * Math.Cos(tempD) + cosh(tempD) * Math.Sin(tempD))
                jobj(i).z12.y = -(ppd(i) / (2 * cond(i))) * (cosh(tempD) * Math.Sin(tempD) - sinh(tempD) * Math.Cos(tempD))

                jobj(i).z21.x = -(cond(i) / ppd(i)) * (sinh(tempD) * Math.Cos(tempD) - cosh(tempD) * Math.Sin(tempD))
                jobj(i).z21.y = -(cond(i) / ppd(i)) * (sinh(tempD) * Math.Cos(tempD) + cosh(tempD) * Math.Sin(tempD))

                jobj(i).z22.x = jobj(i).z11.x
                jobj(i).z22.y = jobj(i).z11.y

            End If

        Next i

        Overallmatrix = New CComplexMatrix
        Overallmatrix.z11 = New CComplexNumber
        Overallmatrix.z12 = New CComplexNumber
        Overallmatrix.z21 = New CComplexNumber
        Overallmatrix.z22 = New CComplexNumber

        ' The running product starts from layer 0, and numLayers must be at least 1 or jobj(0)
        ' does not exist.
        Overallmatrix = jobj(0).CopyMz

        ' Each later layer is combined with the running result in index order, so the order of the
        ' Layers children in the XML affects the outcome.
        For i = 1 To numLayers - 1
            Overallmatrix = Overallmatrix.MultiplyMZ(jobj(i), Overallmatrix)
        Next
        [single].z11.x = Math.Sqrt((Overallmatrix.z11.x ^ 2) + (Overallmatrix.z11.y ^ 2))
        [single].z11.y = Math.Atan2(Overallmatrix.z11.x, Overallmatrix.z11.y)
        [single].z12.x = Math.Sqrt((Overallmatrix.z12.x ^ 2) + (Overallmatrix.z12.y ^ 2))
        [single].z12.y = Math.Atan2(Overallmatrix.z12.x, Overallmatrix.z12.y)
        [single].z21.x = Math.Sqrt((Overallmatrix.z21.x ^ 2) + (Overallmatrix.z21.y ^ 2))
        [single].z21.y = Math.Atan2(Overallmatrix.z21.x, Overallmatrix.z21.y)
        [single].z22.x = Math.Sqrt((Overallmatrix.z22.x ^ 2) + (Overallmatrix.z22.y ^ 2))
        [single].z22.y = Math.Atan2(Overallmatrix.z22.x, Overallmatrix.z22.y)

        Dim xmlOut As Chilkat.Xml = xmlOutx.NewChild("Output", "")

        xmlOut.NewChild("Period", period)
        Dim xmlTransMat As Chilkat.Xml = xmlOut.NewChild("Transfer_Matrix", "")

        Dim xmlZ As Chilkat.Xml = xmlTransMat.NewChild("Z11", "")
        xmlZ.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(Overallmatrix.z11), 4)))
        ' TimeShift turns each element's phase angle into hours via phi and rounds to two
        ' decimals, while Modulus keeps four.
        xmlZ.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ(Overallmatrix.z11) * phi, 2)))

        xmlZ = xmlTransMat.NewChild("Z21", "")
        xmlZ.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(Overallmatrix.z21), 4)))
        xmlZ.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ(Overallmatrix.z21) * phi, 2)))

        xmlZ = xmlTransMat.NewChild("Z12", "")
        xmlZ.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(Overallmatrix.z12), 4)))
        xmlZ.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ(Overallmatrix.z12) * phi, 2)))

        xmlZ = xmlTransMat.NewChild("Z22", "")
        xmlZ.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(Overallmatrix.z22), 4)))
        xmlZ.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ(Overallmatrix.z22) * phi, 2)))

        ' Internal admittance comes from z11 and z12; ArgZ1 adds π to the phase before it is
        ' turned into hours.
        tempain = Overallmatrix.z11.DivideZ(Overallmatrix.z11, Overallmatrix.z12)

        Dim xmlAdm As Chilkat.Xml = xmlOut.NewChild("Admittance", "")
        Dim xmlEl As Chilkat.Xml = xmlAdm.NewChild("Internal", "")
        xmlEl.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(tempain), 4)))
        xmlEl.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ1(tempain) * phi, 4)))

        ' External admittance uses z22 in place of z11 with the same z12.
        tempain = Overallmatrix.z11.DivideZ(Overallmatrix.z22, Overallmatrix.z12)

        xmlEl = xmlAdm.NewChild("External", "")
        xmlEl.AddAttribute("Modulus", mFunctionXml.ReplaceComma(Math.Round(ModZ(tempain), 4)))
        xmlEl.AddAttribute("TimeShift", mFunctionXml.ReplaceComma(Math.Round(ArgZ1(tempain) * phi, 2)))
        tempain = Nothing

        Dim xmlHeatCapacity As Chilkat.Xml = xmlOut.NewChild("HeatCapacity", "")
        xmlHeatCapacity.NewChild("Internal", mFunctionXml.ReplaceComma(Math.Round(GetCapacity(Overallmatrix.z11, Overallmatrix.z12, period), 4)))
        xmlHeatCapacity.NewChild("External", mFunctionXml.ReplaceComma(Math.Round(GetCapacity(Overallmatrix.z22, Overallmatrix.z12, period), 4)))

        Dim Uv As Double
        ' Steady-state U-value from the summed layer resistances, independent of the period.
        Uv = Uvalue(numLayers, typ, cond, thick, Res)
        xmlOut.NewChild("U-Value", mFunctionXml.ReplaceComma(Math.Round(Uv, 4)))

        Dim complexD As New CComplexNumber

        complexD.x = 1

        ' Periodic thermal transmittance is the modulus of 1 divided by z12.
        complexD = complexD.DivideZ(complexD, Overallmatrix.z12)

        Dim periodicThermTransmittance As Double = ModZ(complexD)

        Dim decrementFactor As Double
        ' When Uv is not positive the decrement factor stays 0.
        If Uv > 0 Then
            decrementFactor = periodicThermTransmittance / Uv
        End If
        ' Time shift is the negated phase of z12 plus π, expressed in hours.
        Dim timeShift As Double = ArgZ1(Overallmatrix.z12) * phi * -1
        complexD = Nothing
        Dim xmlPTT As Chilkat.Xml = xmlOut.NewChild("Periodic_Thermal_Transmittance", "")
        xmlPTT.NewChild("Value", mFunctionXml.ReplaceComma(Math.Round(periodicThermTransmittance, 4)))
        xmlPTT.NewChild("DecrementFactor", mFunctionXml.ReplaceComma(Math.Round(decrementFactor, 4)))
        xmlPTT.NewChild("TimeShift", mFunctionXml.ReplaceComma(Math.Round(timeShift, 2)))

        For i = 0 To numLayers - 1
            jobj(i) = Nothing
        Next
        Overallmatrix = Nothing

        [single] = Nothing

    End Sub
    ''' <summary>
    ''' Adds R for Type 1 layers and thickness/λ for Type 2 layers, then inverts. Example: 0.2 m at
    ''' λ 1.0 plus R 0.17 gives 0.37, so U ≈ 2.7027. With no layers the sum is 0 and Double division
    ''' yields Infinity.
    ''' </summary>
    Private Function Uvalue(numLayers As Integer, ByRef typ() As Integer, ByRef cond() As Double, ByRef thick() As Double, ByRef Res() As Double) As Double

        Dim k As Integer
        Dim TotalRes As Double = 0.0

        For k = 0 To numLayers - 1
            If (typ(k) = 1) Then
                TotalRes = TotalRes + Res(k)
            ElseIf (typ(k) = 2) Then
                TotalRes = TotalRes + thick(k) / cond(k)
            End If
        Next k
        Uvalue = 1 / TotalRes
    End Function

    ''' <summary>
    ''' Heat capacity from |(z − 1)/z12| divided by the angular frequency, scaled by 0.001.
    ''' </summary>
    Private Function GetCapacity(ByRef z11 As CComplexNumber, ByRef z12 As CComplexNumber, period As Double) As Double
        Dim temptemp As New CComplexNumber
        ' Angular frequency in rad/s; a 24 h period gives 2π/86400 ≈ 7.272e-5.
        Dim omega As Double = 2 * (4 * Math.Atan(1)) / (period * 3600)
        temptemp = temptemp.ReturnComplexNumber(z11.x, z11.y)
        ' Only the real part is reduced by 1, which subtracts 1 from the complex value.
        temptemp.x = temptemp.x - 1
        temptemp = temptemp.DivideZ(temptemp, z12)
        GetCapacity = 0.001 * ModZ(temptemp) / omega

        temptemp = Nothing
    End Function
    ''' <summary>
    ''' Hyperbolic cosine from its exponential definition; for x = 1 it gives about 1.5431.
    ''' </summary>
    Private Function cosh(x As Double) As Double

        cosh = 0.5 * (Math.Exp(x) + Math.Exp(-x))

    End Function
    Private Function sinh(x As Double) As Double

        sinh = 0.5 * (Math.Exp(x) - Math.Exp(-x))
    End Function
    ''' <summary>
    ''' Modulus of a complex value; 3 + 4i gives 5.
    ''' </summary>
    Private Function ModZ(ByRef Z As CComplexNumber) As Double

        ModZ = Math.Sqrt((Z.x ^ 2) + (Z.y ^ 2))
    End Function
    Private Function ArgZ(ByRef Z As CComplexNumber) As Double
        ' Atan2 with y first returns the angle in the range −π to π.
        ArgZ = Math.Atan2(Z.y, Z.x)
    End Function
    ''' <summary>
    ''' Shifting by π moves the result into the range 0 to 2π, so a value on the negative real axis
    ''' reads as 0 rather than π.
    ''' </summary>
    Private Function ArgZ1(ByRef Z As CComplexNumber) As Double
        ' ritorna Arg(Z)+Pi


        ArgZ1 = ArgZ(Z) + 4 * Math.Atan(1)

    End Function
End Module
