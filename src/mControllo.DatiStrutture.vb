' Loads per-structure thermal data from the project archives and declares the records that carry
' it: thermal bridges, ground-floor inputs, CTA entries and window results. Most loaders follow
' the same path. VerificaCodiceEsistente finds the structure node by id in the archive named by a
' section label. The loader then checks the component code and, for some, the giacitura
' (placement) flags before copying U-values, surfaces and descriptions into ByRef outputs. A False
' result leaves the outputs only partly written. Option Compare Text makes every string comparison
' here case-insensitive, including archive labels, orientation texts and code prefixes.
Option Compare Text
Imports Chilkat
Imports IXDEZA.mCalcolo
Imports IXDEZA.mDML90
Imports IXDEZA.mFunctionXml
Partial Module mControllo

    ''' <summary>
    ''' In this file only Descrizione, origineDati, Categoria and trasmittanza are filled, by
    ''' CaricaDatiStrutturaPT.
    ''' </summary>
    Public Structure PontiTermici
        Dim OrigineDatiStruttura As Integer
        Dim codiceStruttura As String
        Dim Descrizione As String
        Dim lunghezza As Single
        ''' <summary>
        ''' Stored zero-based: the archive's Origine_Dei_Dati code minus one.
        ''' </summary>
        Dim origineDati As Integer
        ''' <summary>
        ''' Stored zero-based like origineDati, except that -1 is turned into 8 by
        ''' CaricaDatiStrutturaPT.
        ''' </summary>
        Dim Categoria As Integer
        Dim archetipo As String
        Dim tipopt As String
        Dim codiceParete As Integer
        Dim spessoreParete As Single
        Dim CondEq As Single
        Dim angolo As Single
        Dim trasmParete As Single
        Dim codicepilastro As Integer
        Dim trasmPilastro As Single
        Dim spessoreMagg As Boolean
        Dim LarghezzaPilastro As Single
        Dim TipoDimensioni As Integer
        Dim Uad As Single
        ''' <summary>
        ''' Rounded to three decimals when loaded, e.g. 0.41237 becomes 0.412.
        ''' </summary>
        Dim trasmittanza As Single

        Dim PTCondiviso As Boolean
        Dim TrasmittanzaEffettiva As Single
    End Structure
    Public Structure StrutturaPavInput
        Dim Area As Single
        Dim perimetro As Single
        Dim perimetroVE As Single
        Dim ctOr As Single
        Dim ctVe As Single
        Dim W As Double
        Dim rsi As Single
        Dim rse As Single
        Dim ResP As Single
        Dim IsoOR As Boolean
        Dim lisOR As Single
        Dim disOR As Single
        Dim dOR As Single
        Dim IsoVE As Boolean
        Dim lisVE As Single
        Dim disVE As Single
        Dim dVE As Single
        Dim PsiPt As Single
        Dim rsiTerr As Single
        Dim rseTerr As Single
        Dim ResPTerr As Single
        Dim ResW As Single
        Dim h As Single
        Dim n As Single
        Dim e As Single
        Dim fattV As Single
        Dim ResPAer As Single
        Dim zAer As Single
        Dim z As Single
        Dim rsiVE As Single
        Dim rseVE As Single

    End Structure

    Public Structure cta
        Dim codice As String
        Dim descrizione As String
        Dim fo As String
        Dim xrisc As Boolean
        Dim xraff As Boolean
    End Structure
    Public Structure RisultatiCF
        Dim KVetro1 As Single
        Dim KVetro2 As Single
        Dim Ktelaio As Single
        Dim Kw1 As Single
        Dim Kw2 As Single
        Dim Kws As Single
        Dim resistenza As Single
    End Structure

    ''' <summary>
    ''' Adds the heating and cooling surfaces of every element in every Ambiente of xnz that belongs
    ''' to the current structure onto suH and suC, so callers must reset those totals first. An
    ''' element matches when its guid equals guidcorrente or, failing that, when its
    ''' Codice_Struttura equals codicecorrente. Each matched element is removed from xnz, so a later
    ''' call on the same tree never counts it twice. Example: two Esterno elements with code X
    ''' holding 10/4 and 5/2 add 15 to suH and 6 to suC.
    ''' </summary>
    Private Function SommaSuperficiXCta(tipo As String, guidcorrente As String, _
                                        codicecorrente As String, ByRef xnz As Xml, _
                                        ByRef suH As Single, ByRef suC As Single) As Single
        Dim val As Single
        Dim valC As Single

        Dim xval As Xml

        Dim xm As Xml = xnz.FindChild("Ambienti|Ambiente")
        Do Until xm Is Nothing
            Dim xm1 As Xml = xm.FindChild("Elementi|" + tipo + "|Elemento")
            Do Until xm1 Is Nothing
                val = 0
                valC = 0

                xval = xm1.FindChild("Valore")
                ' The next sibling is taken before any removal, because a node detached from the
                ' tree no longer links to the rest of the list.
                Dim xnext As Xml = xm1.NextSibling()
                If xm1.GetAttrValue("guid") = guidcorrente Then
                    val = LoadNum(xval.FindChild("Riscaldamento").Content)
                    valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                    ' Consuming the element here is what keeps a later call from counting the same
                    ' surface twice.
                    xm1.RemoveFromTree()
                ElseIf xm1.FindChild("Codice_Struttura").Content = codicecorrente Then
                    val = LoadNum(xval.FindChild("Riscaldamento").Content)
                    valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                    xm1.RemoveFromTree()
                End If

                ' Elements that do not match leave val and valC at zero, so adding them
                ' unconditionally changes nothing.
                suH += val
                suC += valC

                xm1 = xnext
            Loop

            ' External totals also take in the elements filed under Serra_Solare in the same
            ' Ambiente, matched by the same guid-then-code rule.
            If tipo = "Esterno" Then
                xm1 = xm.FindChild("Elementi|Serra_Solare|Elemento")
                Do Until xm1 Is Nothing
                    val = 0
                    valC = 0

                    xval = xm1.FindChild("Valore")
                    Dim xnext As Xml = xm1.NextSibling()

                    If xm1.GetAttrValue("guid") = guidcorrente Then
                        val = LoadNum(xval.FindChild("Riscaldamento").Content)
                        valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                        xm1.RemoveFromTree()
                    ElseIf xm1.FindChild("Codice_Struttura").Content = codicecorrente Then
                        val = LoadNum(xval.FindChild("Riscaldamento").Content)
                        valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                        xm1.RemoveFromTree()
                    End If

                    suH += val
                    suC += valC

                    xm1 = xnext
                Loop
            End If
            ' Non-climatised totals also take in the elements filed under Climatizzato, with the
            ' same matching and removal.
            If tipo = "Non_Climatizzato" Then
                xm1 = xm.FindChild("Elementi|Climatizzato|Elemento")
                Do Until xm1 Is Nothing
                    val = 0
                    valC = 0

                    xval = xm1.FindChild("Valore")
                    Dim xnext As Xml = xm1.NextSibling()

                    If xm1.GetAttrValue("guid") = guidcorrente Then
                        val = LoadNum(xval.FindChild("Riscaldamento").Content)
                        valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                        xm1.RemoveFromTree()
                    ElseIf xm1.FindChild("Codice_Struttura").Content = codicecorrente Then
                        val = LoadNum(xval.FindChild("Riscaldamento").Content)
                        valC = LoadNum(xval.FindChild("Raffrescamento").Content)
                        xm1.RemoveFromTree()
                    End If

                    suH += val
                    suC += valC

                    xm1 = xnext
                Loop
            End If

            ' The Ambiente itself is never removed, so moving on with NextSibling is safe.
            xm = xm.NextSibling()
        Loop

    End Function

    ''' <summary>
    ''' Reads the description and specific thermal capacity of one archive structure from the
    ''' section named by tipo. If the id is absent, every output keeps its incoming value. For
    ''' floors superficie is forced to 1 and the plain capacity value is read. Every other structure
    ''' reads the Internal sub-value and leaves superficie untouched.
    ''' </summary>
    Private Sub RecuperaCTAdaStruttura(codiceS As String, tipo As String, ByRef descrizione As String, ByRef CapacitaTermica As Single, ByRef superficie As Single)

        Dim x As Xml = xmlStrutturePRJ.FindChild(tipo)
        Dim xn As Xml
        Dim codice As Integer

        ' The id is upper-cased before the lookup, so the archive ids are expected in upper case.
        xn = x.SearchForAttribute(x, "Struttura", "id", UCase(codiceS))
        If Not xn Is Nothing Then
            codice = Math.Round(LoadNum(xn.FindChild("Tipo_Di_Componente|Codice").Content))
            descrizione = xn.FindChild("Descrizione").Content

            ' The floor test reuses the id as stored in the node, and IsStrutturaPavimento looks
            ' it up again in the Pavimenti archive.
            If IsStrutturaPavimento(xn.GetAttrValue("id")) Then
                superficie = 1
                CapacitaTermica = LoadNum(xn.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica").Content)
            Else
                CapacitaTermica = LoadNum(xn.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica|Internal").Content)
            End If

        End If

    End Sub



    ''' <summary>
    ''' Returns True only when the opaque structure exists and its placement fits the exposure text
    ''' espo. In that case the U-value, solar absorption factor and user-archive description are
    ''' filled. The giacitura output is written whenever the structure exists, even when the result
    ''' is False.
    ''' </summary>
    Public Function CaricaDatiStrutturaOP(idStruttura As String, ByRef TrasmittanzaTermica As Single, ByRef fattoreAssorbimento As Single, ByRef Descrizione As String, ByRef giacitura As Integer, ByRef espo As String) As Boolean
        Dim xNodeStruttura As Xml
        Dim tipoC As Integer
        Dim princ As Boolean
        If VerificaCodiceEsistente(UCase(idStruttura), xNodeStruttura, "Opachi") = True Then
            tipoC = Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content))

            ' The giacitura code is read as a set of flags tested by isGiacitura against the flag
            ' chosen from espo.
            giacitura = getCodiceGiacitura(idStruttura, "Opachi")

            ' The two horizontal labels select the roof (SE) or floor (PE) flag. Any other text,
            ' including an empty one, requires the external flag.
            If espo = "Orizzontale (copertura)" Then
                princ = isGiacitura(TipoGiacitura.GIACITURA_SE, giacitura)
            ElseIf espo = "Orizzontale (pavimento)" Then
                princ = isGiacitura(TipoGiacitura.GIACITURA_PE, giacitura)
            Else
                princ = isGiacitura(TipoGiacitura.GIACITURA_ESTERNA, giacitura)
            End If

            ' A structure whose placement does not fit keeps the caller's U-value, absorption and
            ' description and returns False.
            If princ = True Then
                TrasmittanzaTermica = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content)

                fattoreAssorbimento = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Fattore_assorbimento_solare").Content)
                Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Same placement check as CaricaDatiStrutturaOP but on the Trasparenti archive, filling only
    ''' the description. xNodeStruttura is passed straight on to VerificaCodiceEsistente, so the
    ''' caller receives whatever node that lookup sets.
    ''' </summary>
    Public Function CaricaDatiStrutturaTR(idStruttura As String, ByRef xNodeStruttura As Xml, ByRef Descrizione As String, ByRef espo As String) As Boolean
        Dim princ As Boolean
        Dim giacitura As Integer

        If VerificaCodiceEsistente(UCase(idStruttura), xNodeStruttura, "Trasparenti") = True Then


            giacitura = getCodiceGiacitura(idStruttura, "Trasparenti")

            If espo = "Orizzontale (copertura)" Then
                princ = isGiacitura(TipoGiacitura.GIACITURA_SE, giacitura)
            ElseIf espo = "Orizzontale (pavimento)" Then
                princ = isGiacitura(TipoGiacitura.GIACITURA_PE, giacitura)
            Else
                princ = isGiacitura(TipoGiacitura.GIACITURA_ESTERNA, giacitura)
            End If

            ' Without a matching flag the function ends without a Return and yields False.
            If princ = True Then

                Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads a thermal bridge into DatiPT. The return value is inverted: True means the id was not
    ''' found or its component code is not 3, and False means DatiPT was filled.
    ''' </summary>
    Public Function CaricaDatiStrutturaPT(idStruttura As String, ByRef DatiPT As PontiTermici, ByRef xNodeStruttura As Xml) As Boolean
        Dim tipoC As Integer
        Dim nonTrovato As Boolean
        nonTrovato = True
        ' Unlike the other loaders, the id is passed without UCase, so its case must already match
        ' the archive.
        If VerificaCodiceEsistente(idStruttura, xNodeStruttura, "Ponti_Termici") = True Then
            Dim xtmp As Xml = xNodeStruttura.FindChild("Dati_Componente")
            tipoC = Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content))
            If tipoC = 3 Then 'PONTE TERMICO
                DatiPT.Descrizione = xNodeStruttura.FindChild("Descrizione").Content
                ' Example: an Origine_Dei_Dati code of 2 is stored as 1.
                DatiPT.origineDati = Math.Round(LoadNum(xtmp.FindChild("Origine_Dei_Dati|Codice").Content) - 1)
                ' When the Categoria node is absent the caller's previous Categoria value is kept.
                ' For a fresh structure that value is 0.
                If Not xtmp.FindChild("Categoria") Is Nothing Then DatiPT.Categoria = Math.Round(LoadNum(xtmp.FindChild("Categoria|Codice").Content) - 1)
                ' An archive Categoria code of 0, or a caller value already at -1, ends up as
                ' category 8.
                If DatiPT.Categoria = -1 Then DatiPT.Categoria = 8
                DatiPT.trasmittanza = Math.Round(LoadNum(xtmp.FindChild("Trasmittanza_Termica").Content), 3)
                nonTrovato = False
            End If
        End If
        ' The caller must read True as failure.
        Return nonTrovato
    End Function

    ''' <summary>
    ''' Copies the Abaco block of the new thermal-bridge node xnNew into xn2 as freshly appended
    ''' children, so calling it twice on the same xn2 duplicates them. The Spessore,
    ''' Conduttivita_equivalente and every Trasmittanza_Termica value pass through ReplaceComma.
    ''' Codes, descriptions, Larghezza_Pilastro, Isolante_Maggiore, Trasmittanza_Adimensionale and
    ''' Valore are copied as they are. Every source node is assumed present; FindChild of a missing
    ''' child yields nothing to read.
    ''' </summary>
    Public Sub AllineaXMLPTCened(xn2 As Xml, xnNew As Xml)
        Dim xn As Xml = xnNew.FindChild("Dati_Componente|Abaco")
        Dim xmlArchetipo As Xml = xn.FindChild("Archetipo")
        Dim xmlTipoPT As Xml = xn.FindChild("Tipo_Di_Ponte_Termico")
        Dim xmlComponenteRif As Xml = xn.FindChild("Componente_Riferimento")
        Dim xmlComponenteDis As Xml = xn.FindChild("Componente_Discontinuità")
        Dim xmlTipoDimensioni As Xml = xn.FindChild("Dimensioni_Ponte_Termico")
        ' Children are written in a fixed order: Archetipo, Tipo_Di_Ponte_Termico,
        ' Componente_Riferimento, Componente_Discontinuità, Dimensioni_Ponte_Termico,
        ' Trasmittanza_Adimensionale, Valore.
        Dim xn3 As Xml = xn2.NewChild("Archetipo", "")
        xn3.NewChild("Codice", xmlArchetipo.FindChild("Codice").Content)
        xn3.NewChild("Descrizione", xmlArchetipo.FindChild("Descrizione").Content)
        xn3 = xn2.NewChild("Tipo_Di_Ponte_Termico", "")
        xn3.NewChild("Codice", xmlTipoPT.FindChild("Codice").Content)
        xn3.NewChild("Descrizione", xmlTipoPT.FindChild("Descrizione").Content)
        xn3.NewChild("Dettaglio", xmlTipoPT.FindChild("Dettaglio").Content)
        xn3 = xn2.NewChild("Componente_Riferimento", "")
        xn3.NewChild("Codice", xmlComponenteRif.FindChild("Codice").Content)
        xn3.NewChild("Spessore", ReplaceComma(xmlComponenteRif.FindChild("Spessore").Content))
        xn3.NewChild("Conduttivita_equivalente", ReplaceComma(xmlComponenteRif.FindChild("Conduttivita_equivalente").Content))
        xn3.NewChild("Trasmittanza_Termica", ReplaceComma(xmlComponenteRif.FindChild("Trasmittanza_Termica").Content))

        ' Angolo is copied only for bridge types whose code begins with COM or DIS, in either
        ' case.
        If Left(xmlTipoPT.FindChild("Codice").Content, 3) = "COM" Or Left(xmlTipoPT.FindChild("Codice").Content, 3) = "DIS" Then
            xn3.NewChild("Angolo", ReplaceComma(xmlComponenteRif.FindChild("Angolo").Content))
        End If
        xn3 = xn2.NewChild("Componente_Discontinuità", "")
        xn3.NewChild("Codice", xmlComponenteDis.FindChild("Codice").Content)
        xn3.NewChild("Trasmittanza_Termica", ReplaceComma(xmlComponenteDis.FindChild("Trasmittanza_Termica").Content))

        ' Pillar width is copied only for type codes beginning with PIL or PIN.
        If Left(xmlTipoPT.FindChild("Codice").Content, 3) = "PIL" Or Left(xmlTipoPT.FindChild("Codice").Content, 3) = "PIN" Then
            xn3.NewChild("Larghezza_Pilastro", xmlComponenteDis.FindChild("Larghezza_Pilastro").Content)
        End If

        ' This test reads the first three letters of the type's Descrizione, not its Codice.
        If Left(xmlTipoPT.FindChild("Descrizione").Content, 3) = "SER" Then
            xn3.NewChild("Isolante_Maggiore", xmlComponenteDis.FindChild("Isolante_Maggiore").Content)
        End If
        xn3 = xn2.NewChild("Dimensioni_Ponte_Termico", "")
        xn3.NewChild("Codice", xn.FindChild("Dimensioni_Ponte_Termico|Codice").Content)
        xn3.NewChild("Descrizione", xn.FindChild("Dimensioni_Ponte_Termico|Descrizione").Content)
        ' Both values are copied verbatim, with no comma replacement.
        xn2.NewChild("Trasmittanza_Adimensionale", xn.FindChild("Trasmittanza_Adimensionale").Content)
        xn2.NewChild("Valore", xn.FindChild("Valore").Content)

    End Sub

    ''' <summary>
    ''' Looks among the Zone children of the Edificio whose guid attribute is 1000 in pXmlProgetto
    ''' for a zone flagged as Serra_Solare with the given description. Returns True when no such
    ''' zone exists and False when one does. It also returns False when the Edificio has no Zone
    ''' node.
    ''' </summary>
    Public Function CercaSerreSolari(ByVal descrizioneSS As String) As Boolean
        Dim xn, xm As Xml
        Dim i As Integer
        Dim trovato As Boolean
        xm = pXmlProgetto.SearchForAttribute(pXmlProgetto, "Edificio", "guid", "1000").FindChild("Zone")
        If Not xm Is Nothing Then

            For i = 0 To xm.NumChildren - 1
                xn = xm.GetChild(i)
                ' Both the flag text and the description are compared case-insensitively. A zone
                ' with the description but without the flag does not count.
                If xn.FindChild("Dati_Generali|Serra_Solare").Content = "True" AndAlso xn.FindChild("Descrizione").Content = descrizioneSS Then
                    trovato = True
                    Exit For
                End If
            Next
            ' The negation makes True mean the description is still free.
            Return Not trovato
        End If
    End Function


    ''' <summary>
    ''' Fills U-value, dispersing surface, Hg and user-archive description from the Pavimenti
    ''' archive. It returns False, leaving outputs untouched, when the upper-cased id is absent.
    ''' </summary>
    Public Function CaricaDatiStrutturaPAV(idStruttura As String, ByRef TrasmittanzaTermica As Single,
                                           ByRef superficie As Single, ByRef Hg As Single,
                                           ByRef Descrizione As String) As Boolean
        Dim xNodeStruttura As Xml
        If VerificaCodiceEsistente(UCase(idStruttura), xNodeStruttura, "Pavimenti") = True Then
            TrasmittanzaTermica = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content)
            superficie = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Superficie_Disperdente").Content)
            Hg = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Hg").Content)
            Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Loads U-value and surface for a structure of any archive. The UI label in tipo is first
    ''' mapped to the archive name, and that name is written back to the caller because tipo is
    ''' ByRef. Component code 3 reads the bridge's plain Trasmittanza_Termica; the others read the
    ''' Output value. Surface depends on the code: 4 gives the dispersing surface, 2 gives the
    ''' window areas, and anything else gives 0.
    ''' </summary>
    Public Function CaricaDatiStrutturaNR(idStruttura As String, ByRef TrasmittanzaTermica As Single,
                                           ByRef superficie As Single, ByRef Descrizione As String,
                                           ByRef strTipoComponente As String,
                                           ByRef tipo As String) As Boolean
        Dim xNodeStruttura As Xml
        Dim tipoC As Integer
        Dim numtipoSER As Integer
        Dim Ag, Af, Ap As Single
        Dim ts As Integer
        ' Labels are matched case-insensitively. Any other text is used unchanged as the archive
        ' name.
        If tipo = "Opaco" Then tipo = "Opachi"
        If tipo = "Trasparente" Then tipo = "Trasparenti"
        If tipo = "Ponte termico" Then tipo = "Ponti_Termici"
        If VerificaCodiceEsistente(idStruttura, xNodeStruttura, tipo) = True Then
            tipoC = Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content))
            strTipoComponente = xNodeStruttura.FindChild("Tipo_Di_Componente|Descrizione").Content
            If tipoC = 3 Then
                TrasmittanzaTermica = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Trasmittanza_Termica").Content)
            Else
                If ts = 2 Then
                    TrasmittanzaTermica = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Trasmittanza_Termica|Valore").Content)
                Else
                    TrasmittanzaTermica = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content)
                End If
            End If
            If tipoC = 4 Then
                superficie = LoadNum(xNodeStruttura.FindChild("Dati_Componente|Output|Superficie_Disperdente").Content)
            ElseIf tipoC = 2 Then
                ' Tipo_Serramento selects which Output section holds the areas. A code other than
                ' 1, 2 or 3 leaves all three areas at zero.
                numtipoSER = xNodeStruttura.FindChild("Dati_Componente|Tipo_Serramento|Codice").Content
                Select Case numtipoSER
                    Case 1  'opaco
                        With xNodeStruttura.FindChild("Dati_Componente|Output|Serramento")
                            Ag = LoadNum(.FindChild("Ag").Content)
                            Af = LoadNum(.FindChild("Af").Content)
                            Ap = LoadNum(.FindChild("Ap").Content)
                        End With
                    Case 2  'Esterno
                        With xNodeStruttura.FindChild("Dati_Componente|Output|Serramento_Esterno")
                            Ag = LoadNum(.FindChild("Ag").Content)
                            Af = LoadNum(.FindChild("Af").Content)
                            Ap = LoadNum(.FindChild("Ap").Content)
                        End With
                    Case 3    'Interni
                        With xNodeStruttura.FindChild("Dati_Componente|Output|Serramento_Interno")
                            Ag = LoadNum(.FindChild("Ag").Content)
                            Af = LoadNum(.FindChild("Af").Content)
                            Ap = LoadNum(.FindChild("Ap").Content)
                        End With
                End Select
                ' Example: Ag 1.2, Af 0.3 and Ap 0 give a surface of 1.5.
                superficie = Ag + Af + Ap
            Else
                superficie = 0
            End If
            Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same loading as CaricaDatiStrutturaNR, but restricted to structures facing inward. Floors
    ''' (code 4) and structures whose giacitura is positive without the interior flag return False
    ''' with the outputs untouched. tipo is mapped to the archive name and written back as in
    ''' CaricaDatiStrutturaNR.
    ''' </summary>
    Public Function CaricaDatiStrutturaEA(idStruttura As String, ByRef TrasmittanzaTermica As Single,
                                           ByRef superficie As Single, ByRef Descrizione As String,
                                           ByRef strTipoComponente As String,
                                           ByRef tipo As String) As Boolean

        Dim xNodeStruttura As Xml
        Dim tipoC As Integer
        Dim numeroSerramento As Integer
        Dim AreaVetro As Single
        Dim AreaTelaio As Single
        Dim AreaPorta As Single
        Dim tipoTrasm As Integer
        Dim giacitura As Integer
        If tipo = "Opaco" Then tipo = "Opachi"
        If tipo = "Trasparente" Then tipo = "Trasparenti"
        If tipo = "Ponte termico" Then tipo = "Ponti_Termici"

        If VerificaCodiceEsistente(idStruttura, xNodeStruttura, tipo) = True Then
            tipoC = Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content))
            strTipoComponente = xNodeStruttura.FindChild("Tipo_Di_Componente|Descrizione").Content

            If Not tipoC = 4 Then

                giacitura = getCodiceGiacitura(idStruttura, tipo)

                ' A giacitura of zero or below is treated like an interior placement, so
                ' structures without a placement code are accepted.
                If giacitura <= 0 OrElse isGiacitura(TipoGiacitura.GIACITURA_INTERNA, giacitura) Then  ''giacitura interna
                    With xNodeStruttura.FindChild("Dati_Componente")

                        If tipoC = 3 Then
                            TrasmittanzaTermica = LoadNum(.FindChild("Trasmittanza_Termica").Content)
                        Else
                            If tipoTrasm = 2 Then
                                TrasmittanzaTermica = LoadNum(.FindChild("Trasmittanza_Termica|Valore").Content)
                            Else
                                TrasmittanzaTermica = LoadNum(.FindChild("Output|Trasmittanza_Termica").Content)
                            End If
                        End If
                        If tipoC = 4 Then
                            superficie = LoadNum(.FindChild("Output|Superficie_Disperdente").Content)
                        ElseIf tipoC = 2 Then
                            ' The code is selected exactly as in CaricaDatiStrutturaNR: 1, 2 and 3
                            ' choose Serramento, Serramento_Esterno and Serramento_Interno.
                            numeroSerramento = .FindChild("Tipo_Serramento|Codice").Content
                            Select Case numeroSerramento
                                Case 1  'opaco
                                    With .FindChild("Output|Serramento")
                                        AreaVetro = LoadNum(.FindChild("Ag").Content)
                                        AreaTelaio = LoadNum(.FindChild("Af").Content)
                                        AreaPorta = LoadNum(.FindChild("Ap").Content)
                                    End With
                                Case 2  'Esterno
                                    With .FindChild("Output|Serramento_Esterno")
                                        AreaVetro = LoadNum(.FindChild("Ag").Content)
                                        AreaTelaio = LoadNum(.FindChild("Af").Content)
                                        AreaPorta = LoadNum(.FindChild("Ap").Content)
                                    End With
                                Case 3    'Interni
                                    With .FindChild("Output|Serramento_Interno")
                                        AreaVetro = LoadNum(.FindChild("Ag").Content)
                                        AreaTelaio = LoadNum(.FindChild("Af").Content)
                                        AreaPorta = LoadNum(.FindChild("Ap").Content)
                                    End With
                            End Select
                            ' The surface is the sum of glass, frame and panel areas, e.g. 2 + 0.5
                            ' + 0 = 2.5.
                            superficie = AreaVetro + AreaTelaio + AreaPorta
                        Else
                            superficie = 0
                        End If


                    End With
                    ' The description always comes from the user archive, whatever archive tipo
                    ' named.
                    Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                    Return True
                End If
            End If

        End If
    End Function

    ''' <summary>
    ''' True only when the id exists in Trasparenti and its component code rounds to 2. Missing ids
    ''' and other codes fall through to False.
    ''' </summary>
    Public Function IsStrutturaSerramento(ByVal idStruttura As String) As Boolean
        Dim xNodeStruttura As Xml
        If VerificaCodiceEsistente(idStruttura, xNodeStruttura, "Trasparenti") = True Then
            If Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content)) = 2 Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Presence in the Pavimenti archive alone decides the result. The component code is not
    ''' checked, and the id is not upper-cased here.
    ''' </summary>
    Public Function IsStrutturaPavimento(ByVal idStruttura As String) As Boolean
        Dim xNodeStruttura As Xml
        If VerificaCodiceEsistente(idStruttura, xNodeStruttura, "Pavimenti") = True Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Maps a UI component label to an index and two-letter code. Opaco and Pavimento share index
    ''' 1. An unknown label yields 0 and an empty code because both are reset first.
    ''' </summary>
    Public Sub ConvertiStr_TipoComponente(TipoC As String, ByRef indice As Long, ByRef sigla As String)
        indice = 0
        sigla = ""
        ' Select Case follows Option Compare Text, so Opaco and OPACO map alike.
        Select Case TipoC
            Case "Opaco"
                indice = 1
                sigla = "OP"
            Case "Pavimento"
                indice = 1
                sigla = "PV"
            Case "Ponte termico"
                indice = 3
                sigla = "PT"
            Case "Trasparente"
                indice = 2
                sigla = "TR"
        End Select

    End Sub

    ''' <summary>
    ''' Searches the same Edificio zones as CercaSerreSolari, also requiring the Serra_Solare flag,
    ''' but returns True when a matching zone is found. It also returns False when there is no Zone
    ''' node.
    ''' </summary>
    Public Function CercaZoneNC(ByVal descrizioneZNC As String) As Boolean
        Dim xn, xm As Xml
        Dim i As Integer
        Dim trovato As Boolean
        ' The search is made through xmlProgetto but is rooted at pXmlProgetto, the tree passed as
        ' its first argument.
        xm = xmlProgetto.SearchForAttribute(pXmlProgetto, "Edificio", "guid", "1000").FindChild("Zone")
        If Not xm Is Nothing Then

            For i = 0 To xm.NumChildren - 1
                xn = xm.GetChild(i)
                If xn.FindChild("Dati_Generali|Serra_Solare").Content = "True" AndAlso xn.FindChild("Descrizione").Content = descrizioneZNC Then
                    trovato = True
                    Exit For
                End If

            Next
            ' Here True means a match exists, the opposite sense of CercaSerreSolari.
            Return trovato
        End If

    End Function
    ''' <summary>
    ''' Accepts a structure from the archive named by tipo when its component code is 1 or when the
    ''' same id is also listed in Pavimenti. Only then is the description filled and True returned.
    ''' </summary>
    Public Function CaricaDatiStrutturaCT(idStruttura As String, ByRef xNodeStruttura As Xml, ByRef Descrizione As String, ByVal tipo As String) As Boolean
        Dim tipoC As Integer

        If VerificaCodiceEsistente(UCase(idStruttura), xNodeStruttura, tipo) = True Then
            tipoC = Math.Round(LoadNum(xNodeStruttura.FindChild("Tipo_Di_Componente|Codice").Content))
            ' The Pavimenti check is made even when the code is already 1, because Or evaluates
            ' both sides.
            If tipoC = 1 Or IsStrutturaPavimento(idStruttura) Then
                Descrizione = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                Return True
            End If
        End If
    End Function
End Module
