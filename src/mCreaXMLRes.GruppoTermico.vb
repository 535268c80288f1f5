' Writes the heating results of one FRisc item into a Chilkat Xml tree under the node passed in.
' CreaGruppoTermicoElementoRisc writes the item's monthly arrays, choosing a short set or a full
' set by the Erif flag. If the item's thermal group has generators, it opens a Gruppo_Termico node
' and calls CaricaSottosistema once per entry of gt.Gen, passing the same Erif flag down.
' CaricaSottosistema writes one Sottosistema node: identity, energy carrier, generator arrays
' picked by TipoCod and SpecificaTecnica, and energy and emission totals. Monthly values are
' written either through the XMLSaveArray12N helpers or as twelve attributes named by
' gMonthDesc(0..11), each rounded with Math.Round before ReplaceComma. Option Compare Text makes
' string comparisons case-insensitive, including the Select Case on SpecificaTecnica.
Option Compare Text

Imports Chilkat
Imports IXDEZA.common
Imports IXDEZA.DatiUtenza
Imports IXDEZA.mCreaXML
Imports IXDEZA.mFunction
Imports IXDEZA.mFunctionXml

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Caria i dati nel file xml del gruppo termico nocalcolato
    ''' </summary>
    ''' <param name="xn4"></param>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Private Sub CreaGruppoTermicoElementoRisc(xn4 As Xml, item As FRisc, Erif As Boolean)

        With item

            ' With Erif set, only four arrays are written before Qgnout. The names differ from the
            ' other branch: Qle is saved as "Qlh" and Ne as "EtaH". Carico_Termico and all
            ' distribution, storage and auxiliary arrays are left out.
            If Erif Then

                XMLSaveArray12N(xn4, "Qve_vmc", item.Qve_vmc)
                XMLSaveArray12N(xn4, "Qlh", item.Qle)
                XMLSaveArray12NSng(xn4, "EtaH", item.Ne)
                XMLSaveArray12N(xn4, "Qhr", item.Qhr)

            Else

                xn4.NewChild("Carico_Termico", ReplaceComma(.CaricoTermico))

                XMLSaveArray12N(xn4, "Qle", .Qle)
                XMLSaveArray12NSng(xn4, "ne", .Ne)
                XMLSaveArray12N(xn4, "Qauxe", .QauxE)
                XMLSaveArray12N(xn4, "Qauxelrh", .QauxElrh)
                XMLSaveArray12N(xn4, "Qlrg", .Qlrg)
                XMLSaveArray12N(xn4, "nrg", .Nrg)
                XMLSaveArray12N(xn4, "Qhr", .Qhr)
                XMLSaveArray12N(xn4, "FCe", .Fce)
                ' Qdout takes its values from the Qhr array, so the Qhr and Qdout elements carry
                ' the same twelve numbers.
                XMLSaveArray12N(xn4, "Qdout", .Qhr)
                XMLSaveArray12N(xn4, "Qld", .Qld)
                XMLSaveArray12N(xn4, "Qrhd", .Qrhd)
                XMLSaveArray12N(xn4, "Qauxd", .QauxD)
                XMLSaveArray12N(xn4, "Qauxdlrh", .QauxDlrh)
                XMLSaveArray12N(xn4, "Qls", .Qls)
                XMLSaveArray12N(xn4, "Qrhs", .Qrhs)
                XMLSaveArray12N(xn4, "Qlcp", .Qlcp)
                XMLSaveArray12N(xn4, "Qlrhcp", .Qlrhcp)
                XMLSaveArray12N(xn4, "Qauxdpp", .Qauxdpp)
                XMLSaveArray12N(xn4, "Qauxdlrhpp", .Qauxdlrhpp)

                ' Ausiliari_Distribuzione is a single total written as element text, not a monthly
                ' array.
                xn4.NewChild("Ausiliari_Distribuzione", ReplaceComma(.QhauxDistrTOT))

                XMLSaveArray12NSng(xn4, "EtaD", .EtaD)
                XMLSaveArray12NSng(xn4, "Etas", .EtaS)
                XMLSaveArray12N(xn4, "Qve_vmc", .Qve_vmc)

            End If
            ' Qgnout is written in both branches, after the branch-specific arrays, so it always
            ' follows them in the output.
            XMLSaveArray12N(xn4, "Qgnout", .Qgnout)

            ' The Gruppo_Termico section needs at least one generator. When gt.Gen is empty, none
            ' of Gruppo_Termico, Qgnout_Next, QPauxH_Ren or QPauxH_Nren is written.
            If .gt.Gen.Count > 0 Then

                Dim xnen As Xml = xn4.NewChild("Gruppo_Termico", "")

                Dim xen As Xml

                xen = xnen.NewChild("Rapporto_Fabbisogno", Nothing)
                Dim xFBR As Xml = xen.NewChild("PH", "")
                For im As Integer = 0 To 11
                    ' Ph values are kept to 5 decimals, for example 0.1234567 becomes 0.12346.
                    xFBR.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Ph(im), 5)))
                Next

                ' The key of each pair is not used. Subsystems appear in the enumeration order of
                ' gt.Gen, each as its own Sottosistema child of Gruppo_Termico.
                For Each chiave As KeyValuePair(Of String, Sottosistema) In .gt.Gen
                    CaricaSottosistema(xnen, chiave.Value, Erif)
                Next

                ' These three arrays go under xn4, as siblings of Gruppo_Termico rather than
                ' inside it, and are rounded to 3 decimals.
                xen = xn4.NewChild("Qgnout_Next", "")
                For im As Integer = 0 To 11
                    xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.gt.Qgnout_Next(im), 3)))
                Next

                xen = xn4.NewChild("QPauxH_Ren", "")
                For im As Integer = 0 To 11
                    xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.gt.QPauxRen(im), 3)))
                Next

                xen = xn4.NewChild("QPauxH_Nren", "")
                For im As Integer = 0 To 11
                    xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.gt.QPauxNRen(im), 3)))
                Next

            End If

        End With

    End Sub
    ''' <summary>
    ''' xn4 is passed ByRef but is only used to create a child; the variable itself is never
    ''' reassigned.
    ''' </summary>
    Private Sub CaricaSottosistema(ByRef xn4 As Xml, itemg As Sottosistema, Erif As Boolean)

        With itemg

            ' Each call appends one new Sottosistema node, so calling it twice for the same
            ' subsystem would duplicate it.
            Dim xnen As Xml = xn4.NewChild("Sottosistema", "")
            xnen.AddAttribute("Descrizione", .Descrizione)

            'tipo e utilizzo
            Dim xen As Xml
            xen = xnen.NewChild("Tipo", "")
            xen.NewChild("Codice", .TipoCod)
            xen.NewChild("Descrizione", .TipoDesc)

            xen = xnen.NewChild("Utilizzo", "")
            xen.NewChild("Codice", .UtilizzoCod)
            xen.NewChild("Descrizione", .UtilizzoDesc)

            'vettore
            xen = xnen.NewChild("Vettore_Energetico", "")
            With .Vett
                Dim xVett As Xml = xen.NewChild("Tipo_Combustibile", "")
                xVett.NewChild("Codice", .TipoCombCod)
                xVett.NewChild("Descrizione", .TipoCombDescr)
                xVett.NewChild("id192", .TipoCombId192)

            End With
            ' The conversion and emission factors are written unrounded. PCI is divided by 1000
            ' before writing, so a stored 9500 appears as 9.5.
            xen.NewChild("Fattore_Conversione_Energia_Primaria", ReplaceComma(.Vett.fpnren))
            xen.NewChild("Fattore_Conversione_Energia_Primaria_Rinnovabile", ReplaceComma(.Vett.fpren))
            xen.NewChild("Fattore_Emissione_CO2_Eq", ReplaceComma(.Vett.fCo2))
            xen.NewChild("Unita_Misura", .Vett.Umisura)
            xen.NewChild("Potere_Calorifico_Inferiore", ReplaceComma(.Vett.PCI / 1000))

            'dati medi generatore
            xen = xnen.NewChild("Q1gnout", "")
            For im As Integer = 0 To 11
                ' Math.Round with no mode uses round-half-to-even, so 2.5 becomes 2 and 3.5
                ' becomes 4 at 0 decimals. Q1gnout and Qgnout are whole numbers, while Ton keeps 2
                ' decimals.
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Q1gnout(im), 0)))
            Next

            xen = xnen.NewChild("Qgnout", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Qgnout(im), 0)))
            Next

            xen = xnen.NewChild("Ton", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Ton(im), 2)))
            Next

            'dati specifici
            xen = xnen.NewChild("Calcolo", "")

            ' In Erif mode the same three arrays are read from GenPdc and GenGen whatever TipoCod
            ' is, and the per-type Select Case is skipped.
            If Erif Then
                XMLSaveArray12N(xnen, "QP_ERES", .GenPdc.QpEres)
                XMLSaveArray12NSng(xen, "Etagn", .GenGen.Etagn)
                XMLSaveArray12N(xen, "Qgnlt", .GenGen.Qgnlt)
            Else

                ' TipoCod picks which generator object supplies the Calcolo arrays. Codes with no
                ' Case here (for example 2 or 9) write nothing there, leaving Calcolo empty.
                Select Case .TipoCod
                    Case 1 'solare 
                        With .genST
                            XMLSaveArray12N(xen, "PW", .Pw)
                            XMLSaveArray12N(xen, "QsolOutW", .QsolOut)
                            XMLSaveArray12N(xen, "QsolAuxW", .QsolAux)
                            XMLSaveArray12N(xen, "QWsolstls", .Qsolstls)
                            XMLSaveArray12N(xen, "QWbustls", .Qbustls)
                            XMLSaveArray12N(xen, "QWbudisls", .QBuDisLs)
                        End With
                    Case 3
                        ' SpecificaTecnica is matched as the strings "1", "2" and "3". Any other
                        ' value writes no arrays. The three cases read from GenPrecalc, GenDir and
                        ' GenAnal respectively.
                        Select Case .SpecificaTecnica
                            Case "1"
                                With .GenPrecalc
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    XMLSaveArray12N(xen, "Etagn", .aEtaGn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qgnrl", .Qgnrl)
                                End With
                            Case "2"
                                With .GenDir
                                    XMLSaveArray12N(xen, "Tagn", .TaGn)
                                    XMLSaveArray12N(xen, "Tgnwavg", .TempMediaPint)
                                    XMLSaveArray12N(xen, "Tgnwr", .TempRitornoPint)
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    XMLSaveArray12N(xen, "Etagn", .aEtagn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qgnauxrl", .QgnAuxRl)
                                    XMLSaveArray12N(xen, "Qgnenvrl", .QgnEnvRl)
                                    XMLSaveArray12N(xen, "Qgnrl", .Qgnrl)
                                End With
                            Case "3"
                                With .GenAnal
                                    XMLSaveArray12N(xen, "Tagn", .TaGn)
                                    XMLSaveArray12N(xen, "Tgnwavg", .TempMediaPint)
                                    XMLSaveArray12N(xen, "Tgnwr", .TempRitornoPint)
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    ' GenAnal's efficiency goes through XMLSaveArray12NSng, while
                                    ' the GenPrecalc and GenDir efficiencies above use
                                    ' XMLSaveArray12N.
                                    XMLSaveArray12NSng(xen, "Etagn", .aEtagn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qbr", .Qbr)
                                    XMLSaveArray12N(xen, "Qaf", .Qaf)

                                End With
                        End Select
                    Case 4
                        With .GenPdc
                            ' Cop and QP_ERES go on the Sottosistema node, while the monthly bin
                            ' details below go inside Calcolo.
                            XMLSaveArray12N(xnen, "Cop", .COP)
                            XMLSaveArray12N(xnen, "QP_ERES", .QpEres)

                            xnen.NewChild("SPF", ReplaceComma(itemg.GenPdc.SPF))

                            ' Months whose BinPdc entry is Nothing get no child. Month names come
                            ' from MeseDesc with a 1-based index (im + 1), unlike gMonthDesc's
                            ' 0-based index. Bin values are written as they are, without rounding
                            ' or ReplaceComma.
                            For im As Integer = 0 To 11
                                If itemg.GenPdc.BinPdc(im) IsNot Nothing Then
                                    Dim xenp As Xml = xen.NewChild(MeseDesc(im + 1), Nothing)
                                    xenp.NewChild("t", itemg.GenPdc.BinPdc(im).t)
                                    xenp.NewChild("h", itemg.GenPdc.BinPdc(im).H)

                                    xenp.NewChild("Qhpoutbin", itemg.GenPdc.BinPdc(im).Qhpoutbin)
                                    xenp.NewChild("COP_Effettivo", itemg.GenPdc.BinPdc(im).COP_Effettivo)
                                    xenp.NewChild("Q1hpoutbin", itemg.GenPdc.BinPdc(im).Q1hpoutbin)
                                    xenp.NewChild("Q1hprhbin", itemg.GenPdc.BinPdc(im).Q1hprhbin)
                                    xenp.NewChild("Qauxmotorebin", itemg.GenPdc.BinPdc(im).Qauxmotorebin)

                                End If
                            Next
                        End With
                    Case 5
                        With .GenTele
                            ' GenTele's Qlssenv is written under the name Qgnlt and Qssrhl under
                            ' Qgnlrh, so readers see the generic generator names.
                            XMLSaveArray12N(xen, "Qgnlt", .Qlssenv)
                            XMLSaveArray12N(xen, "Qgnlrh", .Qssrhl)
                        End With
                    ' Type 6 writes electric output from EnEl and its own data from GenCogn. It
                    ' also adds an unrounded fpren child here, so its Sottosistema carries two
                    ' fpren elements once the rounded one below is added.
                    Case 6
                        With .EnEl
                            XMLSaveArray12N(xnen, "Eelout", .EELOut)
                        End With

                        xnen.NewChild("fpren", ReplaceComma(itemg.fpren))
                        With .GenCogn
                            XMLSaveArray12N(xen, "Alfa", .IndiceAlfa)
                            XMLSaveArray12N(xen, "Tagn", .Tgn)
                            XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                            XMLSaveArray12NSng(xen, "Etagn", .Etagn)
                        End With

                        XMLSaveArray12N(xnen, "QCGelout", .GenCogn.QCGelout)

                    ' Type 7 uses the same three SpecificaTecnica layouts as type 3, reading the
                    ' same objects and writing the same element names.
                    Case 7 'cogen. a biogas
                        Select Case .SpecificaTecnica
                            Case "1"
                                With .GenPrecalc
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    XMLSaveArray12N(xen, "Etagn", .aEtaGn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qgnrl", .Qgnrl)
                                End With
                            Case "2"
                                With .GenDir
                                    XMLSaveArray12N(xen, "Tagn", .TaGn)
                                    XMLSaveArray12N(xen, "Tgnwavg", .TempMediaPint)
                                    XMLSaveArray12N(xen, "Tgnwr", .TempRitornoPint)
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    XMLSaveArray12N(xen, "Etagn", .aEtagn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qgnauxrl", .QgnAuxRl)
                                    XMLSaveArray12N(xen, "Qgnenvrl", .QgnEnvRl)
                                    XMLSaveArray12N(xen, "Qgnrl", .Qgnrl)
                                End With
                            Case "3"
                                With .GenAnal
                                    XMLSaveArray12N(xen, "Tagn", .TaGn)
                                    XMLSaveArray12N(xen, "Tgnwavg", .TempMediaPint)
                                    XMLSaveArray12N(xen, "Tgnwr", .TempRitornoPint)
                                    XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                                    XMLSaveArray12NSng(xen, "Etagn", .aEtagn)
                                    XMLSaveArray12N(xen, "Qgnaux", .QgnAux)
                                    XMLSaveArray12N(xen, "Qbr", .Qbr)
                                    XMLSaveArray12N(xen, "Qaf", .Qaf)

                                End With
                        End Select

                    ' Types 8, 10 and 11 write the same two GenGen arrays. Etagn comes before
                    ' Qgnlt here, the reverse of the Erif branch.
                    Case 8
                        With .GenGen
                            XMLSaveArray12NSng(xen, "Etagn", .Etagn)
                            XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                        End With
                    Case 10
                        With .GenGen
                            XMLSaveArray12NSng(xen, "Etagn", .Etagn)
                            XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                        End With

                    Case 11
                        With .GenGen
                            XMLSaveArray12NSng(xen, "Etagn", .Etagn)
                            XMLSaveArray12N(xen, "Qgnlt", .Qgnlt)
                        End With

                End Select

            End If

            ' Everything from here on is written for every subsystem, whatever the Erif flag and
            ' TipoCod.
            xen = xnen.NewChild("Qgnin", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Qgnin(im), 0)))
            Next

            xen = xnen.NewChild("Qdel", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Qdel(im), 0)))
            Next

            ' The three primary-energy factors are rounded to 4 decimals, for example 0.123456
            ' becomes 0.1235.
            xnen.NewChild("fpnren", ReplaceComma(Math.Round(.fpnren, 4)))
            xnen.NewChild("fpren", ReplaceComma(Math.Round(.fpren, 4)))
            xnen.NewChild("fptot", ReplaceComma(Math.Round(.fptot, 4)))

            xen = xnen.NewChild("QPdel", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QPdel(im), 0)))
            Next

            xen = xnen.NewChild("QPren", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QPren(im), 0)))
            Next

            xen = xnen.NewChild("QPtot", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QPtot(im), 0)))
            Next

            xen = xnen.NewChild("Qel", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Qel(im), 0)))
            Next

            xen = xnen.NewChild("QPdel_EL", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QPdel_EL(im), 0)))
            Next

            xen = xnen.NewChild("QPren_EL", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QPren_EL(im), 0)))
            Next

            ' CO2 emissions keep 5 decimals, more than the whole-number energy arrays around them.
            xen = xnen.NewChild("CO2emdel", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.CO2emdel(im), 5)))
            Next

            ' kemdel and, below, kemaux are single scalars rounded to 4 decimals.
            xnen.NewChild("kemdel", ReplaceComma(Math.Round(.kemdel, 4)))

            xen = xnen.NewChild("Qaux", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Qaux(im), 0)))
            Next

            xen = xnen.NewChild("Qgnauxel", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.QgnAuxEl(im), 0)))
            Next

            ' fpaux is a single factor rounded to 4 decimals, written between the auxiliary arrays
            ' and their CO2 emissions.
            xnen.NewChild("fpaux", ReplaceComma(Math.Round(.fpaux, 4)))

            xen = xnen.NewChild("CO2emaux", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.CO2emaux(im), 5)))
            Next

            xnen.NewChild("kemaux", ReplaceComma(Math.Round(.kemaux, 4)))

            ' The carrier's id192, description and unit repeat values already written under
            ' Vettore_Energetico, as flat children of Sottosistema.
            xnen.NewChild("Combustibile_id192", .Vett.TipoCombId192)
            xnen.NewChild("Combustibile_Descrizione", .Vett.TipoCombDescr)
            xnen.NewChild("Combustibile_Unita_Misura", .Vett.Umisura)

            xen = xnen.NewChild("Combustibile_Consumo", "")
            For im As Integer = 0 To 11
                ' Fuel consumption keeps 3 decimals, while Energia_da_rete below is rounded to
                ' whole numbers.
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Combustibile_Consumo(im), 3)))
            Next

            xen = xnen.NewChild("Energia_da_rete", "")
            For im As Integer = 0 To 11
                xen.AddAttribute(gMonthDesc(im), ReplaceComma(Math.Round(.Energia_da_rete(im), 0)))
            Next

        End With

    End Sub

End Module
