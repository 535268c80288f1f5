' Module-level state and helpers for the building-envelope calculations: it loads material records
' from XML archives into two shared lists and looks up structure nodes by upper-cased id. It also
' rewrites a tree node describing the adjacent environment and component type, and maps textual
' descriptions to numeric indexes and short codes. Its numeric helpers combine transmittances in
' series or by area weighting and evaluate typed formulas. Option Compare Text makes every "=" and
' Select Case on strings here case-insensitive, so "false", "False" and "FALSE" match alike.
Option Compare Text
Imports System.IO

Imports System.Windows.Ink
Imports System.Xml
Imports C1.WPF.FlexGrid
Imports System.Windows
Imports Fluent
Imports System.Windows.Media.Effects
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports MaterialDesignThemes.Wpf

Module mAltro

    Public TipoCodiceCorrente As String
    Public GuidCorrente As String
    Public PassaggioInfissi As Infissi
    ''' <summary>
    ''' Base material list, filled by CaricaMaterialiInClasse in the order the records appear in
    ''' materiali.xml.
    ''' </summary>
    Public mat2 As New List(Of CMat)
    ''' <summary>
    ''' User material list, replaced by CaricaMaterialiUtente when the user file exists and left as
    ''' it was otherwise.
    ''' </summary>
    Public matUte As New List(Of CMat)

#Region "STRUTTURE"

    Public Enum VisualizzazioneMateriali
        TUTTI = 0
        SOLO_ISOLANTI = 1
    End Enum
#Region "TIPOLOGIA EDILIZIA"
    Enum TipoPav As Integer
        SU_TERRENO = 0
        SPAZIO_AERATO = 1
        interrato = 2
        INTERR_NONRISC = 3
    End Enum
#End Region
    ''' <summary>
    ''' Categories tested by isGiacitura against a numeric giacitura code; GIACITURA_TUTTE has no
    ''' branch there, so it always yields False.
    ''' </summary>
    Public Enum TipoGiacitura As Integer
        GIACITURA_TUTTE = 0
        GIACITURA_INTERNA = 1
        GIACITURA_ESTERNA = 2
        GIACITURA_ORIZZONTALE = 3
        GIACITURA_VERTICALE = 4
        GIACITURA_PE = 5
        GIACITURA_SE = 6
        GIACITURA_ESTERNA_TUTTE = 7
        GIACITURA_PI = 8
        GIACITURA_SI = 9
    End Enum
    Public Enum TipoArchivioDati
        Base = 0
        UTENTE = 1
        Abaco = 2
    End Enum

