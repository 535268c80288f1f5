' Computes, over a building XML tree read with Chilkat, the net heating and cooling areas of
' envelope elements, the heat transfer coefficients toward unconditioned spaces, and the btr,x
' correction factors. It also checks that sub-rows agree with their parent rows. Elements sit
' under zone, Ambienti, ambient, Elementi and category lists. A row with Livello 0 is a parent,
' and the Livello 1 rows right after it belong to it. AggiornaRecordLivello0 writes net areas into
' each parent's Valore node, and CalcoloNR reads those Valore areas to derive Hiu, Hv, btr,x and
' Hu. Results travel only through the XML nodes and cNuovoMessaggio warnings, and Option Compare
' Text makes every string comparison here ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.FlexGrid

Partial Module mDML90

    ''' <summary>
    ''' For each parent row facing an unconditioned space, gathers that row and its following
    ''' Livello 1 rows and computes winter and summer Hiu from their areas and transmittances. It
    ''' then writes Hu = Hiu × btr,x, taking btr,x from the source named by Origine_Dei_Dati. The
    ''' False set at entry is replaced only after the whole walk completes.
    ''' </summary>
    Private Function CalcoloNR(XmlI As Chilkat.Xml) As Boolean
        CalcoloNR = False
        Dim XmlZ As Chilkat.Xml
        XmlZ = XmlI.FindChild("Zone")


        Dim IndZ As Integer, i As Long, j As Integer, k As Integer, kappaF() As Single
        Dim Hu As Single
        Dim XmlE1 As Chilkat.Xml, XmlE As Chilkat.Xml, _
            XmlA As Chilkat.Xml, XmlR As Chilkat.Xml
        Dim HiuInvernale As Single, HiuEstivo As Single
        Dim XmlFdc As Chilkat.Xml
        Dim strFdc As String
        Dim RI As Single, Vol As Single, Hv As Single
        Dim XmlDiv As Chilkat.Xml
        Dim Btrx As Single
        ' The walk goes zone, then Ambienti, then each ambient's Elementi|Non_Climatizzato list.
        ' Zones or ambients lacking those nodes are skipped.
        For IndZ = 0 To XmlZ.NumChildren - 1
            XmlA = XmlZ.GetChild(IndZ).FindChild("Ambienti")
            If XmlA Is Nothing Then Continue For
            For j = 0 To XmlA.NumChildren - 1
                XmlR = XmlA.GetChild(j).FindChild("Elementi|Non_Climatizzato")
                If XmlR Is Nothing Then Continue For
                For i = 0 To XmlR.NumChildren - 1
                    XmlE = XmlR.GetChild(i)
                    ' Under Option Compare Text this match ignores case. Rows facing anything else
                    ' are left untouched.
                    If XMLValueFromPath(XmlE, "Ambiente_confinante|Descrizione") <> "Non climatizzato" Then Continue For
                    ' These are declared with initializers inside the loop, so the arrays start as
                    ' Nothing for every row. ReDim Preserve on Nothing then creates them fresh.
                    Dim Risc() As Single = Nothing, Raffr() As Single = Nothing, Trasm() As Single = Nothing, Maggiorazioni() As Single = Nothing
                    ' se primo elemento e anche non climatizzato calcola Hiu
                    If CInt(LoadNum(XmlE.FindChild("Livello").Content)) <> 0 Then
                        Continue For
                    Else
                        k = 0
                        ReDim Preserve Risc(k), Raffr(k), Trasm(k), Maggiorazioni(k)
                        ' Risc holds the heating areas and Raffr holds the cooling areas, so winter
                        ' Hiu uses heating values and summer Hiu uses cooling values, with the
                        ' same transmittances.
                        Risc(k) = LoadNum(XmlE.FindChild("Valore|Riscaldamento").Content)
                        Raffr(k) = LoadNum(XmlE.FindChild("Valore|Raffrescamento").Content)
                        Trasm(k) = LoadNum(XmlE.FindChild("Trasmittanza_Termica").Content)
                        Maggiorazioni(k) = 0

                        ' Appends each following Livello 1 row at index k, so a parent with two
                        ' sub-rows gives arrays of length 3. The run stops at the first row of
                        ' another level, or when GetChild(i + k) passes the end and returns
                        ' Nothing. Maggiorazioni stays all zero.
                        Do
                            k = k + 1
                            XmlE1 = XmlR.GetChild(i + k)
                            If Not XmlE1 Is Nothing AndAlso LoadNum(XmlE1.FindChild("Livello").Content) = 1 Then
                                ReDim Preserve Risc(k), Raffr(k), Trasm(k), Maggiorazioni(k)
                                Risc(k) = LoadNum(XmlE1.FindChild("Valore|Riscaldamento").Content)
                                Raffr(k) = LoadNum(XmlE1.FindChild("Valore|Raffrescamento").Content)
                                Trasm(k) = LoadNum(XmlE1.FindChild("Trasmittanza_Termica").Content)
                                Maggiorazioni(k) = 0

                            Else
                                Exit Do
                            End If
                        Loop
                        ' Winter and summer use the same transmittances and increments; only the
                        ' area array differs.
                        HiuInvernale = calcola_Hiu_Ht(Risc, Trasm, Maggiorazioni)
                        XmlE.FindChild("Invernale").UpdateChildContent("Hiu", ReplaceComma(HiuInvernale))

                        HiuEstivo = calcola_Hiu_Ht(Raffr, Trasm, Maggiorazioni)
                        XmlE.FindChild("Estivo").UpdateChildContent("Hiu", ReplaceComma(HiuEstivo))

                        ' Picks where btr,x comes from. It is computed from dividers and
                        ' ventilation, set to 0 for the neighbouring-zone case, or read from a
                        ' typed Valore.
                        Select Case XmlE.FindChild("Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Descrizione").Content
                            Case "Analitico"
                                XmlE1 = XmlE.FindChild("Fattore_Di_Correzione_Btrx|Elementi_Divisori_Tra_Ambiente_Non_Climatizzato_Ed_Esterno")

                                Dim HT As Single

                                HT = 0
                                If Not XmlE1 Is Nothing AndAlso XmlE1.NumChildren > 0 Then
                                    ' The arrays are sized to the divider count and hold only
                                    ' divider data. With no divider node, HT stays 0.
                                    ReDim Risc(XmlE1.NumChildren - 1), Trasm(XmlE1.NumChildren - 1), Maggiorazioni(XmlE1.NumChildren - 1)
                                    For k = 0 To XmlE1.NumChildren - 1
                                        XmlDiv = XmlE1.GetChild(k)
                                        Risc(k) = LoadNum(XmlDiv.FindChild("Superficie").Content)
                                        Trasm(k) = LoadNum(XmlDiv.FindChild("Trasmittanza_Termica").Content)
                                        Maggiorazioni(k) = 0.0!
                                    Next
                                    HT = calcola_Hiu_Ht(Risc, Trasm, Maggiorazioni)
                                End If
                                ' volume di Ambiente non climatizzato calcolo RI  
                                RI = LoadNum(XmlE.FindChild("Fattore_Di_Correzione_Btrx|Tasso_Ricambio_Aria").Content)
                                Vol = LoadNum(XmlE.FindChild("Fattore_Di_Correzione_Btrx|Volume").Content)
                                ' Hv grows linearly with both air change rate and volume. For
                                ' example, RI 0.5 with Vol 200 gives PaCa × 100 / 3600. It is
                                ' stored on the element before btr,x is derived.
                                Hv = (PaCa * RI * Vol) / 3600
                                XmlE.UpdateChildContent("Hv", ReplaceComma(Hv))
                                ' Example: HT 2, Hv 1 and winter Hiu 3 give btr,x = 3 / 6 = 0.5,
                                ' so winter Hu is 1.5.
                                Btrx = CalcolaBtrx(HT, Hv, HiuInvernale)
                                Hu = calcolaHu(HiuInvernale, Btrx)
                                XmlE.FindChild("Invernale").UpdateChildContent("Hu", ReplaceComma(Hu))

                                ' The summer factor repeats the call with HiuInvernale, so it
                                ' equals the winter one. Only the Hiu multiplier changes for
                                ' summer Hu.
                                Btrx = CalcolaBtrx(HT, Hv, HiuInvernale)
                                Hu = calcolaHu(HiuEstivo, Btrx)
                                XmlE.FindChild("Estivo").UpdateChildContent("Hu", ReplaceComma(Hu))
                            ' Btrx is only set to 0 here. No Hv or Hu node is written for this
                            ' origin, so those nodes keep whatever content they had.
                            Case "Zona non climatizzata" ' la zona di confine esiste  il valore di Btrx deve essere cercato nella zona confinante
                                ' Hp  = Σi psi,i lineici. Ii (adiacenti all’ambiente non climatizzato)
                                Btrx = 0

                            ' Any other origin reads btr,x from the typed Valore and applies the
                            ' same factor to both seasons.
                            Case Else
                                Btrx = LoadNum(XmlE.FindChild("Fattore_Di_Correzione_Btrx|Valore").Content)
                                Hu = calcolaHu(HiuInvernale, Btrx)
                                XmlE.FindChild("Invernale").UpdateChildContent("Hu", ReplaceComma(Hu))
                                Hu = calcolaHu(HiuEstivo, Btrx)
                                XmlE.FindChild("Estivo").UpdateChildContent("Hu", ReplaceComma(Hu))
                        End Select
                    End If
                Next
            Next
        Next
        ' Set only once all three nested loops have finished.
        CalcoloNR = True
    End Function
    ''' <summary>
    ''' Hu is Hiu scaled by btr,x; for example, Hiu 4.0 with btr,x 0.6 gives 2.4.
    ''' </summary>
    Public Function calcolaHu(Hiu As Single, btrx As Single) As Single
        Return Hiu * btrx
    End Function
    ''' <summary>
    ''' hc sums transmission and ventilation losses, and btr,x = hc / (Hiu + hc) is rounded to 4
    ''' decimals. With nonnegative inputs it therefore lies between 0 and 1. Example: Ht 10, Hv 5
    ''' and Hiu 15 give 15 / 30 = 0.5. If all three are 0, the Single division yields NaN rather
    ''' than an exception.
    ''' </summary>
    Private Function CalcolaBtrx(Ht As Single, Hv As Single, Hiu As Single) As Single

        Dim btr As Single, hc As Single
        hc = Ht + Hv
        btr = hc / (Hiu + hc)
        CalcolaBtrx = Math.Round(btr, 4)

    End Function
    ''' <summary>
    ''' Walks zones, ambients and unconditioned rows with NextSibling and fills
    ''' Fattore_Di_Correzione_Btrx|btrx on each unconditioned parent row, according to its
    ''' Origine_Dei_Dati code. Returns True when there is no Edifici node or the walk finishes.
    ''' Returns False at once when a neighbouring-zone lookup fails, leaving later rows unprocessed.
    ''' </summary>
    Private Function AllineaBtrxZoneNC(xmlP As Chilkat.Xml) As Boolean
        AllineaBtrxZoneNC = True
        Dim XmlDatiZone As Chilkat.Xml, xmlE As Chilkat.Xml, xmlEl As Chilkat.Xml, xmlA As Chilkat.Xml
        Dim xmlEdificio As Chilkat.Xml
        Dim int1 As Integer, NOmeZNC As String, btrx As Single
        XmlDatiZone = xmlP.FindChild("Edifici")
        If XmlDatiZone Is Nothing Then Exit Function
        ' cerca elementi che sono contro zone non climatizzate
        xmlEdificio = XmlDatiZone.SearchForAttribute(XmlDatiZone, "Edificio", "guid", "1000")
        XmlDatiZone.FirstChild()
        '  loop sulle zone
        xmlEl = XmlDatiZone.FindChild("Edificio|Zone|Zona")
        Do While Not xmlEl Is Nothing
            ' loop sugli ambienti
            xmlA = xmlEl.FindChild("Ambienti|Ambiente")
            Do While Not xmlA Is Nothing
                ' loop sugli elementi
                xmlE = xmlA.FindChild("Elementi|Non_Climatizzato|Elemento")
                Do While Not xmlE Is Nothing
                    If XMLValueFromPath(xmlE, "Ambiente_confinante|Descrizione") = "Non climatizzato" AndAlso LoadNum(xmlE.FindChild("Livello").Content) = 0 Then
                        ' For code 4, btrx comes from the neighbouring unconditioned zone named in
                        ' Zona_Non_Climatizzata and overwrites any btrx already present.
                        If LoadNum(xmlE.FindChild("Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Codice").Content) = 4 Then
                            NOmeZNC = xmlE.FindChild("Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata").Content
                            If RecuperaBtrxDazonaNC(xmlEdificio, NOmeZNC, btrx) Then
                                xmlE.FindChild("Fattore_Di_Correzione_Btrx").UpdateChildContent("btrx", ReplaceComma(btrx))
                            Else
                                ' il nodo btrx non esiste messaggio 
                                Return False
                            End If
                        ElseIf LoadNum(xmlE.FindChild("Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Codice").Content) = 2 Then
                            '  il nodo btrx deve esistere messaggio 
                            If xmlE.FindChild("Fattore_Di_Correzione_Btrx|btrx") Is Nothing Then
                                ' For code 2, an existing btrx is kept. Only when it is absent is
                                ' the typed Valore copied in.
                                btrx = LoadNum(xmlE.FindChild("Fattore_Di_Correzione_Btrx|Valore").Content)
                                xmlE.FindChild("Fattore_Di_Correzione_Btrx").UpdateChildContent("btrx", ReplaceComma(btrx))
                            End If
                        Else
                            ' Any other code needs a btrx already present. If it is missing, a
                            ' warning naming the element, ambient id and zone is posted, but the
                            ' walk continues and the result stays True.
                            If xmlE.FindChild("Fattore_Di_Correzione_Btrx|btrx") Is Nothing Then
                                cNuovoMessaggio(0, "Attenzione! L'elemento " & xmlE.FindChild("Descrizione").Content & " presente nell'ambiente " & xmlA.GetAttrValue("id") & " della zona " & xmlEl.FindChild("Descrizione").Content & " non è correttamente definito! Indicare il fattore di correzione btr,u!")
                            End If
                        End If
                    End If
                    ' NextSibling returns Nothing after the last sibling, which ends each Do While
                    ' loop.
                    xmlE = xmlE.NextSibling()
                Loop
                xmlA = xmlA.NextSibling()
            Loop
            xmlEl = xmlEl.NextSibling()
        Loop

    End Function
    ''' <summary>
    ''' Searches below xmlZNC from its start, since xmlE is still Nothing, for a Zona whose id
    ''' matches NOmeZNC. If found, it returns True with btrx read from Dati_Generali|btrx. If that
    ''' zone lacks the node, it returns False with btrx = 0 and posts a message. If no zone matches,
    ''' the function ends without Return, so it yields the default False and btrx keeps the caller's
    ''' value.
    ''' </summary>
    Function RecuperaBtrxDazonaNC(xmlZNC As Chilkat.Xml, NOmeZNC As String, ByRef btrx As Single) As Boolean

        Dim xmlE As Chilkat.Xml
        xmlE = xmlZNC.SearchForAttribute(xmlE, "Zona", "id", NOmeZNC)
        ' cerco la zona non climatizzate confinante
        If Not xmlE Is Nothing Then
            ' mostro msg che NON  È  Definito correttamennte il CDC  btrx
            If xmlE.FindChild("Dati_Generali|btrx") Is Nothing Then
                cNuovoMessaggio(0, "Attenzione, la zona non climatizzata " & NOmeZNC & " non è definita correttamente!")
                btrx = 0
                Return False
            End If
            btrx = LoadNum(xmlE.FindChild("Dati_Generali|btrx").Content)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks, per ambient and category, that each Livello 1 row has the same Ambiente_confinante
    ''' code as the parent before it. For neighbour codes 1 or 4, it copies the parent's exposure
    ''' onto sub-rows whose acronym is not PT. A mismatch posts a message and makes the result False
    ''' but does not stop the walk.
    ''' </summary>
    Private Function ControlloCongruenza(XmlI As Chilkat.Xml) As Boolean
        ControlloCongruenza = False
        Dim XmlZ As Chilkat.Xml
        XmlZ = XmlI.FindChild("Zone")
        Dim XmlA As Chilkat.Xml, IndZ As Integer, i As Long, XmlAmb As Chilkat.Xml, XmlE As Chilkat.Xml
        Dim LA As Integer, j As Integer
        ' AmbConf and Esp live outside the loops, so each Livello 1 row is compared with the last
        ' Livello 0 row visited, which may be in an earlier category or ambient. A PT parent
        ' leaves Esp from an earlier parent.
        Dim AmbConf As Integer, Esp As Integer, Esp1 As Integer, strEsp As String, strE As String
        ' The five category names are visited by index 0 to 4 in this order.
        Dim strAbb As String = "Esterno|Terreno|Non_Climatizzato|Climatizzato|Serra_Solare"
        Dim str() As String = strAbb.Split("|")
        Dim XmlER As Chilkat.Xml, Liv As Integer, k As Integer
        Dim Incongruente As Boolean = False
        For IndZ = 0 To XmlZ.NumChildren - 1
            XmlA = XmlZ.GetChild(IndZ).FindChild("Ambienti")
            If XmlA Is Nothing Then Continue For
            For LA = 0 To XmlA.NumChildren - 1
                XmlAmb = XmlA.GetChild(LA)
                ' loop sugli elementi
                For k = 0 To 4
                    XmlE = XmlAmb.FindChild("Elementi|" & str(k))
                    If XmlE Is Nothing Then Continue For
                    For i = 0 To XmlE.NumChildren - 1
                        XmlER = XmlE.GetChild(i)
                        ' Only Livello 0 and 1 are handled; rows at other levels are ignored.
                        Liv = CInt(XmlER.FindChild("Livello").Content)
                        If Liv = 0 Then
                            AmbConf = CInt(XmlER.FindChild("Ambiente_confinante|Codice").Content)
                            If (AmbConf = 1 Or AmbConf = 4) Then
                                If XMLValueFromPath(XmlER, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                    ' parete che dà all' esterno  disperdente  all' esterno
                                    Esp = CInt(XMLValueFromPath(XmlER, "Esposizione|Codice"))
                                End If
                            End If
                        ElseIf Liv = 1 Then
                            If CInt(XmlER.FindChild("Ambiente_confinante|Codice").Content) <> AmbConf Then
                                cNuovoMessaggio(0, "Attenzione ci sono  delle pareti che presentano delle incongruenze! Contattare l'assistenza!")
                                ' A message is raised. The walk continues, and the result is
                                ' False at the end.
                                Incongruente = True
                            End If
                            If AmbConf = 1 Or AmbConf = 4 Then
                                If XMLValueFromPath(XmlER, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                    Esp1 = LoadNum(XmlER.FindChild("Esposizione|Codice").Content)
                                    ' Example: parent Esp 7 and sub-row Esp1 3 rewrite the sub-row
                                    ' to Codice 7, Descrizione "Sud" and Acronimo "S".
                                    If Esp <> Esp1 Then
                                        strEsp = ConvertiEsposizioneDaIndice(AmbConf, Esp, strE)
                                        ' aggiorno esposizione livello 1 allineandola a Liv 0
                                        Dim Xmlp As Chilkat.Xml = XmlER.FindChild("Esposizione")
                                        If Not Xmlp Is Nothing Then
                                            Xmlp.UpdateChildContent("Codice", Esp)
                                            Xmlp.UpdateChildContent("Descrizione", strE)
                                            Xmlp.UpdateChildContent("Acronimo", strEsp)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            Next
        Next
        ControlloCongruenza = Not Incongruente
    End Function
    ''' <summary>
    ''' Maps a neighbour code and exposure index to an acronym, which is returned, and a
    ''' description, which is written into strE by reference. Codes 1 and 5 use the compass table 1
    ''' to 10, where unknown indices give empty strings. Code 4 maps only 1 to 3; other indices
    ''' there, or any other neighbour code, leave strE unchanged and return Nothing.
    ''' </summary>
    Function ConvertiEsposizioneDaIndice(AmbConf As Integer, Esp As Integer, ByRef strE As String) As String
        Select Case AmbConf
            Case 1, 5
                Select Case Esp
                    Case 1
                        strE = "Orizzontale (copertura)"
                        ConvertiEsposizioneDaIndice = "OR(C)"
                    Case 2
                        strE = "Orizzontale (pavimento)"
                        ConvertiEsposizioneDaIndice = "OR(P)"
                    Case 3
                        strE = "Nord"
                        ConvertiEsposizioneDaIndice = "N"
                    Case 4
                        strE = "Nord/Est"
                        ConvertiEsposizioneDaIndice = "NE"
                    Case 5
                        strE = "Est"
                        ConvertiEsposizioneDaIndice = "E"
                    Case 6
                        strE = "Sud/Est"
                        ConvertiEsposizioneDaIndice = "SE"
                    Case 7
                        strE = "Sud"
                        ConvertiEsposizioneDaIndice = "S"
                    Case 8
                        strE = "Sud/Ovest"
                        ConvertiEsposizioneDaIndice = "SO"
                    Case 9
                        strE = "Ovest"
                        ConvertiEsposizioneDaIndice = "O"
                    Case 10
                        strE = "Nord/Ovest"
                        ConvertiEsposizioneDaIndice = "NO"
                    Case Else
                        strE = ""
                        ConvertiEsposizioneDaIndice = ""
                End Select
            Case 4
                Select Case Esp
                    Case 1
                        strE = "Ambienti a temperatura diversa"
                        ConvertiEsposizioneDaIndice = "TD"
                    Case 2
                        strE = "Divisorio interno"
                        ConvertiEsposizioneDaIndice = "DI"
                    Case 3
                        strE = "Vicini assenti"
                        ConvertiEsposizioneDaIndice = "VA"
                End Select
        End Select
    End Function

#Region "Calcolo Aree nette e Volumi netti esterno e netto di ambiente "


    ''' <summary>
    ''' For every ambient's five categories, calls AggiornaRecordLivello0 on each parent row so its
    ''' net heating and cooling areas are rewritten. Sub-rows are never written themselves; they
    ''' only reduce their parent's area.
    ''' </summary>
    Private Function CalcoloAreaParete(XmlI As Chilkat.Xml) As Boolean
        CalcoloAreaParete = False
        Dim XmlZ As Chilkat.Xml
        XmlZ = XmlI.FindChild("Zone")
        Dim XmlA As Chilkat.Xml, IndZ As Integer, i As Long, XmlE As Chilkat.Xml
        Dim LA As Integer
        Dim XmlEr As Chilkat.Xml, XmlL As Chilkat.Xml
        Dim IndAE As Integer, j As Integer
        Dim strAbb As String = "Esterno|Terreno|Non_Climatizzato|Climatizzato|Serra_Solare"
        Dim str() As String = strAbb.Split("|")
        For IndZ = 0 To XmlZ.NumChildren - 1
            XmlA = XmlZ.GetChild(IndZ).FindChild("Ambienti")
            If XmlA Is Nothing Then Continue For
            ' loop sugli ambienti
            For LA = 0 To XmlA.NumChildren - 1
                XmlE = XmlA.GetChild(LA)

                ' loop sugli elementi
                For IndAE = 0 To 4
                    ' XmlE here is an ambient node, and XmlEr is the category list whose children
                    ' are the rows.
                    XmlEr = XmlE.FindChild("Elementi|" & str(IndAE))
                    If XmlEr Is Nothing Then Continue For

                    For i = 0 To XmlEr.NumChildren - 1
                        XmlL = XmlEr.GetChild(i)
                        If CInt(XmlL.FindChild("Livello").Content) = 0 Then AggiornaRecordLivello0(XmlEr, i)

                    Next
                Next
            Next
        Next
        CalcoloAreaParete = True
    End Function

    ''' <summary>
    ''' Resolves the parent of the row at indexgrid, computes its gross area, subtracts the areas of
    ''' the Livello 1 rows that follow it, and writes the net values plus an average transmittance.
    ''' Returns the parent's index, or -1 for an empty list.
    ''' </summary>
    Public Function AggiornaRecordLivello0(ByRef xmlE As Chilkat.Xml, indexgrid As Long) As Long
        Dim XmlL0 As Chilkat.Xml, XmlC As Chilkat.Xml
        Dim AreaRisc As Single, AreaRaff As Single, AreaRiscI As Single, AreaRaffI As Single, SommaRisc As Single, SommaRaff As Single
        Dim IndL0 As Long
        Dim Trovato As Boolean
        Dim ind As Integer
        Dim Ris As Long = -1
        Trovato = True
        If xmlE.NumChildren = 0 Then
            AggiornaRecordLivello0 = Ris
        Else
            Dim Liv As Integer = CInt(Val(xmlE.GetChild(indexgrid).FindChild("Livello").Content))
            Dim Risc As Integer = CInt(IIf(CBool(xmlE.GetChild(indexgrid).FindChild("Riscaldamento").Content), 1, 0))
            Dim Raff As Integer = CInt(IIf(CBool(xmlE.GetChild(indexgrid).FindChild("Raffrescamento").Content), 1, 0))
            ' In Case 0, every branch sets IndL0 = indexgrid. A sub-row walks back to the nearest
            ' earlier Livello 0 row; if none exists, or the level is neither 0 nor 1, IndL0 keeps
            ' its default of 0. Trovato is True from entry, so the update below always runs for a
            ' non-empty list.
            Select Case Liv
                Case 0
                    XmlL0 = xmlE.GetChild(indexgrid)
                    AreaRisc = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * Risc
                    AreaRaff = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * Raff
                    XmlC = xmlE.GetChild(indexgrid + 1)
                    If Not XmlC Is Nothing Then
                        If CDbl(XMLValueFromPath(XmlC, "Livello")) = 0 Then
                            IndL0 = indexgrid
                            Trovato = True
                        Else
                            IndL0 = indexgrid
                            Trovato = True
                        End If
                    Else
                        Trovato = True
                        IndL0 = indexgrid
                    End If
                Case 1
                    For ind = indexgrid To 1 Step -1
                        XmlC = xmlE.GetChild(ind - 1)
                        If CDbl(XMLValueFromPath(XmlC, "Livello")) = 0 Then
                            IndL0 = ind - 1
                            Trovato = True
                            Exit For
                        End If
                    Next
            End Select
            If Trovato Then
                XmlL0 = xmlE.GetChild(IndL0)
                ' The flags are re-read from the parent by comparing with "True", so the
                ' subtraction below is governed by the parent's flags.
                Risc = CInt(IIf(XMLValueFromPath(XmlL0, "Riscaldamento") = "True", 1, 0))
                Raff = CInt(IIf(XMLValueFromPath(XmlL0, "Raffrescamento") = "True", 1, 0))
                ' Windows facing outside or a sunspace count Risultato times Numero_Serramenti,
                ' while other parents count Risultato once. A false flag makes that season's gross
                ' area 0.
                If XMLValueFromPath(XmlL0, "Tipo_Di_Componente|Descrizione") = "Trasparente" And (XMLValueFromPath(XmlL0, "Ambiente_confinante|Descrizione") = "Esterno" Or XMLValueFromPath(XmlL0, "Ambiente_confinante|Descrizione") = "Serra solare") Then
                    AreaRisc = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * LoadNum(XMLValueFromPath(XmlL0, "Numero_Serramenti")) * Risc
                    AreaRaff = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * LoadNum(XMLValueFromPath(XmlL0, "Numero_Serramenti")) * Raff
                Else
                    AreaRisc = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * Risc
                    AreaRaff = LoadNum(XMLValueFromPath(XmlL0, "Risultato")) * Raff
                End If
                Dim RiscI As Integer, RaffI As Integer
                Dim Trasm As Double
                ' Scans the rows after the parent and stops at the first whose level is not 1; at
                ' the last index, GetChild(ind + 1) returns Nothing and is skipped. Thermal-bridge
                ' rows are excluded. Each other sub-row adds its area, times its window count if
                ' it is transparent and faces outside or a sunspace, weighted by its own season
                ' flag.
                For ind = IndL0 To xmlE.NumChildren - 1
                    XmlC = xmlE.GetChild(ind + 1)
                    If Not XmlC Is Nothing Then
                        If LoadNum(XMLValueFromPath(XmlC, "Livello")) <> 1 Then Exit For
                        If XMLValueFromPath(XmlC, "Tipo_Di_Componente|Descrizione") <> "Ponte termico" Then
                            RiscI = CInt(IIf(XmlC.FindChild("Riscaldamento").Content = "True", 1, 0))
                            RaffI = CInt(IIf(XmlC.FindChild("Raffrescamento").Content = "True", 1, 0))
                            If XMLValueFromPath(XmlC, "Ambiente_confinante|Descrizione") = "Esterno" Or XMLValueFromPath(XmlC, "Ambiente_confinante|Descrizione") = "Serra solare" Then
                                If XMLValueFromPath(XmlC, "Tipo_Di_Componente|Descrizione") = "Trasparente" Then
                                    AreaRiscI = LoadNum(XMLValueFromPath(XmlC, "Risultato")) * LoadNum(XMLValueFromPath(XmlC, "Numero_Serramenti"))
                                    AreaRaffI = LoadNum(XMLValueFromPath(XmlC, "Risultato")) * LoadNum(XMLValueFromPath(XmlC, "Numero_Serramenti"))
                                Else
                                    AreaRiscI = LoadNum(XMLValueFromPath(XmlC, "Risultato"))
                                    AreaRaffI = LoadNum(XMLValueFromPath(XmlC, "Risultato"))
                                End If
                            Else
                                AreaRiscI = LoadNum(XMLValueFromPath(XmlC, "Risultato"))
                                AreaRaffI = LoadNum(XMLValueFromPath(XmlC, "Risultato"))
                            End If
                            SommaRisc += AreaRiscI * RiscI
                            SommaRaff += AreaRaffI * RaffI
                        End If
                    End If
                Next
                ' Example: a 20 wall that is heated but not cooled, with two outside windows of
                ' 1.5 × 2 that are heated, gives SommaRisc 6, AreaRisc 20 − 6 = 14 and AreaRaff 0.
                ' The parent flag also cancels the subtraction when that season is off.
                AreaRisc = Math.Round(AreaRisc - SommaRisc * Risc, 2)
                AreaRaff = Math.Round(AreaRaff - SommaRaff * Raff, 2)
                ' The net areas go into the parent's Valore node, the same Riscaldamento and
                ' Raffrescamento values that CalcoloNR reads.
                Dim XmlValore As Chilkat.Xml = XMLPointerToPath(XmlL0, "Valore")
                XmlValore.UpdateChildContent("Riscaldamento", ReplaceComma(AreaRisc))
                XmlValore.UpdateChildContent("Raffrescamento", ReplaceComma(AreaRaff))
                ' The average transmittance comes from CalcoloTrasmittanzaMediaElemento, given the
                ' row at indexgrid, the parent and the parent's index, and is rounded to 3
                ' decimals before it is stored.
                Trasm = CalcoloTrasmittanzaMediaElemento(xmlE.GetChild(indexgrid), XmlL0, IndL0)
                Trasm = Math.Round(Trasm, 3)
                XmlL0.UpdateChildContent("Trasmittanza_Media", ReplaceComma(Math.Round(Trasm, 3)))
                Ris = IndL0
            End If
            AggiornaRecordLivello0 = Ris
        End If
    End Function

#End Region
#Region "gestionne elemento a linea"

#End Region

End Module
