' Computes average thermal transmittances for the first building in pXmlProgetto and attaches the
' results to xmlOUT under Calcolo_11300|Edifici|Edificio. Both public routines walk the same
' hierarchy: each Zona, then each Ambiente, then the five boundary lists of Elemento nodes, always
' in the same fixed order. cTrasmittanzaMediaEmiliaRomagna sorts heated elements into groups and
' averages them first per zone and then per building. cTramittanzeMedie instead builds groups from
' each level-0 element and the deeper elements after it. Option Compare Text makes every string
' comparison here case-insensitive, so "True" and "true" match alike.
Option Compare Text
Imports System.Math
Imports System.Windows
Imports Chilkat

Partial Module mCalcolo

    ''' <summary>
    ''' Returns True for an element whose component acronym is "TR". It also returns True for an
    ''' "OP" element whose structure, found by id among the Opachi structures of xmlStrutturePRJ,
    ''' has the Porta flag set, or has component code 4 together with the Cassonetto flag. Every
    ''' other case returns False, including a blank Codice_Struttura and a structure that is not
    ''' found.
    ''' </summary>
    Private Function chiusuraTecnica(xmlElemento As Chilkat.Xml) As Boolean
        Dim retVal As Boolean = False

        If (XMLValueFromPath(xmlElemento, "Tipo_Di_Componente|Acronimo") = "TR") Then
            retVal = True
        ElseIf (XMLValueFromPath(xmlElemento, "Tipo_Di_Componente|Acronimo") = "OP") Then
            Dim codStruttura As String = XMLValueFromPath(xmlElemento, "Codice_Struttura")
            If Len(codStruttura) > 0 Then
                Dim xmlOpachi = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                Dim xmlInfis = xmlOpachi.SearchForAttribute(xmlOpachi, "Struttura", "id", codStruttura)
                If Not xmlInfis Is Nothing Then
                    If (XMLValueFromPath(xmlInfis, "Dati_Componente|Porta") = "True") Then
                        retVal = True
                    ElseIf XMLValueFromPath(xmlInfis, "Tipo_Di_Componente|Codice") = 4 _
                        AndAlso (XMLValueFromPath(xmlInfis, "Dati_Componente|Cassonetto") = "True") Then
                        retVal = True
                    End If
                End If
            End If
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Returns the Trasmittanza_Totale of the Trasparenti structure whose id is sCode, read through
    ''' LoadNum. res is left unassigned when the section or the structure is missing, so the result
    ''' is then 0, the Double default.
    ''' </summary>
    Private Function RecuperaUEffettivaInfissi(sCode As String) As Double
        Dim res As Double
        Dim xmlInfissi As Xml
        Dim xmlCompElem As Xml
        xmlInfissi = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
        If Not xmlInfissi Is Nothing Then
            xmlCompElem = xmlInfissi.SearchForAttribute(xmlInfissi, "Struttura", "id", sCode)
            If Not xmlCompElem Is Nothing Then
                res = LoadNum(XMLValueFromPath(xmlCompElem, "Dati_Componente|Output|Trasmittanza_Totale"))

            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Works in two passes. The first pass fills the accumulators for each zone and writes a Zona
    ''' node. The second pass reads those Zona nodes back and averages them into an Edificio node.
    ''' The result tree is built in a private Xml and copied into xmlOUT only at the end.
    ''' </summary>
    Public Sub cTrasmittanzaMediaEmiliaRomagna(xSource As Chilkat.Xml)
        Dim xmlSearch, xTemp, puntaxZona, xmlAmbiente, puntaxElemento As Xml
        ' Each group (Pareti, Copertura, Basamento, Infissi, Opachi) has a plain accumulator
        ' filled with add and a "Pes" accumulator filled with addWeighted. The same ten objects
        ' are cleared and reused for every zone, then once more for the building pass.
        Dim xPareti As New clsMedia
        Dim xCopertura As New clsMedia
        Dim xBasamento As New clsMedia
        Dim xInfissi As New clsMedia
        Dim xOpachi As New clsMedia
        Dim xParetiPes As New clsMedia
        Dim xCoperturaPes As New clsMedia
        Dim xBasamentoPes As New clsMedia
        Dim xInfissiPes As New clsMedia
        Dim xOpachiPes As New clsMedia
        ' Holds the weighted accumulator chosen by the last level-0 element, and the PT elements
        ' that follow are charged to it. It is never reset between rooms, lists or zones. Because
        ' the accumulators are shared objects, it always points into the zone currently being
        ' filled.
        Dim puntatoreSuParametro As clsMedia = Nothing
        Dim ValoreProgetto, ValorePesato, TrasmittanzaAddVal, tempValoreComp As Double
        Dim CodiceStruttura, alternativo As String

        Dim xml1 As New Xml
        Dim xmlTEMP = xml1.NewChild("Trasmittanza_Media_ER", Nothing)
        ' Only the first child of Edifici is processed, and any other buildings are ignored.
        xTemp = pXmlProgetto.FindChild("Edifici").FirstChild
        ' Building-wide surface totals are never cleared per zone. They feed the Superficie values
        ' of the Edificio node.
        Dim supTotOpachi, supTotInfissi As Double

        If Not xTemp Is Nothing Then
            puntaxZona = XMLPointerToPath(xTemp, "Zone|Zona")
            Dim supOpachiZona, supInfissiZona As Double
            ' Becomes True after any opaque element and returns to False only after a level-0 TR.
            ' It decides whether a PT also counts toward xOpachiPes. Like the pointer, it carries
            ' over across rooms and zones.
            Dim flag As Boolean = False
            'ciclo sulla zona
            While Not puntaxZona Is Nothing
                ' Per-zone state is reset here, so each Zona node reflects only its own rooms.
                supInfissiZona = 0
                supOpachiZona = 0
                xPareti.Clear()
                xCopertura.Clear()
                xBasamento.Clear()
                xInfissi.Clear()
                xParetiPes.Clear()
                xCoperturaPes.Clear()
                xBasamentoPes.Clear()
                xInfissiPes.Clear()
                xOpachi.Clear()
                xOpachiPes.Clear()

                xmlAmbiente = XMLPointerToPath(puntaxZona, "Ambienti|Ambiente")

                While Not xmlAmbiente Is Nothing

                    ' The list order matters because puntatoreSuParametro and flag carry over from
                    ' one list to the next. A PT at the head of a list is charged to the group of
                    ' the last level-0 element in the previous list.
                    For Each cont In {"Esterno", "Terreno", "Non_Climatizzato", "Climatizzato", "Serra_Solare"}

                        puntaxElemento = XMLPointerToPath(xmlAmbiente, "Elementi|" & cont & "|Elemento")

                        While Not puntaxElemento Is Nothing
                            ' Only heated elements that have child nodes take part. Skipped
                            ' elements leave the pointer and flag unchanged.
                            If puntaxElemento.NumChildren > 0 AndAlso XMLValueFromPath(puntaxElemento, "Riscaldamento") = "True" Then
                                Dim strTipoComp As String = XMLValueFromPath(puntaxElemento, "Tipo_Di_Componente|Acronimo")

                                If strTipoComp = "TR" Then

                                    ValoreProgetto = LoadNum(XMLValueFromPath(puntaxElemento, "Trasmittanza_Termica"))
                                    ValorePesato = LoadNum(XMLValueFromPath(puntaxElemento, "Valore|Riscaldamento"))
                                    ' The transparent element's weight counts toward both the
                                    ' building and the zone Infissi surfaces.
                                    supTotInfissi += ValorePesato
                                    supInfissiZona += ValorePesato
                                    xInfissi.add(ValoreProgetto)
                                    xInfissiPes.addWeighted(ValoreProgetto, ValorePesato)
                                    If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then
                                        puntatoreSuParametro = xInfissiPes

                                        flag = False
                                    End If
                                ElseIf strTipoComp = "PT" Then
                                    ' A PT that comes before any level-0 element since the routine
                                    ' started is dropped entirely.
                                    If (Not puntatoreSuParametro Is Nothing) Then
                                        ValoreProgetto = LoadNum(XMLValueFromPath(puntaxElemento, "Trasmittanza_Termica"))

                                        ValorePesato = LoadNum(XMLValueFromPath(puntaxElemento, "Valore|Riscaldamento"))

                                        ' A PT enters only weighted accumulators, and it does so
                                        ' through addWeighted2. It never reaches the plain
                                        ' accumulators or the surface totals.
                                        puntatoreSuParametro.addWeighted2(ValoreProgetto, ValorePesato)
                                        ' For example, a level-0 wall followed by a PT charges the
                                        ' PT to both xParetiPes and xOpachiPes. A level-0 TR
                                        ' followed by a PT charges it to xInfissiPes only.
                                        If flag Then
                                            xOpachiPes.addWeighted2(ValoreProgetto, ValorePesato)
                                        End If

                                    End If
                                Else

                                    ' Any heated element that is neither TR nor PT is handled as
                                    ' opaque, whatever its acronym.
                                    flag = True

                                    ValoreProgetto = LoadNum(XMLValueFromPath(puntaxElemento, "Trasmittanza_Termica"))
                                    ValorePesato = LoadNum(XMLValueFromPath(puntaxElemento, "Valore|Riscaldamento"))

                                    'Parametri per la media pesata simulata
                                    TrasmittanzaAddVal = 0
                                    If TrasmittanzaAddVal > 0 Then
                                        ValoreProgetto = ValoreProgetto + (ValoreProgetto * TrasmittanzaAddVal) / 100
                                    End If

                                    Dim confinante As String = XMLValueFromPath(puntaxElemento, "Ambiente_confinante|Acronimo")

                                    ' For "D" elements, Esposizione code "1" selects Copertura,
                                    ' "2" selects Basamento, and any other code, including an
                                    ' empty one, selects Pareti.
                                    If confinante = "D" Then
                                        Dim codEsposizione As String = XMLValueFromPath(puntaxElemento, "Esposizione|Codice")
                                        If codEsposizione = "1" Then
                                            xCopertura.add(ValoreProgetto)
                                            xCoperturaPes.addWeighted(ValoreProgetto, ValorePesato)
                                            If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xCoperturaPes
                                        ElseIf codEsposizione = "2" Then
                                            xBasamento.add(ValoreProgetto)
                                            xBasamentoPes.addWeighted(ValoreProgetto, ValorePesato)
                                            If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xBasamentoPes
                                        Else
                                            xPareti.add(ValoreProgetto)
                                            xParetiPes.addWeighted(ValoreProgetto, ValorePesato)
                                            If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xParetiPes

                                        End If
                                    ElseIf confinante = "G" Then
                                        ' Elements with the "G" boundary always go to Basamento,
                                        ' whatever their exposure.
                                        xBasamento.add(ValoreProgetto)
                                        xBasamentoPes.addWeighted(ValoreProgetto, ValorePesato)
                                        If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xBasamentoPes

                                    ElseIf confinante = "U" Then
                                        ' "U" elements are sorted only when Origine_Dei_Dati has
                                        ' code 1. Otherwise, like elements with any boundary other
                                        ' than D, G or U, they reach only the Opachi group below.
                                        alternativo = 0
                                        If (LoadNum(XMLValueFromPath(puntaxElemento, "Origine_Dei_Dati|Codice")) = 1) Then
                                            CodiceStruttura = XMLValueFromPath(puntaxElemento, "Codice_Struttura")
                                            ' The structure is searched by id across the whole of
                                            ' xmlStrutturePRJ, not inside one section.
                                            xmlSearch = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", CodiceStruttura)
                                            Dim giacitura As Double
                                            If Not xmlSearch Is Nothing Then
                                                ' Component code 4 with Tipo_Speciale code 1 goes to
                                                ' Basamento, and code 4 without it goes to Pareti
                                                ' with the giacitura ignored. For other codes,
                                                ' giacitura 2 or 5 gives Copertura, 3 or 6 gives
                                                ' Basamento, and any other value gives Pareti. A
                                                ' structure that is not found also leaves
                                                ' alternativo at 0 and so gives Pareti.
                                                If (LoadNum(XMLValueFromPath(xmlSearch, "Tipo_Di_Componente|Codice")) = 4) Then

                                                    If LoadNum(XMLValueFromPath(xmlSearch, "Tipo_Speciale|Codice")) = 1 Then
                                                        alternativo = 2
                                                    End If

                                                Else
                                                    giacitura = LoadNum(XMLValueFromPath(xmlSearch, "Dati_Componente|Giacitura|Codice"))
                                                    If (giacitura = 2 Or giacitura = 5) Then

                                                        alternativo = 1

                                                    ElseIf (giacitura = 3 Or giacitura = 6) Then

                                                        alternativo = 2

                                                    End If
                                                End If
                                            End If

                                            ' alternativo is a String holding "0", "1" or "2", and
                                            ' it is compared against the numeric Case values.
                                            Select Case alternativo
                                                Case 1

                                                    xCopertura.add(ValoreProgetto)
                                                    xCoperturaPes.addWeighted(ValoreProgetto, ValorePesato)
                                                    If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xCoperturaPes

                                                Case 2

                                                    xBasamento.add(ValoreProgetto)
                                                    xBasamentoPes.addWeighted(ValoreProgetto, ValorePesato)
                                                    If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xBasamentoPes

                                                Case Else

                                                    xPareti.add(ValoreProgetto)
                                                    xParetiPes.addWeighted(ValoreProgetto, ValorePesato)
                                                    If LoadNum(XMLValueFromPath(puntaxElemento, "Livello")) = 0 Then puntatoreSuParametro = xParetiPes

                                            End Select
                                        End If

                                    End If
                                    ' Every heated opaque element, whether sorted or not, enters
                                    ' Opachi and both opaque surface totals. Opachi can therefore
                                    ' include elements that are absent from Pareti, Copertura and
                                    ' Basamento.
                                    xOpachi.add(ValoreProgetto)
                                    xOpachiPes.addWeighted(ValoreProgetto, ValorePesato)
                                    supTotOpachi += ValorePesato
                                    supOpachiZona += ValorePesato

                                End If
                            End If

                            puntaxElemento = puntaxElemento.NextSibling()
                        End While
                    Next

                    xmlAmbiente = xmlAmbiente.NextSibling()
                End While

                ' A Zona node is written for every zone, even one with no qualifying elements.
                ' Every value is rounded to two decimals before it is written.
                Dim xZonaOut = xmlTEMP.NewChild("Zona", Nothing)
                xZonaOut.AddAttribute("guid", puntaxZona.GetAttrValue("guid"))
                xZonaOut.AddAttribute("Descrizione", puntaxZona.GetAttrValue("id"))
                Dim puntaxpar = xZonaOut.NewChild("Pareti_Opache", Nothing)
                puntaxpar.NewChild("Valore", ReplaceComma(Round(xPareti.arithmeticMean(), 2)))
                puntaxpar.NewChild("Valore_Pesato", ReplaceComma(Round(xParetiPes.weightedMean(), 2)))
                Dim puntaxCopertura = xZonaOut.NewChild("Copertura", Nothing)
                puntaxCopertura.NewChild("Valore", ReplaceComma(Round(xCopertura.arithmeticMean(), 2)))
                puntaxCopertura.NewChild("Valore_Pesato", ReplaceComma(Round(xCoperturaPes.weightedMean(), 2)))
                Dim puntaxbasc = xZonaOut.NewChild("Basamento", Nothing)
                puntaxbasc.NewChild("Valore", ReplaceComma(Round(xBasamento.arithmeticMean(), 2)))
                puntaxbasc.NewChild("Valore_Pesato", ReplaceComma(Round(xBasamentoPes.weightedMean(), 2)))
                Dim puntaxinf = xZonaOut.NewChild("Infissi", Nothing)
                puntaxinf.NewChild("Valore", ReplaceComma(Round(xInfissi.arithmeticMean(), 2)))
                puntaxinf.NewChild("Valore_Pesato", ReplaceComma(Round(xInfissiPes.weightedMean(), 2)))
                puntaxinf.NewChild("Superficie", ReplaceComma(Round(supInfissiZona, 2)))
                Dim puntaxopa = xZonaOut.NewChild("Opachi", Nothing)
                puntaxopa.NewChild("Valore", ReplaceComma(Round(xOpachi.arithmeticMean(), 2)))
                puntaxopa.NewChild("Valore_Pesato", ReplaceComma(Round(xOpachiPes.weightedMean(), 2)))
                puntaxopa.NewChild("Superficie", ReplaceComma(Round(supOpachiZona, 2)))

                puntaxZona = puntaxZona.NextSibling()

            End While

            ' The accumulators are cleared again so the building pass starts from empty objects.
            xPareti.Clear()
            xParetiPes.Clear()
            xCopertura.Clear()
            xCoperturaPes.Clear()
            xBasamento.Clear()
            xBasamentoPes.Clear()
            xInfissi.Clear()
            xInfissiPes.Clear()
            xOpachi.Clear()
            xOpachiPes.Clear()
            If xml1.NumChildren > 0 Then

                ' Reads back the rounded zone values just written, so the building figures are
                ' derived from two-decimal zone values rather than from the raw element data.
                puntaxZona = xml1.FindChild("Trasmittanza_Media_ER|Zona")
                While Not puntaxZona Is Nothing

                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Pareti_Opache|Valore"))
                    ' Only positive zone values are collected. A zone with a 0 value, or with text
                    ' that LoadNum does not read as positive, is left out of that group's building
                    ' average instead of pulling it down.
                    If tempValoreComp > 0 Then
                        xPareti.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Pareti_Opache|Valore_Pesato"))
                    If tempValoreComp > 0 Then
                        ' Zone weighted means are added with add rather than addWeighted, so every
                        ' zone counts equally in the building figure whatever its surface.
                        xParetiPes.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Copertura|Valore"))
                    If tempValoreComp > 0 Then
                        xCopertura.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Copertura|Valore_Pesato"))
                    If tempValoreComp > 0 Then
                        xCoperturaPes.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Basamento|Valore"))
                    If tempValoreComp > 0 Then
                        xBasamento.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Basamento|Valore_Pesato"))
                    If tempValoreComp > 0 Then
                        xBasamentoPes.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Infissi|Valore"))
                    If tempValoreComp > 0 Then
                        xInfissi.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Infissi|Valore_Pesato"))
                    If tempValoreComp > 0 Then
                        xInfissiPes.add(tempValoreComp)
                    End If

                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Opachi|Valore"))
                    If tempValoreComp > 0 Then
                        xOpachi.add(tempValoreComp)
                    End If
                    tempValoreComp = LoadNum(XMLValueFromPath(puntaxZona, "Opachi|Valore_Pesato"))
                    If tempValoreComp > 0 Then
                        xOpachiPes.add(tempValoreComp)
                    End If

                    puntaxZona = puntaxZona.NextSibling()
                End While

            End If
        End If

        ' The Edificio node is created only after the read-back loop. That loop advances with
        ' NextSibling, which does not filter by tag, so an earlier Edificio with the same child
        ' paths would have been averaged in as if it were a zone.
        Dim edifio = xmlTEMP.NewChild("Edificio", Nothing)
        edifio.AddAttribute("guid", xTemp.GetAttrValue("guid"))
        edifio.AddAttribute("Descrizione", xTemp.GetAttrValue("id"))
        Dim puntaxpar1 = edifio.NewChild("Pareti_Opache", Nothing)
        puntaxpar1.NewChild("Valore", ReplaceComma(Round(xPareti.arithmeticMean(), 2)))
        ' arithmeticMean is used for the Pes accumulators too, because in the building pass they
        ' hold plain zone values.
        puntaxpar1.NewChild("Valore_Pesato", ReplaceComma(Round(xParetiPes.arithmeticMean(), 2)))
        Dim puntaxCopertura1 = edifio.NewChild("Copertura", Nothing)
        puntaxCopertura1.NewChild("Valore", ReplaceComma(Round(xCopertura.arithmeticMean(), 2)))
        puntaxCopertura1.NewChild("Valore_Pesato", ReplaceComma(Round(xCoperturaPes.arithmeticMean(), 2)))
        Dim puntaxbasc1 = edifio.NewChild("Basamento", Nothing)
        puntaxbasc1.NewChild("Valore", ReplaceComma(Round(xBasamento.arithmeticMean(), 2)))
        puntaxbasc1.NewChild("Valore_Pesato", ReplaceComma(Round(xBasamentoPes.arithmeticMean(), 2)))
        Dim puntaxinf1 = edifio.NewChild("Infissi", Nothing)
        puntaxinf1.NewChild("Valore", ReplaceComma(Round(xInfissi.arithmeticMean(), 2)))
        puntaxinf1.NewChild("Valore_Pesato", ReplaceComma(Round(xInfissiPes.arithmeticMean(), 2)))
        ' The surface totals are summed unrounded over all zones and rounded only when written.
        puntaxinf1.NewChild("Superficie", ReplaceComma(Round(supTotInfissi, 2)))
        Dim puntaxopa1 = edifio.NewChild("Opachi", Nothing)
        puntaxopa1.NewChild("Valore", ReplaceComma(Round(xOpachi.arithmeticMean(), 2)))
        puntaxopa1.NewChild("Valore_Pesato", ReplaceComma(Round(xOpachiPes.arithmeticMean(), 2)))
        puntaxopa1.NewChild("Superficie", ReplaceComma(Round(supTotOpachi, 2)))

        ' Attaches the Trasmittanza_Media_ER subtree, with the Zona nodes followed by Edificio,
        ' under the output building node.
        XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio").AddChildTree(xml1.FirstChild)

        xml1 = Nothing
    End Sub


    Private Function caricaLimiteTrasmittanza(xmll As Chilkat.Xml, esposizione As String, aconf As String, tipocomp As String)

    End Function

    ''' <summary>
    ''' Writes one Elemento node per group of elements within each element list. A group opens at a
    ''' level-0 element and collects the deeper elements that follow it. Each node carries the
    ''' group's area-weighted average transmittance rounded to four decimals, its Limite, and the
    ''' exposure of the element that opened it. The result is built under xmltrasmittanzamedia and
    ''' then copied into xmlOUT.
    ''' </summary>
    Public Sub cTramittanzeMedie(xSource As Chilkat.Xml, xmltrasmittanzamedia As Chilkat.Xml)
        Dim xTemp, xZona, xAmbiente, xElementi As Xml

        Dim xtrasmmed = xmltrasmittanzamedia.NewChild("Trasmittanza_Media", Nothing)
        xTemp = pXmlProgetto.FindChild("Edifici").FirstChild
        Dim temp4 As Xml
        Dim limitetrasmittanza As Single
        Dim rife As String = XMLValueFromPath(pXmlProgetto, "Dati_Generali|Calcolo_Prestazione_Energetica|Codice")
        Dim rife2 As String = XMLValueFromPath(pXmlProgetto, "Dati_Generali|Verifica_Trasmittanza_Termica|Codice")
        Dim zonaclimatica As String = XMLValueFromPath(pXmlProgetto, "Dati_Climatici|Zona_Climatica")

        Dim xmlspeciale = xmlTabelle_DM_RequisitiMinimi.GetSelf

        Dim xmledio = xmlspeciale.FindChild2("Edificio_Esistente")

        Dim xxmlsearch = xmlspeciale.SearchForAttribute2(xmlspeciale, "Fabbricato", "id_proc", rife)
        Dim xxxmlsearch = xmlspeciale.SearchForAttribute2(xmlspeciale, "Anno", "id", rife2)

        Dim xmltra = xmlspeciale.FindChild2("Trasmittanza_Termica")

        ' Transmittances, areas and running sums are kept in Single precision. Only the final
        ' quotient is stored as a Double.
        Dim ValoreProgetto, TempSupStruttura, TempSupPar, tempValore2 As Single
        Dim guidElemento, descrElemento, strEsposizione As String
        Dim valoretrasmittanzamedia As Double

        If Not xTemp Is Nothing Then
            xZona = XMLPointerToPath(xTemp, "Zone|Zona")
            While Not xZona Is Nothing
                ' Each zone gets its own Zona node even if no group is written under it.
                temp4 = xtrasmmed.NewChild("Zona", Nothing)
                temp4.AddAttribute("guid", xZona.GetAttrValue("guid"))
                temp4.AddAttribute("Descrizione", xZona.GetAttrValue("id"))

                xAmbiente = XMLPointerToPath(xZona, "Ambienti|Ambiente")
                While Not xAmbiente Is Nothing

                    For Each xtipoelem In {"Esterno", "Terreno", "Non_Climatizzato", "Climatizzato", "Serra_Solare"}

                        xElementi = XMLPointerToPath(xAmbiente, "Elementi|" & xtipoelem & "|Elemento")
                        While Not xElementi Is Nothing
                            ' Elements without child nodes are skipped, so they neither close a
                            ' group nor add to it.
                            If xElementi.NumChildren > 0 Then

                                ' A level-0 element closes the open group whatever its
                                ' Riscaldamento value. Only heated ones go on to seed a new group.
                                If LoadNum(XMLValueFromPath(xElementi, "Livello")) = 0 Then
                                    ' A group is written when the next level-0 element arrives,
                                    ' or when its element list ends. It uses the guid, description
                                    ' and exposure saved from the element that opened it.
                                    ' Example: a wall of U 0.30 on 10.000 m² plus a bridge of 0.10
                                    ' over 5 gives (3.0 + 0.5) / 10 = 0.35.
                                    If TempSupPar > 0 Then
                                        If TempSupPar > 0 Then
                                            valoretrasmittanzamedia = tempValore2 / TempSupPar
                                        End If
                                        Dim xmlElem = temp4.NewChild("Elemento", Nothing)
                                        xmlElem.AddAttribute("guid", guidElemento)
                                        ' The room is the group's own: a group never outlasts its
                                        ' element list.
                                        xmlElem.AddAttribute("Ambiente", xAmbiente.GetAttrValue("guid"))
                                        xmlElem.AddAttribute("Descrizione", descrElemento)
                                        xmlElem.AddAttribute("Descrizione1", xAmbiente.GetAttrValue("Descrizione"))
                                        xmlElem.NewChild("Trasmittanza_Media", ReplaceComma(Round(valoretrasmittanzamedia, 4)))
                                        xmlElem.NewChild("Limite", CStr(limitetrasmittanza))
                                        xmlElem.NewChild("Esposizione", strEsposizione)
                                    End If
                                    tempValore2 = 0
                                    TempSupPar = 0
                                    ' A heated level-0 element other than a "Ponte termico" seeds
                                    ' a new group. Otherwise the group starts from zero sums and
                                    ' keeps the previously saved guid, description and exposure.
                                    If XMLValueFromPath(xElementi, "Tipo_Di_Componente|Descrizione") <> "Ponte termico" _
                                        AndAlso XMLValueFromPath(xElementi, "Riscaldamento") = "True" Then
                                        guidElemento = xElementi.GetAttrValue("guid")
                                        descrElemento = xElementi.GetAttrValue("Descrizione")
                                        strEsposizione = XMLValueFromPath(xElementi, "Esposizione")
                                        ValoreProgetto = CSng(LoadNum(XMLValueFromPath(xElementi, "Trasmittanza_Termica")))
                                        ' The seeding area is rounded to three decimals before it
                                        ' is multiplied, and the same rounded figure becomes the
                                        ' first part of the denominator.
                                        TempSupStruttura = CSng(Round(LoadNum(XMLValueFromPath(xElementi, "Valore|Riscaldamento")), 3))
                                        tempValore2 = ValoreProgetto * TempSupStruttura
                                        TempSupPar += TempSupStruttura
                                    End If
                                ElseIf XMLValueFromPath(xElementi, "Riscaldamento") = "True" Then
                                    If XMLValueFromPath(xElementi, "Tipo_Di_Componente|Descrizione") = "Ponte termico" Then
                                        ' A bridge adds transmittance times its quantity to the
                                        ' numerator but adds nothing to the area, so it raises the
                                        ' average. Its quantity is not rounded, unlike the areas.
                                        TempSupStruttura = CSng(LoadNum(XMLValueFromPath(xElementi, "Valore|Riscaldamento")))
                                        ValoreProgetto = CSng(LoadNum(XMLValueFromPath(xElementi, "Trasmittanza_Termica")))
                                        tempValore2 += ValoreProgetto * TempSupStruttura
                                    Else
                                        ' A deeper element that is not a bridge adds to both sums.
                                        ' For example, a wall of 0.30 on 10 plus a part of 0.50 on
                                        ' 5 gives (3.0 + 2.5) / 15 = 0.3667.
                                        ValoreProgetto = CSng(LoadNum(XMLValueFromPath(xElementi, "Trasmittanza_Termica")))
                                        TempSupStruttura = CSng(Round(LoadNum(XMLValueFromPath(xElementi, "Valore|Riscaldamento")), 3))
                                        tempValore2 += ValoreProgetto * TempSupStruttura
                                        TempSupPar += TempSupStruttura
                                    End If
                                End If
                            End If

                            xElementi = xElementi.NextSibling
                        End While
                        ' A group still open at the end of the list is written here, under its
                        ' own room and zone.
                        If TempSupPar > 0 Then
                            valoretrasmittanzamedia = tempValore2 / TempSupPar
                            Dim xmlElem = temp4.NewChild("Elemento", Nothing)
                            xmlElem.AddAttribute("guid", guidElemento)
                            xmlElem.AddAttribute("Ambiente", xAmbiente.GetAttrValue("guid"))
                            xmlElem.AddAttribute("Descrizione", descrElemento)
                            xmlElem.AddAttribute("Descrizione1", xAmbiente.GetAttrValue("Descrizione"))
                            xmlElem.NewChild("Trasmittanza_Media", ReplaceComma(Round(valoretrasmittanzamedia, 4)))
                            xmlElem.NewChild("Limite", CStr(limitetrasmittanza))
                            xmlElem.NewChild("Esposizione", strEsposizione)
                        End If
                        ' The sums are cleared so the next list or room does not inherit them. The
                        ' saved guid, description and exposure are kept.
                        tempValore2 = 0
                        TempSupPar = 0
                    Next

                    xAmbiente = xAmbiente.NextSibling
                End While

                xZona = xZona.NextSibling
            End While
        End If

        ' Copies the container's first child, which is the Trasmittanza_Media node created above
        ' only when the container was empty on entry.
        XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio").AddChildTree(xmltrasmittanzamedia.FirstChild)

        xmltrasmittanzamedia = Nothing

    End Sub


End Module