#End Region
    Public Structure Infissi
        Dim mKey As String
        Dim posizione As Integer
        Dim sopraluce As Boolean
        Dim hSopraluce As Single
        Dim telaioSopraluce As String
        Dim telaioBloccatoSopra As Boolean
        Dim pannelloSopra As Boolean
        Dim numeroAnte As Integer
        Dim numeroSezioni As String
        Dim telaio As Single
        Dim sTelaio As String
        Dim vincolaProporzioni As String
        Dim pannello As String
        Dim sottoluce As Boolean
        Dim hSottoluce As Single
        Dim telaioSottoluce As String
        Dim pannelloSotto As Boolean
        Dim telaioBloccatoSotto As Boolean
        Dim hForo As Single
        Dim lForo As Single
        Dim areaForo As Single
    End Structure
    Public Structure StrutturaCFInput
        Dim arrConduttV() As Single
        Dim arrSpessV() As Single
        Dim arrSpessI() As Single
        Dim arrEmiss() As Single
        Dim arrGas() As CalcRs.TipoGas
        Dim numlastre As Integer

        Dim Ag As Single
        Dim Af As Single
        Dim Ap As Single
        Dim Lg As Single
        Dim Ug As Single
        Dim Up As Single
        Dim Uf As Single
        Dim Ul As Single
        Dim Uw As Single
        Dim DR As Single
        Dim fshut As Single
    End Structure

    ''' <summary>
    ''' Reads the pattern table and the base material archive, then turns every record from the
    ''' first "Materiali" child onward into a CMat appended to mat2; the list is not cleared first,
    ''' so each call adds the records again.
    ''' </summary>
    Public Sub CaricaMaterialiInClasse()


        xmlRetino.LoadXmlFile(tablesPath & "RetinoMateriali.xml")
        xmlMateriali.LoadXmlFile(tablesPath & "materiali.xml")


        ' When the archive is stored as compressed CDATA it must be expanded before FindChild can
        ' see the material nodes.
        If xmlMateriali.Cdata = True Then xmlMateriali.UnzipTree()

        Dim node As Chilkat.Xml = xmlMateriali.FindChild("Materiali")


        ' The walk ends when NextSibling returns Nothing; if FindChild finds no "Materiali" node,
        ' nothing is added.
        While Not node Is Nothing

            ' Intonaco is False only for the text "false" in any case; an empty or missing element
            ' gives True. Numeric fields go through LoadNum, so the archive text is converted by
            ' that helper, not by CDbl.
            mat2.Add(New CMat With {
                          .Codice = node.GetAttrValue("id"),
                          .Categoria = recuperaCategoriaMat(node.GetChildContent("Categoria")),
                          .Descrizione = node.GetChildContent("Descrizione"),
                          .Intonaco = IIf(node.GetChildContent("Intonaco") = "false", False, True),
                          .Conduttivita = LoadNum(node.GetChildContent("ConduttivitaCalcolo")),
                          .Spessore = LoadNum(node.GetChildContent("Spessore")),
                          .Conduttanza = LoadNum(node.GetChildContent("Conduttanza")),
                          .MassaVolumica = LoadNum(node.GetChildContent("Massa_Volumica")),
                          .CapacitaTS = LoadNum(node.GetChildContent("Capacita_Termica_Specifica")),
                          .ResistenzaVapore = LoadNum(node.GetChildContent("ResVapDry")),
                          .PermeabilitaVapore = LoadNum(node.GetChildContent("PvaDry")),
                            .Retino = node.GetChildContent("Retino")
                         })

            node = node.NextSibling
        End While

    End Sub
    ''' <summary>
    ''' Loads the user material file only if it exists; a missing file leaves matUte untouched, so
    ''' earlier user materials stay in memory.
    ''' </summary>
    Public Sub CaricaMaterialiUtente()
        If File.Exists(datiUtentiPath & "MaterialiUtenteNet.xml") Then
            xmlMaterialiUtente.LoadXmlFile(datiUtentiPath & "MaterialiUtenteNet.xml")
            If xmlMaterialiUtente.Cdata = True Then xmlMaterialiUtente.UnzipTree()

            ' Clearing empties the old list object, and the next line assigns a fresh one; any
            ' code still holding the old reference sees it empty, not refilled.
            matUte.Clear()
            Dim node As Chilkat.Xml = xmlMaterialiUtente.FindChild("Materiali")


            matUte = New List(Of CMat)
            While Not node Is Nothing

                ' Same mapping as the base loader: any Intonaco text other than "false" in any
                ' case, including empty, becomes True.
                matUte.Add(New CMat With {
                          .Codice = node.GetAttrValue("id"),
                          .Categoria = recuperaCategoriaMat(node.GetChildContent("Categoria")),
                          .Descrizione = node.GetChildContent("Descrizione"),
                          .Intonaco = IIf(node.GetChildContent("Intonaco") = "False", False, True),
                          .Conduttivita = LoadNum(node.GetChildContent("ConduttivitaCalcolo")),
                          .Spessore = LoadNum(node.GetChildContent("Spessore")),
                          .Conduttanza = LoadNum(node.GetChildContent("Conduttanza")),
                          .MassaVolumica = LoadNum(node.GetChildContent("Massa_Volumica")),
                          .CapacitaTS = LoadNum(node.GetChildContent("Capacita_Termica_Specifica")),
                          .ResistenzaVapore = LoadNum(node.GetChildContent("ResVapDry")),
                          .PermeabilitaVapore = LoadNum(node.GetChildContent("PvaDry")),
                            .Retino = node.GetChildContent("Retino")
                         })

                node = node.NextSibling
            End While
            node = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Returns the numeric giacitura code stored at Dati_Componente|Giacitura|Codice of the
    ''' structure found by id, or 0 when no structure matches.
    ''' </summary>
    Public Function getCodiceGiacitura1(codiceStruttura As String, tipo As String) As Integer
        Dim node As Chilkat.Xml = Nothing
        Dim result As Integer
        If VerificaCodiceEsistente(UCase(codiceStruttura), node, tipo) Then
            result = CInt(LoadNum(XMLValueFromPath(node, "Dati_Componente|Giacitura|Codice")))
        End If
        Return result
    End Function
    ''' <summary>
    ''' Searches the project structure archive under the node reached by the path in tipo for a
    ''' "Struttura" whose id equals the upper-cased Id, returning the node through xNodeStruttura
    ''' and True when found.
    ''' </summary>
    Public Function VerificaCodiceEsistente1(Id As String, ByRef xNodeStruttura As Chilkat.Xml, tipo As String) As Boolean
        Dim node As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, tipo)
        xNodeStruttura = node.SearchForAttribute(node, "Struttura", "id", UCase(Id))
        If Not (xNodeStruttura) Is Nothing Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds xn0 from scratch as an "Elemento" carrying the guid, level, heating and cooling
    ''' flags, the adjacent environment block and the component type block; a Nothing node is
    ''' ignored.
    ''' </summary>
    Public Sub SalvaXmlTVW(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, TipoC As String)
        Dim indice As Long
        Dim sigla As String
        If Not xn0 Is Nothing Then
            ' Children and attributes are removed first so that writing the same node twice does
            ' not duplicate entries.
            xn0.RemoveAllChildren()
            xn0.RemoveAllAttributes()
            xn0.Tag = "Elemento"
            xn0.AddAttribute("guid", confTmp.sGuid)
            xn0.NewChild("Livello", confTmp.Livello)
            xn0.NewChild("Riscaldamento", IIf(confTmp.bRisc = True, "True", "False"))
            xn0.NewChild("Raffrescamento", IIf(confTmp.bRaff = True, "True", "False"))


            ' Codes 1 to 5 map to a fixed description and acronym; any other Confinante value
            ' writes no Ambiente_confinante block.
            Select Case confTmp.Confinante
                Case 1 ' esterno
                    Dim c1 As Chilkat.Xml = xn0.NewChild("Ambiente_confinante", "")
                    c1.NewChild("Codice", confTmp.Confinante)
                    c1.NewChild("Descrizione", "Esterno")
                    c1.NewChild("Acronimo", "D")

                Case 2 'terreno
                    Dim c1 As Chilkat.Xml = xn0.NewChild("Ambiente_confinante", "")
                    c1.NewChild("Codice", confTmp.Confinante)
                    c1.NewChild("Descrizione", "Terreno")
                    c1.NewChild("Acronimo", "G")
                Case 3 'non climatizzato
                    Dim c1 As Chilkat.Xml = xn0.NewChild("Ambiente_confinante", "")
                    c1.NewChild("Codice", confTmp.Confinante)
                    c1.NewChild("Descrizione", "Non climatizzato")
                    c1.NewChild("Acronimo", "U")

                Case 4 'climaizzato

                    Dim c1 As Chilkat.Xml = xn0.NewChild("Ambiente_confinante", "")
                    c1.NewChild("Codice", confTmp.Confinante)
                    c1.NewChild("Descrizione", "Climatizzato")
                    c1.NewChild("Acronimo", "N")
                    ' The constant monthly temperature is written only for a conditioned neighbour
                    ' during a winter calculation, and not for an internal partition (exposure
                    ' "DI").
                    If gCalcoloInvernale Then
                        If confTmp.Esposizione <> "DI" Then
                            xn0.NewChild("Temperatura_Costante_Mensile", ReplaceComma(confTmp.TempCostante))
                        End If
                    End If
                Case 5 ' Serra solare
                    Dim c1 As Chilkat.Xml = xn0.NewChild("Ambiente_confinante", "")
                    c1.NewChild("Codice", confTmp.Confinante)
                    c1.NewChild("Descrizione", "Serra solare")
                    c1.NewChild("Acronimo", "SS")
            End Select

            'aggiunta tipo di componente
            Dim c As Chilkat.Xml = xn0.NewChild("Tipo_Di_Componente", "")
            ' Unknown component names come back as indice 0 and an empty sigla, which are still
            ' written as Codice and Acronimo.
            ConvertiStr_TipoComponente(TipoC, indice, sigla)
            c.NewChild("Codice", indice)
            c.NewChild("Descrizione", TipoC)
            c.NewChild("Acronimo", sigla)

        End If

    End Sub


    ''' <summary>
    ''' Maps an exposure description to its short code and sets Index. Index restarts per group: the
    ''' orientations run 1 to 10 ("Nord" gives 3, "N"), while "Terreno" and "Ambienti a temperatura
    ''' diversa" both give 1. Index alone is therefore ambiguous, and the returned code tells them
    ''' apart. Unknown text gives -1 and "".
    ''' </summary>
    Public Function ConvertiEsposizioneDaDescrizione(Esp As String, ByRef Index As Integer) As String
        Select Case Esp
            Case "Orizzontale (copertura)"
                Index = 1
                Return "OR(C)"
            Case "Orizzontale (pavimento)"
                Index = 2
                Return "OR(P)"
            Case "Nord"
                Index = 3
                Return "N"
            Case "Nord/Est"
                Index = 4
                Return "NE"
            Case "Est"
                Index = 5
                Return "E"
            Case "Sud/Est"
                Index = 6
                Return "SE"
            Case "Sud"
                Index = 7
                Return "S"
            Case "Sud/Ovest"
                Index = 8
                Return "SO"
            Case "Ovest"
                Index = 9
                Return "O"
            Case "Nord/Ovest"
                Index = 10
                Return "NO"
            Case "Terreno"
                Index = 1
                Return "T"
            Case "Ambienti a temperatura diversa"
                Index = 1
                Return "TD"
            Case "Divisorio interno"
                Index = 2
                Return "DI"
            Case "Vicini assenti"
                Index = 3
                Return "VA"
            Case Else
                Index = -1
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Sets the numeric index and acronym for a component name; "Opaco" and "Pavimento" share index
    ''' 1 and are distinguished only by the acronym. Other names leave 0 and "".
    ''' </summary>
    Public Sub ConvertiStr_TipoComponente(ByRef TipoC As String, ByRef indice As Long, ByRef sigla As String)
        indice = 0
        sigla = ""
        Select Case TipoC
            Case "Opaco"
                indice = 1
                sigla = "OP"
                Exit Sub
            Case "Pavimento"
                indice = 1
                sigla = "PV"
                Exit Sub
            Case "Ponte termico"
                indice = 3
                sigla = "PT"
                Exit Sub
            Case "Trasparente"
                indice = 2
                sigla = "TR"
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Tells whether a giacitura code belongs to the requested category. INTERNA accepts 4 to 6,
    ''' ESTERNA only 1, ESTERNA_TUTTE 1, 2, 3, 7 and 8. VERTICALE accepts 1, 4 and 7 and ORIZZONTALE
    ''' any other code. PE, SE, SI and PI each accept a single code: 3, 2, 5 and 6. For example code
    ''' 5 is true for INTERNA, ORIZZONTALE and SI.
    ''' </summary>
    Public Function isGiacitura(esposizione As TipoGiacitura, codiceGiacitura As Integer) As Boolean
        'variabile di ritorno funzione
        isGiacitura = False
        If esposizione = TipoGiacitura.GIACITURA_INTERNA Then
            If codiceGiacitura >= 4 And codiceGiacitura <= 6 Then
                isGiacitura = True
            End If
        Else
            If esposizione = TipoGiacitura.GIACITURA_ESTERNA Then
                If codiceGiacitura = 1 Then
                    isGiacitura = True
                End If
            Else
                If esposizione = TipoGiacitura.GIACITURA_ESTERNA_TUTTE Then
                    If codiceGiacitura = 1 Or codiceGiacitura = 3 Or codiceGiacitura = 2 Or codiceGiacitura = 7 Or codiceGiacitura = 8 Then
                        isGiacitura = True
                    End If
                Else
                    If esposizione = TipoGiacitura.GIACITURA_VERTICALE Then
                        If codiceGiacitura = 1 Or codiceGiacitura = 4 Or codiceGiacitura = 7 Then
                            isGiacitura = True
                        End If
                    Else
                        If esposizione = TipoGiacitura.GIACITURA_ORIZZONTALE Then
                            ' ORIZZONTALE is the exact complement of VERTICALE, so out-of-range
                            ' codes such as 0 or 12 count as horizontal.
                            If codiceGiacitura <> 1 And codiceGiacitura <> 4 And codiceGiacitura <> 7 Then
                                isGiacitura = True
                            End If
                        Else
                            If esposizione = TipoGiacitura.GIACITURA_PE Then
                                If codiceGiacitura = 3 Then
                                    isGiacitura = True
                                End If
                            Else
                                If esposizione = TipoGiacitura.GIACITURA_SE Then
                                    If codiceGiacitura = 2 Then
                                        isGiacitura = True
                                    End If
                                Else
                                    If esposizione = TipoGiacitura.GIACITURA_SI Then
                                        If codiceGiacitura = 5 Then
                                            isGiacitura = True
                                        End If
                                    Else
                                        If esposizione = TipoGiacitura.GIACITURA_PI Then
                                            If codiceGiacitura = 6 Then
                                                isGiacitura = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Looks up a structure by upper-cased code in the archive chosen by Archivio and returns its
    ''' "Descrizione"; when nothing matches, the function returns Nothing.
    ''' </summary>
    Public Function getDescrizioneComponente(codice As String, Archivio As TipoArchivioDati) As String
        Dim node As Chilkat.Xml = Nothing
        If Archivio = TipoArchivioDati.Base Then
            node = xmlStrutture.SearchForAttribute(xmlStrutture, "Struttura", "id", UCase(codice))
        ElseIf Archivio = TipoArchivioDati.UTENTE Then
            node = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", UCase(codice))
        ElseIf Archivio = TipoArchivioDati.Abaco Then
            node = xmlAbaco11552.SearchForAttribute(xmlAbaco11552, "Struttura", "id", UCase(codice))
        End If


        If Not node Is Nothing Then
            getDescrizioneComponente = XMLValueFromPath(node, "Descrizione")
        End If
    End Function

    ''' <summary>
    ''' Area-weighted window transmittance: (Ag·Ug + Af·Uf + Lg·Ul + Ap·Up) / (Ag + Af + Ap),
    ''' rounded to three decimals. All values come from struCF; the Ug argument is not used in the
    ''' sum. Example: Ag 1.5, Ug 1.1, Af 0.5, Uf 1.6, Lg 5, Ul 0.06, Ap 0 gives 2.75 / 2.0 = 1.375.
    ''' </summary>
    Public Function CalcUw(Ug As Single, struCF As StrutturaCFInput) As Single

        Dim Atot As Single = struCF.Ag + struCF.Af + struCF.Ap
        Dim coeffT As Single
        Dim ris As Single = struCF.Ag * struCF.Ug + struCF.Af * struCF.Uf + struCF.Lg * struCF.Ul + struCF.Ap * struCF.Up

        ' A zero total area leaves coeffT at 0, and a zero or negative result returns 0 instead of
        ' dividing or reporting a negative value.
        If Atot > 0 Then
            coeffT = ris / Atot
        End If
        ris = 0
        If coeffT > 0 Then
            ris = CSng(Math.Round(coeffT, 3))
        End If

        ' struCF is a structure passed by value, so this assignment changes only the local copy;
        ' the caller gets the value through the return.
        struCF.Uw = ris
        Return struCF.Uw

    End Function

    ''' <summary>
    ''' Combines two windows in series. Each 1/K already includes both surface resistances, so one
    ''' rsi and one rse are removed and the resistance of the air gap between frames is added.
    ''' Example: K1 = K2 = 2, rsi 0.13, rse 0.04, gap 0.17 gives 0.5 − 0.13 + 0.17 − 0.04 + 0.5 =
    ''' 1.0, so the result is 1.0.
    ''' </summary>
    Public Function CalcoloUwDoppiaFinestra(rsi As Single, rse As Single, Kappa1 As Single, kappa2 As Single, distTelai As Single) As Single
        Dim U1 As Single

        Dim result As Single
        Dim distanza(0) As Single
        Dim emiss(1) As Single
        Dim tipoGas(0) As CalcRs.TipoGas
        Dim r1 As Single

        distanza(0) = distTelai
        ' Both gap faces use emissivity 0.837 with air in a vertical cavity, so only distTelai
        ' varies the gap resistance.
        emiss(0) = 0.837
        emiss(1) = 0.837
        tipoGas(0) = CalcRs.TipoGas.ARIA

        U1 = 0
        ' A zero Kappa contributes no resistance rather than causing a division by zero.
        If Kappa1 > 0 Then U1 = 1 / Kappa1
        result = U1
        result = result - rsi
        r1 = CalcRs.fCalcRs(distanza, emiss, 0, tipoGas, CalcRs.InclinazioneVetrata.VERTICALE)
        result = result + r1
        result = result - rse

        U1 = 0
        If kappa2 > 0 Then U1 = 1 / kappa2

        result = result + U1
        ' A non-positive total resistance returns 0 instead of a negative or infinite
        ' transmittance.
        If result > 0 Then
            result = 1 / result
        Else
            result = 0
        End If
        CalcoloUwDoppiaFinestra = result
    End Function

    ''' <summary>
    ''' Same series sum as CalcoloUwDoppiaFinestra, but it takes the gap emissivity from the caller
    ''' and returns 0 when both transmittances are zero.
    ''' </summary>
    Public Function CalcoloVetroAccoppiata(k1 As Single, k2 As Single, rsi As Single, rse As Single, dist As Single, emiss As Single) As Single
        Dim U1 As Single
        Dim U2 As Single
        Dim result As Single
        Dim distanza(0) As Single
        Dim ris As Single
        Dim em() As Single = {0, 0}
        Dim tipoGas(0) As CalcRs.TipoGas


        If k1 = 0 And k2 = 0 Then
            result = 0
        Else
            U1 = 0
            U2 = 0
            ' A non-zero Single is True here, so only non-zero values are inverted; a zero k adds
            ' no resistance.
            If k1 Then U1 = 1 / k1
            If k2 Then U2 = 1 / k2
            result = U1
            result = result - rsi
            distanza(0) = dist
            ' An emissivity of 0 is taken as unset and replaced by 0.837 on both faces.
            If emiss = 0 Then emiss = 0.837
            em(0) = emiss
            em(1) = emiss
            tipoGas(0) = CalcRs.TipoGas.ARIA
            ris = CalcRs.fCalcRs(distanza, em, 0, tipoGas, CalcRs.InclinazioneVetrata.VERTICALE)
            result = result + ris
            result = result - rse
            result = result + U2
            ' Any non-zero total, including a negative one, is inverted; a zero total is returned
            ' as 0.
            If result Then result = 1 / result
            CalcoloVetroAccoppiata = result
        End If
    End Function

    ''' <summary>
    ''' Evaluates a typed arithmetic expression with clsParse. An empty formula returns 0 without
    ''' parsing, and a parse exception shows a message and returns 0.
    ''' </summary>
    Public Function CalcoloFormula(formula As String) As Double

        Dim myParser As clsParse = New clsParse()
        If formula <> "" Then
            ' Both "." and "," are replaced by separatoreDecimale, so "1.5*2" and "1,5*2" parse
            ' the same way under any locale setting.
            formula = Replace(formula, ".", separatoreDecimale, , , CompareMethod.Text)
            formula = Replace(formula, ",", separatoreDecimale, , , CompareMethod.Text)
            Try
                CalcoloFormula = myParser.ParseExpression(formula)
            Catch
                ucMsg.NuovoMessaggio(1, "La formula inserita non è valida!")
                CalcoloFormula = 0
            End Try


        End If
    End Function
End Module
