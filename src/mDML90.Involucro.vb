' Computes envelope quantities for each building in a Chilkat XML project tree and writes them
' back into that tree as child nodes and attributes. CalcoloInvolucro walks the Edifici|Edificio
' siblings and runs each stage in a fixed order, stopping at the first one that returns False.
' CalcoloAsol descends Zone → Ambienti → Elementi|Esterno and, for opaque and transparent
' components, combines the helper calculators and coefficient tables into Asol values. CalcoloNC
' descends Elementi|Climatizzato and sums surface × transmittance for each level-0 element and its
' level-1 followers into Hia. Twelve-entry arrays are kept in step with gMonthDesc throughout, and
' EdRif switches to fixed shading values and skips the Btrx alignment.
Option Compare Text
Imports Ionic.Zip
Imports System.Xml
Imports Chilkat
Partial Module mDML90

    ''' <summary>
    ''' Returns True whenever it completes; a missing child that it reads through .Content (Zone,
    ''' Ambiente_confinante|Codice, the Valore and shading paths) raises instead of returning False.
    ''' </summary>
    Private Function CalcoloAsol(ByVal XmlI As Xml, ByVal EdRif As Boolean) As Boolean
        Dim xmlZone, xmlAmbiente, xmlElemento, xmlProprieta As Xml
        Dim Xml As Xml
        Dim nZone, nAmbiente As Integer
        Dim nElemento As Long
        Dim fattore_assorbimento_solare As Double
        Dim trasmittanza_Termica As Double
        Dim riscaldamento, raffrescamento As Double
        Dim Asol1val As Double
        ' ftfs and fshsgl receive fresh arrays from the helpers, while aGgl, aGglshs and Asol are
        ' reused across elements and fully overwritten for indexes 0 to 11 each time.
        Dim ftfs As Double()
        Dim aGgl(11) As Double
        Dim aGglshs(11) As Double
        Dim fshsgl As Double()
        Dim FF As Double
        Dim Asol(11) As Double
        Dim ggl As Double
        Dim Esposizione As String
        '
        xmlZone = XmlI.FindChild("Zone")

        For nZone = 0 To xmlZone.NumChildren - 1
            xmlAmbiente = xmlZone.GetChild(nZone).FindChild("Ambienti")
            If xmlAmbiente Is Nothing Then Continue For
            For nAmbiente = 0 To xmlAmbiente.NumChildren - 1
                xmlElemento = xmlAmbiente.GetChild(nAmbiente).FindChild("Elementi|Esterno")
                If xmlElemento Is Nothing Then Continue For
                For nElemento = 0 To xmlElemento.NumChildren - 1
                    xmlProprieta = xmlElemento.GetChild(nElemento)
                    ' Only components whose Ambiente_confinante|Codice is "1" are processed; every
                    ' other component is left untouched.
                    If xmlProprieta.FindChild("Ambiente_confinante|Codice").Content = "1" Then
                        Select Case XMLValueFromPath(xmlProprieta, "Tipo_Di_Componente|Codice")
                            Case "1" 'opaco

                                fattore_assorbimento_solare = LoadNum(xmlProprieta.FindChild("Fattore_assorbimento_solare").Content)
                                trasmittanza_Termica = LoadNum(xmlProprieta.FindChild("Trasmittanza_Termica").Content)
                                '-------------------- Invernale -----------------------------------
                                riscaldamento = LoadNum(xmlProprieta.FindChild("Valore|Riscaldamento").Content)
                                ' Opaque Asol is absorption × 0.04 × U × surface, e.g. 0.6 × 0.04
                                ' × 0.3 × 10 = 0.072, computed once with the heating surface and
                                ' once with the cooling surface.
                                Asol1val = calcolaAsolOpaco(fattore_assorbimento_solare, trasmittanza_Termica, riscaldamento)
                                Xml = xmlProprieta.FindChild("Invernale")
                                ' A new Invernale node gets Asol as a child, while an existing one
                                ' has Asol updated in place, so repeated runs do not duplicate the
                                ' node.
                                If Xml Is Nothing Then
                                    Xml = xmlProprieta.NewChild("Invernale", "")
                                    Xml.NewChild("Asol", ReplaceComma(Math.Round(Asol1val, 5)))
                                Else
                                    Xml.UpdateChildContent("Asol", ReplaceComma(Math.Round(Asol1val, 5)))
                                End If

                                '----------------------- Estivo ----------------------------------------
                                raffrescamento = LoadNum(xmlProprieta.FindChild("Valore|Raffrescamento").Content)
                                Asol1val = calcolaAsolOpaco(fattore_assorbimento_solare, trasmittanza_Termica, raffrescamento)
                                Xml = xmlProprieta.FindChild("Estivo")
                                If Xml Is Nothing Then
                                    Xml = xmlProprieta.NewChild("Estivo", "")
                                    Xml.NewChild("Asol", ReplaceComma(Math.Round(Asol1val, 5)))
                                Else
                                    Xml.UpdateChildContent("Asol", ReplaceComma(Math.Round(Asol1val, 5)))
                                End If

                            Case "2" 'trasparente

                                ' The same Esposizione text feeds both fattoreEsposizioneFw and
                                ' calcolaFshgl, so the column picked in each table depends on this
                                ' exact string.
                                Esposizione = xmlProprieta.FindChild("Esposizione|Descrizione").Content
                                ggl = LoadNum(xmlProprieta.FindChild("Trasmittanza_Energia_Solare|Ggl").Content)
                                ' Two is passed as numero_vetri, so only the first coefficient
                                ' table in fattoreEsposizioneFw is used here.
                                ftfs = fattoreEsposizioneFw(Esposizione, 2)
                                Dim i As Integer
                                ' aGgl(i) = ggl × fw(i) for each of the twelve entries, e.g. ggl
                                ' 0.6 with fw 0.9 gives 0.54.
                                For i = 0 To 11
                                    aGgl(i) = ggl * ftfs(i)
                                Next
                                Dim Schermatura_perm_Fgl As Double
                                Schermatura_perm_Fgl = LoadNum(xmlProprieta.FindChild("Schermatura_Permanente|Fglsh").Content)
                                ' With EdRif every shaded value is fixed at 0.35; otherwise each
                                ' entry is the exposed value scaled by the permanent shading
                                ' factor Fglsh.
                                If EdRif Then
                                    For i = 0 To 11
                                        aGglshs(i) = 0.35
                                    Next
                                Else
                                    For i = 0 To 11
                                        aGglshs(i) = aGgl(i) * Schermatura_perm_Fgl
                                    Next
                                End If
                                ' The mobile shading state counts as present only when its content
                                ' equals "True"; under Option Compare Text this comparison ignores
                                ' case.
                                fshsgl = calcolaFshgl(IIf(xmlProprieta.FindChild("Schermatura_Mobile|Stato").Content = "True", True, False), Esposizione, aGgl, aGglshs)
                                Xml = xmlProprieta.FindChild("Schermatura_Mobile|Gglsh")
                                ' Gglsh is created only if Schermatura_Mobile already exists;
                                ' without that parent, no per-entry shaded values are written.
                                If Xml Is Nothing Then
                                    Dim Xpar As Xml = xmlProprieta.FindChild("Schermatura_Mobile")
                                    If Xpar Is Nothing = False Then
                                        Xml = Xpar.NewChild("Gglsh", Nothing)
                                    End If
                                Else
                                    ' Old attributes are cleared before the twelve are re-added,
                                    ' so reruns replace values instead of failing on or
                                    ' duplicating names.
                                    Xml.RemoveAllAttributes()
                                End If
                                If Xml Is Nothing = False Then
                                    For i = 0 To 11
                                        Xml.AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(aGglshs(i), 5)))
                                    Next
                                End If
                                Dim ggl_valsh As Single
                                If EdRif Then
                                    ggl_valsh = 0.35
                                Else
                                    ' Stored as Single after rounding to two decimals, e.g. Fglsh
                                    ' 1 and ggl 0.6 give 0.54.
                                    ggl_valsh = Math.Round(Schermatura_perm_Fgl * ggl * 0.9, 2)
                                End If
                                Xml = xmlProprieta.FindChild("Schermatura_Mobile")
                                If Not Xml Is Nothing Then
                                    Xml.UpdateChildContent("Gglsh_Val", ReplaceComma(ggl_valsh))
                                End If

                                '---------------------- Invernale ------------------------
                                riscaldamento = LoadNum(xmlProprieta.FindChild("Valore|Riscaldamento").Content)
                                ' FF = 1 − glass/surface, e.g. glass 1.2 on surface 1.5 gives 0.2,
                                ' so (1 − FF) × surface in calcolaAsolTrasparente equals the glass
                                ' area 1.2.
                                FF = calcolaFf(LoadNum(xmlProprieta.FindChild("Superficie_Vetro_Totale|Riscaldamento").Content), riscaldamento)

                                ' Asol is filled in place, and the heating values must be written
                                ' to Invernale|Asol before the cooling call below overwrites the
                                ' same array.
                                calcolaAsolTrasparente(Asol, fshsgl, aGgl, FF, riscaldamento)

                                ' When Invernale|Asol is missing, MakeSureXMLPathExists supplies
                                ' the Invernale parent so the new Asol node always has one.
                                Xml = xmlProprieta.FindChild("Invernale|Asol")
                                If Xml Is Nothing Then
                                    Xml = MakeSureXMLPathExists(xmlProprieta, "Invernale").NewChild("Asol", Nothing)
                                Else
                                    Xml.RemoveAllAttributes()
                                End If
                                For i = 0 To 11
                                    Xml.AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(Asol(i), 5)))
                                Next
                                '--------------------- Estivo -----------------------------
                                raffrescamento = LoadNum(xmlProprieta.FindChild("Valore|Raffrescamento").Content)
                                ' FF is recomputed with the cooling surfaces, so the Ff node
                                ' written next holds the cooling value, not the heating one.
                                FF = calcolaFf(LoadNum(xmlProprieta.FindChild("Superficie_Vetro_Totale|Raffrescamento").Content), raffrescamento)
                                calcolaAsolTrasparente(Asol, fshsgl, aGgl, FF, raffrescamento)

                                Xml = xmlProprieta.FindChild("Ff")
                                If Xml Is Nothing Then
                                    xmlProprieta.NewChild("Ff", ReplaceComma(FF))
                                Else
                                    xmlProprieta.UpdateChildContent("Ff", ReplaceComma(FF))
                                End If

                                Xml = xmlProprieta.FindChild("Estivo|Asol")
                                If Xml Is Nothing Then
                                    Xml = MakeSureXMLPathExists(xmlProprieta, "Estivo").NewChild("Asol", Nothing)
                                Else
                                    Xml.RemoveAllAttributes()
                                End If
                                For i = 0 To 11
                                    Xml.AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(Asol(i), 5)))
                                Next
                                '
                                ' calcolo hr
                                Dim hr As Single = calcolaHr(Math.Round(LoadNum(xmlProprieta.FindChild("Emissivita_Superficie_Esterna").Content), 3))
                                ' The rounded Fglsh read earlier is written back only if the
                                ' Schermatura_Permanente node exists.
                                Xml = xmlProprieta.FindChild("Schermatura_Permanente")
                                If Not Xml Is Nothing Then
                                    Xml.UpdateChildContent("Fglsh", ReplaceComma(Math.Round(Schermatura_perm_Fgl, 3)))
                                End If
                                Xml = xmlProprieta.FindChild("Schermatura_Mobile")
                                ' hr is the external emissivity (rounded to three decimals) times
                                ' 5, then rounded again to three decimals.
                                xmlProprieta.UpdateChildContent("hr", ReplaceComma(Math.Round(hr, 3)))
                        End Select
                    End If
                Next
            Next

        Next
        Return True
    End Function

    ''' <summary>
    ''' Linear in emissivity: 0.9 gives 4.5.
    ''' </summary>
    Public Function calcolaHr(ByVal emissivita As Double) As Double
        Return emissivita * 5
    End Function
    ''' <summary>
    ''' Fills the caller's Asol array with fshgl × ggl × (1 − FF) × surface per entry, rounded to
    ''' five decimals; all four arrays need at least twelve entries.
    ''' </summary>
    Public Sub calcolaAsolTrasparente(ByRef Asol() As Double, ByVal fshgl() As Double, ByVal aGgl() As Double, ByVal FF As Double, ByVal Superficie_Serramento As Double) '
        For i = 0 To 11
            Asol(i) = Math.Round(fshgl(i) * aGgl(i) * (1 - FF) * Superficie_Serramento, 5)
        Next
    End Sub

    ''' <summary>
    ''' When the surface is zero no Return runs and the function yields the default Double 0, so the
    ''' caller's Asol also becomes 0 because the surface multiplies it.
    ''' </summary>
    Public Function calcolaFf(ByVal SuperficieVetro As Double, ByVal SuperficieSerramento As Double) As Double

        If SuperficieSerramento <> 0 Then
            Return 1 - (SuperficieVetro / SuperficieSerramento)
        End If
    End Function

    ''' <summary>
    ''' Each entry defaults to 1, and stays 1 when mobile shading is absent, the exposure is
    ''' "Orizzontale (pavimento)", or the exposed ggl for that entry is 0.
    ''' </summary>
    Public Function calcolaFshgl(ByVal schermatura_mobile_presente As Boolean, ByVal esposizione As String, ByVal aGgl() As Double, ByVal aGglsh() As Double) As Double()
        Dim retval(11) As Double
        Dim a() As Double
        Dim nMese As Integer
        For nMese = 0 To 11
            retval(nMese) = 1 '( al minimo ho questo valore (se le condizioni sono rispettate)
        Next
        'Esposiziome orizzontale sempre senza schermature mobili
        If schermatura_mobile_presente = True And esposizione <> "Orizzontale (pavimento)" Then '
            ' For "Orizzontale (copertura)" every weight is 1, so each result reduces to
            ' gglsh/ggl.
            If esposizione = "Orizzontale (copertura)" Then
                ReDim a(11)
                For nMese = 0 To 11
                    a(nMese) = 1
                Next
            Else
                ' Any other exposure takes its weights from the cFshwith table; an exposure that
                ' the table does not recognise gets all zeros and therefore results of 1.
                a = cFshwith(esposizione)
            End If
            For nMese = 0 To 11
                If aGgl(nMese) <> 0 Then
                    ' Weighted blend divided by ggl, e.g. a 0.8, ggl 0.6, gglsh 0.21: (0.2 × 0.6 +
                    ' 0.8 × 0.21) / 0.6 = 0.48; the zero test above prevents division by zero.
                    retval(nMese) = ((1 - a(nMese)) * aGgl(nMese) + a(nMese) * aGglsh(nMese)) / aGgl(nMese)
                End If
            Next
        End If
        Return retval
    End Function
    ''' <summary>
    ''' The parameter is untyped, so it arrives as Object; LCase and Trim make the match ignore case
    ''' and surrounding spaces.
    ''' </summary>
    Public Function cFshwith(ByVal esposizione) As Double()
        Dim retval(11) As Double
        Dim kval As Object
        ' Unmatched exposures keep column 0, which is 0 in every row.
        Dim nOrient As Integer = 0
        Dim n As Integer
        Dim s As String
        s = LCase(Trim(esposizione))
        If s = "nord" Then
            nOrient = 0
        ElseIf s = "nord/est" Then
            nOrient = 1
        ElseIf s = "est" Then
            nOrient = 2
        ElseIf s = "sud/est" Then
            nOrient = 3
        ElseIf s = "sud" Then
            nOrient = 4
        ElseIf s = "sud/ovest" Then
            nOrient = 5
        ElseIf s = "ovest" Then
            nOrient = 6
        ElseIf s = "nord/ovest" Then
            nOrient = 7
        End If
        ' Row n of the table gives the eight exposure columns for result entry n − 1.
        For n = 1 To 12
            Select Case n
                Case 1
                    kval = New Double() {0, 0.26, 0.52, 0.665, 0.81, 0.6, 0.39, 0.195}
                Case 2
                    kval = New Double() {0, 0.24, 0.48, 0.65, 0.82, 0.685, 0.55, 0.275}
                Case 3
                    kval = New Double() {0, 0.33, 0.66, 0.735, 0.81, 0.72, 0.63, 0.315}
                Case 4
                    kval = New Double() {0, 0.355, 0.71, 0.725, 0.74, 0.68, 0.62, 0.31}
                Case 5
                    kval = New Double() {0, 0.355, 0.71, 0.665, 0.62, 0.63, 0.64, 0.32}
                Case 6
                    kval = New Double() {0, 0.375, 0.75, 0.655, 0.56, 0.62, 0.68, 0.34}
                Case 7
                    kval = New Double() {0, 0.37, 0.74, 0.68, 0.62, 0.675, 0.73, 0.365}
                Case 8
                    kval = New Double() {0, 0.375, 0.75, 0.755, 0.76, 0.74, 0.72, 0.36}
                Case 9
                    kval = New Double() {0, 0.365, 0.73, 0.775, 0.82, 0.745, 0.67, 0.335}
                Case 10
                    kval = New Double() {0, 0.36, 0.72, 0.79, 0.86, 0.73, 0.6, 0.3}
                Case 11
                    kval = New Double() {0, 0.31, 0.62, 0.73, 0.84, 0.57, 0.3, 0.15}
                Case 12
                    kval = New Double() {0, 0.25, 0.5, 0.68, 0.86, 0.64, 0.42, 0.21}

            End Select
            retval(n - 1) = kval(nOrient)
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Builds a twelve-entry array by picking column j from one of three twelve-row tables chosen
    ''' by numero_vetri: 2, 3, or any other value.
    ''' </summary>
    Public Function fattoreEsposizioneFw(ByVal esposizione As String, ByVal numero_vetri As Integer) As Double()

        Dim i As Integer
        Dim ka As Object
        Dim j As Integer
        Dim sslash As String
        ' Column order is sud; sud/est or sud/ovest; est or ovest; nord/est or nord/ovest; nord;
        ' and column 5 for anything else, including the Orizzontale descriptions.
        sslash = LCase(Trim(esposizione))
        If sslash = "sud" Then
            j = 0
        ElseIf sslash = "sud/est" OrElse sslash = "sud/ovest" Then
            j = 1
        ElseIf sslash = "est" OrElse sslash = "ovest" Then
            j = 2
        ElseIf sslash = "nord/est" OrElse sslash = "nord/ovest" Then
            j = 3
        ElseIf sslash = "nord" Then
            j = 4
        Else
            j = 5
        End If
        ReDim fattoreEsposizioneFw(11)
        ' fw is the result array itself; fattoreEsposizioneFw(i) would read as a call.
        Dim fw As Double() = fattoreEsposizioneFw
        Select Case numero_vetri
            Case 2
                ' Each loop pass assigns a whole new row to ka, so this ReDim has no effect on the
                ' values read.
                ReDim ka(5)
                For i = 0 To 11
                    Select Case i
                        Case 0
                            ka = New Double() {0.978, 0.92, 0.861, 0.881, 0.901, 0.812}
                        Case 1
                            ka = New Double() {0.95, 0.92, 0.89, 0.896, 0.901, 0.851}
                        Case 2
                            ka = New Double() {0.897, 0.901, 0.904, 0.903, 0.901, 0.895}
                        Case 3
                            ka = New Double() {0.833, 0.873, 0.912, 0.901, 0.89, 0.923}
                        Case 4
                            ka = New Double() {0.787, 0.852, 0.916, 0.885, 0.854, 0.933}
                        Case 5
                            ka = New Double() {0.77, 0.843, 0.915, 0.873, 0.831, 0.934}
                        Case 6
                            ka = New Double() {0.766, 0.841, 0.915, 0.873, 0.831, 0.935}
                        Case 7
                            ka = New Double() {0.797, 0.856, 0.915, 0.893, 0.87, 0.928}
                        Case 8
                            ka = New Double() {0.865, 0.886, 0.907, 0.903, 0.899, 0.909}
                        Case 9
                            ka = New Double() {0.933, 0.914, 0.894, 0.897, 0.9, 0.865}
                        Case 10
                            ka = New Double() {0.971, 0.924, 0.876, 0.889, 0.901, 0.818}
                        Case 11
                            ka = New Double() {0.982, 0.922, 0.862, 0.882, 0.901, 0.789}
                    End Select
                    fw(i) = ka(j)
                Next
            Case 3
                For i = 0 To 11
                    Select Case i
                        Case 0
                            ka = New Double() {0.972, 0.903, 0.833, 0.857, 0.88, 0.77}
                        Case 1
                            ka = New Double() {0.937, 0.903, 0.868, 0.874, 0.88, 0.817}
                        Case 2
                            ka = New Double() {0.872, 0.878, 0.884, 0.882, 0.879, 0.871}
                        Case 3
                            ka = New Double() {0.796, 0.845, 0.894, 0.881, 0.868, 0.906}
                        Case 4
                            ka = New Double() {0.747, 0.823, 0.898, 0.863, 0.828, 0.918}
                        Case 5
                            ka = New Double() {0.731, 0.815, 0.898, 0.85, 0.802, 0.92}
                        Case 6
                            ka = New Double() {0.724, 0.811, 0.898, 0.85, 0.801, 0.921}
                        Case 7
                            ka = New Double() {0.756, 0.827, 0.898, 0.872, 0.846, 0.912}
                        Case 8
                            ka = New Double() {0.833, 0.861, 0.888, 0.883, 0.877, 0.887}
                        Case 9
                            ka = New Double() {0.915, 0.894, 0.872, 0.875, 0.878, 0.833}
                        Case 10
                            ka = New Double() {0.964, 0.908, 0.851, 0.865, 0.879, 0.776}
                        Case 11
                            ka = New Double() {0.977, 0.906, 0.834, 0.857, 0.88, 0.744}
                    End Select
                    fw(i) = ka(j)
                Next
            ' Any numero_vetri other than 2 or 3, including 0 or 1, falls here.
            Case Else
                For i = 0 To 11
                    Select Case i
                        Case 0
                            ka = New Double() {0.984, 0.943, 0.902, 0.917, 0.932, 0.876}
                        Case 1
                            ka = New Double() {0.967, 0.945, 0.923, 0.928, 0.932, 0.902}
                        Case 2
                            ka = New Double() {0.933, 0.933, 0.932, 0.932, 0.931, 0.931}
                        Case 3
                            ka = New Double() {0.888, 0.913, 0.938, 0.93, 0.921, 0.949}
                        Case 4
                            ka = New Double() {0.852, 0.897, 0.941, 0.918, 0.895, 0.955}
                        Case 5
                            ka = New Double() {0.838, 0.89, 0.941, 0.909, 0.877, 0.955}
                        Case 6
                            ka = New Double() {0.835, 0.888, 0.941, 0.909, 0.877, 0.956}
                        Case 7
                            ka = New Double() {0.861, 0.901, 0.94, 0.923, 0.905, 0.952}
                        Case 8
                            ka = New Double() {0.911, 0.923, 0.935, 0.933, 0.93, 0.94}
                        Case 9
                            ka = New Double() {0.957, 0.941, 0.925, 0.928, 0.931, 0.912}
                        Case 10
                            ka = New Double() {0.981, 0.947, 0.912, 0.922, 0.931, 0.88}
                        Case 11
                            ka = New Double() {0.987, 0.945, 0.903, 0.918, 0.932, 0.858}
                    End Select
                    fw(i) = ka(j)
                Next
        End Select
    End Function

    ''' <summary>
    ''' Plain product with no rounding; the caller rounds to five decimals when writing.
    ''' </summary>
    Public Function calcolaAsolOpaco(ByVal fattore_assorbimento As Double, ByVal trasmittanza_termica As Double, ByVal superficie As Double) As Double '
        Return fattore_assorbimento * 0.04 * trasmittanza_termica * superficie
    End Function

    ''' <summary>
    ''' Returns False as soon as any stage fails for any building, leaving earlier buildings already
    ''' updated; True only after every Edificio sibling succeeds.
    ''' </summary>
    Public Function CalcoloInvolucro(ByVal xmlP As Xml, ByVal EdRif As Boolean) As Boolean
        Dim Xml As Xml
        CalcoloInvolucro = False
        Xml = xmlP.FindChild("Edifici|Edificio")
        Do While Not Xml Is Nothing
            ' Stage order matters: area computation runs before CalcoloAsol reads the Valore
            ' surfaces, and Asol runs before the Btrx and NR/NC stages.
            If Not ControlloCongruenza(Xml) Then Exit Function
            If Not CalcoloAreaParete(Xml) Then Exit Function
            If Not CalcoloAsol(Xml, EdRif) Then Exit Function
            'gestione Btrx
            If Xml.GetAttrValue("guid") <> "1000" Then
                ' Btrx alignment receives the whole project node xmlP rather than this building,
                ' and is skipped for the EdRif run.
                If Not EdRif Then
                    If Not AllineaBtrxZoneNC(xmlP) Then Exit Function
                End If
                ' CalcoloNR and CalcoloNC run for every building except the one whose guid
                ' attribute is "1000".
                If Not CalcoloNR(Xml) Then Exit Function
                If Not CalcoloNC(Xml) Then Exit Function
                'fine gestione BtxR
            End If

            ' NextSibling returns Nothing after the last building, which ends the loop.
            Xml = Xml.NextSibling
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Returns an area-weighted mean U of a parent element and the contiguous level-1 siblings that
    ''' follow it; indexpadre must be the parent's own index in the shared parent node.
    ''' </summary>
    Public Function CalcoloTrasmittanzaMediaElemento(ByVal xmle As Xml, ByVal xmlpadre As Xml, ByVal indexpadre As Integer) 'restituisce la trasmittanza media della parete che parte dal padre
        '----------------è inutile che entro qui se padre e figlio sono uguali
        Dim trasmittanza_media As Double
        Dim superficie As Double
        Dim tm_parz As Double 'trasmittanza * superficie
        Dim tot_superficie As Double
        Dim trasmittanza As Double 'valore contenuto nella proprietà trasmittanza
        Dim livello_figlio As Double 'valore contenuto nella proprieta "livello"

        Dim xmlFiglio As Xml
        'indexpadre=index per es. 1,2,1 relativamente al padre
        Dim indexFiglio As Integer 'indice relativo al figlio per es. 1,2,3,1,2,3...relativamente al figlio
        'qui leggo tutte le proprieta del padre e calcolo la trasmittanza del padre (tm_parz)

        trasmittanza = LoadNum(XMLValueFromPath(xmlpadre, "Trasmittanza_Termica"))
        ' Only the parent's surface is rounded to three decimals; child surfaces are used as read.
        superficie = Math.Round(LoadNum(XMLValueFromPath(xmlpadre, "Valore|Riscaldamento")), 3)
        tm_parz = trasmittanza * superficie
        tot_superficie = tot_superficie + superficie

        'qui leggo tutte le proprieta di tutti i figli di questo padre e calcolo la trasmittanza di ciascun figlio (tm_parz)
        For indexFiglio = indexpadre To xmle.GetParent.NumChildren - 1
            xmlFiglio = xmle.GetParent.GetChild(indexFiglio + 1)
            If Not xmlFiglio Is Nothing Then

                '-----------------se il figlio non è al livello 1 termino
                livello_figlio = LoadNum(XMLValueFromPath(xmlFiglio, "Livello"))

                If livello_figlio <> 1 Then Exit For 'termino qui se il livello del figlio non è 1


                'calcolo componente_figlio

                If XMLValueFromPath(xmlFiglio, "Tipo_Di_Componente|Descrizione") = "Ponte termico" Then
                    ' A "Ponte termico" child adds U × value to the numerator but not to the area,
                    ' e.g. parent 0.5 × 10 plus bridge 0.2 × 3 gives 5.6 / 10 = 0.56.
                    superficie = LoadNum(XMLValueFromPath(xmlFiglio, "Valore|Riscaldamento"))
                    trasmittanza = LoadNum(XMLValueFromPath(xmlFiglio, "Trasmittanza_Termica"))

                    tm_parz = tm_parz + (trasmittanza * superficie)
                Else
                    superficie = LoadNum(XMLValueFromPath(xmlFiglio, "Valore|Riscaldamento"))
                    trasmittanza = LoadNum(XMLValueFromPath(xmlFiglio, "Trasmittanza_Termica"))
                    tm_parz = tm_parz + (trasmittanza * superficie)
                    tot_superficie = tot_superficie + superficie
                End If


            End If

        Next

        'a questo punto so l'area totale della parete equivalente e la trasmittanza totale della parete equivalente

        If tot_superficie > 0 Then
            'dividere per area_tot 
            trasmittanza_media = tm_parz / tot_superficie
        End If
        ' Returns 0 when the total area is not positive.
        Return trasmittanza_media
    End Function
    ''' <summary>
    ''' Writes Hia into Invernale and Estivo for each Climatizzato component at Livello 0, grouping
    ''' it with the level-1 siblings that follow it; both nodes must already exist.
    ''' </summary>
    Private Function CalcoloNC(ByVal XmlI As Xml) As Boolean
        Dim Zone, Ambiente, Elemento, xml1 As Xml
        Dim Risc, Raffr As Single()
        Dim Trasm() As Single
        Dim Maggiorazioni() As Single
        Dim i As Integer
        Dim j As Long
        Dim k As Integer
        Dim Ef As Single
        Dim index As Integer
        Dim XmlW As Xml
        CalcoloNC = False
        Zone = XmlI.FindChild("Zone")
        For i = 0 To Zone.NumChildren - 1
            Ambiente = Zone.GetChild(i).FindChild("Ambienti")
            If Ambiente Is Nothing Then Continue For
            For k = 0 To Ambiente.NumChildren - 1
                Elemento = Ambiente.GetChild(k).FindChild("Elementi|Climatizzato")
                If Elemento Is Nothing Then Continue For
                For j = 0 To Elemento.NumChildren - 1

                    xml1 = Elemento.GetChild(j)
                    If XMLValueFromPath(xml1, "Ambiente_confinante|Descrizione") = "Climatizzato" Then
                        'progettuale invernale
                        'raccolta sup, trasm.
                        If LoadNum(xml1.FindChild("Esposizione|Codice").Content) = 2 Then
                            ' Components with Esposizione|Codice 2 are skipped entirely and keep
                            ' any Hia they already had.
                            Continue For 'non è nel confinamente con il climatizzato
                        End If
                        ' The arrays are reset so that values from the previous group cannot carry
                        ' over into this one.
                        Risc = Nothing
                        Raffr = Nothing
                        Trasm = Nothing
                        Maggiorazioni = Nothing
                        'controllo che l'ambiente 1 non sia componente di uno stesso ambiente precedente (somma di due confinanti con lo stesso ambiente)
                        'Se lo è salta il calcolo
                        If CInt(LoadNum(xml1.FindChild("Livello").Content)) <> 0 Then
                            ' Only level-0 components start a group; level-1 components are
                            ' counted inside their leader's group.
                            Continue For
                        End If
                        index = 0
                        ReDim Preserve Risc(index)
                        ReDim Preserve Raffr(index)
                        ReDim Preserve Trasm(index)
                        ReDim Preserve Maggiorazioni(index)
                        Risc(index) = LoadNum(xml1.FindChild("Valore|Riscaldamento").Content)
                        Raffr(index) = LoadNum(xml1.FindChild("Valore|Raffrescamento").Content)
                        Trasm(index) = LoadNum(xml1.FindChild("Trasmittanza_Termica").Content)
                        Maggiorazioni(index) = 0
                        ' Grows the arrays with the following siblings until one is missing or its
                        ' Livello is not 1, so a group with one component has a single entry.
                        Do
                            index += 1
                            XmlW = Elemento.GetChild(j + index)

                            'salta se il livello è diverso da 1
                            If XmlW Is Nothing OrElse LoadNum(XmlW.FindChild("Livello").Content) <> 1 Then
                                Exit Do
                            End If

                            ReDim Preserve Risc(index)
                            ReDim Preserve Raffr(index)
                            ReDim Preserve Trasm(index)
                            ReDim Preserve Maggiorazioni(index)
                            Risc(index) = LoadNum(XmlW.FindChild("Valore|Riscaldamento").Content)
                            Raffr(index) = LoadNum(XmlW.FindChild("Valore|Raffrescamento").Content)
                            Trasm(index) = LoadNum(XmlW.FindChild("Trasmittanza_Termica").Content)
                            Maggiorazioni(index) = 0

                        Loop

                        ' Heating and cooling surfaces share the same transmittances and zero
                        ' surcharges, e.g. 10 × 0.3 + 2 × 1.5 = 6.
                        Ef = calcola_Hiu_Ht(Risc, Trasm, Maggiorazioni)
                        xml1.FindChild("Invernale").UpdateChildContent("Hia", ReplaceComma(Ef))

                        Ef = calcola_Hiu_Ht(Raffr, Trasm, Maggiorazioni)
                        xml1.FindChild("Estivo").UpdateChildContent("Hia", ReplaceComma(Ef))
                    End If
                Next
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sums surface × U × (1 + surcharge/100), e.g. 10 × (0.3 + 0.3 × 10/100) = 3.3; all three
    ''' arrays need at least the upper bound of arrSuperficie, and none is modified despite ByRef.
    ''' </summary>
    Public Function calcola_Hiu_Ht(ByRef arrSuperficie() As Single, ByRef arrTrasmittanza() As Single, ByRef arrMaggiorazione() As Single) As Single
        Dim index As Integer
        Dim Ux As Single
        Dim SUM As Single = 0
        For index = 0 To UBound(arrSuperficie)
            Ux = arrTrasmittanza(index) + arrTrasmittanza(index) * arrMaggiorazione(index) / 100
            SUM += arrSuperficie(index) * Ux
        Next
        calcola_Hiu_Ht = SUM
    End Function

End Module
