' Checks building envelope components against regulatory limits and recomputes linear thermal
' bridge values stored in the project XML. The summer checks read the site's peak irradiance from
' DClimatici and decide whether a check is required. They then look up the limit for the
' component's orientation in xmlTabelle_DM_RequisitiMinimi, under the procedure id_Procedura.
' Thermal bridge alignment starts at AllineamentoPontiTermici, which hands each catalogue-based
' bridge to AllineaPTCened; that routine loads the reference and discontinuity components from
' xmlStrutturePRJ, picks a formula from xmlAbacoPT by the archetype's exception tag, and writes
' the rounded results back into the same nodes. Option Compare Text makes every string comparison
' and Select Case here case-insensitive, so "f", "pin" or "true" match their upper-case forms.
Option Compare Text

Partial Module mControllo

#Region "04_VerificaTermoigrometrica"
    ''' <summary>
    ''' Fills ivtiCS through UNI13788, then computes FrsiL from the component's resistance and
    ''' compares it with ivtiCS.fRsiMax. For example, resistenza 2.0 with tipocomponente 1 gives 1 -
    ''' 0.13 / 2.17 ≈ 0.940, and any other type gives 1 - 0.25 / 2.29 ≈ 0.891. The function has no
    ''' declared return type, so it returns an Object: True for types other than 1 and Nothing for
    ''' type 1.
    ''' </summary>
    Function CalcolaVerificaTermoigrometrica(ByRef resistenza As Single, ByRef iVTI As m_UNI13788.VTIin, tipocomponente As Integer, ByRef verificaCs As String, ByRef ivtiCS As m_UNI13788.VTISuperficialeOut, ByRef FrsiL As Single)

        Dim UNI13788 As New UNI13788
        ' The light-structure flag picks which routine fills ivtiCS, including the fRsiMax that
        ' the result is compared against below.
        If iVTI.blnStrutturaLeggera Then
            UNI13788.fRsiStruttureLeggere(iVTI, ivtiCS)
        Else
            UNI13788.fRsiStrutture(iVTI, ivtiCS)
        End If
        If tipocomponente = 1 Then
            ' When resistenza is zero, FrsiL keeps whatever value the caller passed in, and that
            ' value is what gets compared with fRsiMax.
            If resistenza <> 0 Then
                FrsiL = 1 - (1 / (0.04 + resistenza + 0.13)) * 0.13
            End If
        Else
            If resistenza <> 0 Then
                FrsiL = 1 - (1 / (0.04 + resistenza + 0.25)) * 0.25
            End If
        End If
        ' The comparison is strict, so an FrsiL exactly equal to fRsiMax gives "Negativa".
        If FrsiL > ivtiCS.fRsiMax Then
            verificaCs = "Positiva"
        Else
            verificaCs = "Negativa"
        End If
        If tipocomponente <> 1 Then
            Return True
        End If
        Return Nothing
    End Function

#End Region

#Region "07_Verifiche"

#Region "Capacità areica verifica"
    ''' <summary>
    ''' Decides whether the areal mass check applies and, if so, compares massa with the limit for
    ''' the given orientation. The limit comes from the Massa_Superficiale node of the current
    ''' procedure. Returns False only when climate data are missing; every other outcome is reported
    ''' through richiesta, limiteMS and verificaMs.
    ''' </summary>
    Public Function VerificaMassa(ByRef irradianza As Single, ByRef richiesta As String, giacitura As String, ByRef limiteMS As Single, ByRef verificaMs As String, massa As Single, zn As String) As Boolean

        Dim blnEsito As Boolean = True

        ' irradianza is ByRef, so the caller also receives the peak irradiance that was used.
        irradianza = DClimatici.ValoreMaxInsolazione

        ' A zero irradiance is treated as missing climate data. In that case richiesta, limiteMS
        ' and verificaMs are left as the caller passed them.
        If irradianza = 0 Then
            cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
            blnEsito = False
        Else
            'controllo sulla richiesta
            If (irradianza) > Lim_Irradianza Then
                richiesta = "Si"
            Else
                richiesta = "No"
            End If
            If zn = "F" Then
                richiesta = "No"
            End If

            'controllo sulla verifica
            Dim xn As Chilkat.Xml = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Raffrescamento")
            ' Without a Procedura node for id_Procedura, the result is "Non richiesta" even when
            ' richiesta is "Si".
            Dim xnByp As Chilkat.Xml = xn.SearchForAttribute(xn, "Procedura", "id_proc", id_Procedura)
            If xnByp Is Nothing Then
                verificaMs = "Non richiesta"
            Else
                xnByp = xnByp.FindChild("Massa_Superficiale")
                If xnByp IsNot Nothing Then
                    xnByp = xnByp.SearchForAttribute(xnByp, "Componente", "Giacitura", giacitura)
                    If xnByp IsNot Nothing Then
                        ' limiteMS is written back to the caller. In this check, a True result
                        ' from VerificaLimiti maps to "Negativa".
                        limiteMS = LoadNum(xnByp.Content)
                        If VerificaLimiti(limiteMS, massa) Then
                            verificaMs = "Negativa"
                        Else
                            verificaMs = "Positiva"
                        End If
                    Else
                        richiesta = "No"
                        verificaMs = "Non richiesta"
                    End If
                Else
                    'per le pareti trasparenti non si ha il valore di massa
                    richiesta = "No"
                End If
                ' This final override means a computed "Positiva" or "Negativa" survives only when
                ' richiesta is "Si". It also covers the branch without a Massa_Superficiale node,
                ' where verificaMs was not otherwise set.
                If richiesta = "No" Then
                    verificaMs = "Non richiesta"
                End If
            End If
        End If
        Return blnEsito

    End Function

    '<summary>
    '7.2.6.4. Sfasamento onda termica all'interno di comportamenti estivi 
    'anno = 2013
    '</summary>
    Public Function VerificaSfasamento(ByRef irradianza As Single, ByRef richiesta As String, giacitura As String, ByRef LimiteTp As Single, ByRef TrasmPer As Single, ByRef verificaTP As String, zn As String) As Boolean

        Dim blnEsito As Boolean = True

        irradianza = DClimatici.ValoreMaxInsolazione

        ' Zero irradiance means missing climate data: a message is posted and False is returned,
        ' with the ByRef outputs untouched.
        If irradianza = 0 Then
            cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
            blnEsito = False
        Else
            'controllo sulla richiesta
            If (irradianza) > Lim_Irradianza Then
                richiesta = "Si"
            Else
                richiesta = "No"
            End If
            If zn = "F" Then
                richiesta = "No"
            End If

            'controllo sulla verifica
            Dim xn As Chilkat.Xml = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Raffrescamento")
            Dim xnByp As Chilkat.Xml = xn.SearchForAttribute(xn, "Procedura", "id_proc", id_Procedura)

            If xnByp Is Nothing Then
                verificaTP = "Non richiesta"
            Else
                ' The lookup starts again from the table root. The Procedura node was already
                ' found non-Nothing just above, so this reaches the same node before descending to
                ' Trasmittanza_Periodica.
                xnByp = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Raffrescamento")
                xnByp = xnByp.SearchForAttribute(xnByp, "Procedura", "id_proc", id_Procedura)
                xnByp = xnByp.FindChild("Trasmittanza_Periodica")
                ' A missing Trasmittanza_Periodica node and a missing Componente for this
                ' orientation end the same way: richiesta becomes "No" and the result is "Non
                ' richiesta".
                If xnByp IsNot Nothing Then xnByp = xnByp.SearchForAttribute(xnByp, "Componente", "Giacitura", giacitura)
                If xnByp IsNot Nothing Then
                    LimiteTp = LoadNum(xnByp.Content)

                    If VerificaLimiti(LimiteTp, TrasmPer) Then
                        verificaTP = "Positiva"
                    Else
                        verificaTP = "Negativa"
                    End If
                Else
                    richiesta = "No"
                    verificaTP = "Non richiesta"
                End If
                ' As in VerificaMassa, the comparison result is kept only when the check is
                ' required.
                If richiesta = "No" Then
                    verificaTP = "Non richiesta"
                End If
            End If
        End If
        Return blnEsito

    End Function

#End Region

#Region "Apertura e proprietà finestre"

    'conduttivita del vetro
    Public Function ConduttivitaDaCodiceVetro(s As String, ByRef c As Single) As Boolean
        ' An empty code returns False with no message and leaves c unchanged.
        If s <> "" Then
            ' Built-in materials are searched first, and user materials only when the id is absent
            ' there. A built-in id therefore takes precedence over a user material with the same
            ' id.
            Dim xnMat As Chilkat.Xml = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", s)
            If xnMat IsNot Nothing Then
                ' Only materials of category VET are accepted, in either source. c is written only
                ' on success; for example, a found non-glass material posts a message and returns
                ' False with c unchanged.
                If xnMat.GetChildContent("Categoria") = "VET" Then
                    c = LoadNum(xnMat.GetChildContent("ConduttivitaCalcolo"))
                    Return True
                Else
                    cNuovoMessaggio(0, "Il materiale inserito non è un vetro!")
                    Return False
                End If
            Else
                xnMat = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", s)
                If xnMat IsNot Nothing Then
                    If xnMat.GetChildContent("Categoria") = "VET" Then
                        c = LoadNum(xnMat.GetChildContent("ConduttivitaCalcolo"))
                        Return True
                    Else
                        cNuovoMessaggio(0, "Il materiale inserito non è un vetro!")
                        Return False
                    End If
                Else
                    cNuovoMessaggio(0, "Inserire un codice materiale del vetro valido!")
                    Return False
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps a gas name to its index; unknown or empty names return 0, the same as "ARIA". For
    ''' example, "Argon" returns 1 and "xeno" returns 4.
    ''' </summary>
    Public Function IndiceGas(sgas As String) As Integer
        sgas = UCase(sgas)
        Select Case sgas
            Case "ARIA"
                Return 0
            Case "ARGON"
                Return 1
            Case "SF6"
                Return 2
            Case "CRIPTO"
                Return 3
            Case "XENO"
                Return 4
        End Select
        Return 0
    End Function

#End Region

#Region "Controllo congruenza relazione tra giacitura componente e limiti del DM"
    ''' <summary>
    ''' Reports whether the requirements table defines a transmittance limit for this component type
    ''' and orientation. It walks TAG_ED, then the Fabbricato node matching id_Procedura, then the
    ''' Anno node matching Id_Procedura_Trasm, then the Trasmittanza_Termica Componente entries. A
    ''' missing node at any level yields False.
    ''' </summary>
    Function VerificaCongruenzaGiacituraXlimiti(tipocomponente As String, TipoStruttura As String) As Boolean 'controllo trasmittanza

        Dim esito As Boolean = False
        Dim xnitem As Chilkat.Xml
        Dim xnitemAnno, xnTipoComp As Chilkat.Xml

        xnitem = xmlTabelle_DM_RequisitiMinimi.FindChild(TAG_ED)
        If Not xnitem Is Nothing Then
            xnitemAnno = xnitem.SearchForAttribute(xnitem, "Fabbricato", "id_proc", id_Procedura)
            If Not xnitemAnno Is Nothing Then
                xnTipoComp = xnitemAnno.SearchForAttribute(xnitemAnno, "Anno", "id", Id_Procedura_Trasm)
                If xnTipoComp IsNot Nothing Then xnTipoComp = xnTipoComp.FindChild("Trasmittanza_Termica|Componente")
                ' Scans the first Componente and all of its following siblings. It stops at the
                ' first node whose Tipo attribute equals tipocomponente and whose Giacitura
                ' attribute equals TipoStruttura.
                While Not xnTipoComp Is Nothing
                    If xnTipoComp.GetAttrValue("Tipo") = tipocomponente AndAlso xnTipoComp.GetAttrValue("Giacitura") = TipoStruttura Then
                        esito = True
                        Exit While
                    End If
                    xnTipoComp = xnTipoComp.NextSibling()
                End While
            End If
        End If

        Return esito
    End Function

#End Region

#End Region

#Region "08_PontiTermici"
    ''' <summary>
    ''' Walks every Struttura under Ponti_Termici and realigns, through AllineaPTCened, those whose
    ''' data origin code is 1. Returns True if all of them succeed, or if there are none.
    ''' </summary>
    Public Function AllineamentoPontiTermici() As Boolean
        Dim bRes As Boolean = True
        Dim xnPt As Chilkat.Xml = xmlStrutturePRJ.FindChild("Ponti_Termici|Struttura")
        While xnPt IsNot Nothing
            ' Nodes without child elements are skipped entirely, whatever their origin code.
            If xnPt.NumChildren > 0 Then 'se è un abaco: i figli sono arrivati con il deserialize
                Dim idPT As String = xnPt.GetAttrValue("id")
                Dim cod As String
                Dim tipoPt As String = xnPt.GetAttrValue("Tipo_Di_Componente")
                ' cod is a String holding the LoadNum result, so the comparison with 1 is numeric;
                ' a missing or non-numeric code does not match.
                cod = LoadNum(XMLValueFromPath(xnPt, "Dati_Componente|Origine_Dei_Dati|Codice"))
                If cod = 1 Then
                    If Not AllineaPTCened(xnPt.FindChild("Dati_Componente"), idPT) Then
                        cNuovoMessaggio(0, "Impossibile aggiornare il ponte termico " & idPT & "!")
                        bRes = False
                        ' The loop stops at the first failure. Bridges processed before it have
                        ' already been rewritten in xmlStrutturePRJ, and later ones are left
                        ' untouched.
                        Exit While
                    End If
                End If
            End If

            xnPt = xnPt.NextSibling()
        End While
        Return bRes
    End Function
#End Region

#Region "ImportaCaratteristichePT"
    ''' <summary>
    ''' Recomputes psi for one catalogue-based thermal bridge and writes the refreshed component
    ''' values and psi back into xnIn. The result defaults to True. It returns False when the Abaco
    ''' node is missing, when either referenced component is absent from xmlStrutturePRJ, or when
    ''' CampoDiValidita reports True; in each of those cases nothing is written.
    ''' </summary>
    Function AllineaPTCened(xnIn As Chilkat.Xml, codPT As String) As Boolean

        Dim xnAbaco, xnCompRif, xnCompDisc As Chilkat.Xml
        Dim lambdaEq, tamUMed, lung, linf, lambdaDisc, angi, Ucpl, larp, psi As Single
        Dim i As Integer
        Dim TipoCompMed, strCodPt, strCodCompRif, strCodCompDisc As String
        Dim CodArchetipoUNI10211 As String
        Dim xmlCalcoloPT As Chilkat.Xml

        'controllo se è presente l'abaco nella struttura
        AllineaPTCened = True
        xnAbaco = xnIn.FindChild("Abaco")
        'abaco non valido
        If xnAbaco Is Nothing Then
            Return False
        End If

        'carico il tipo di pt
        TipoCompMed = xnAbaco.FindChild("Tipo_Di_Ponte_Termico|Descrizione").Content
        strCodPt = xnAbaco.FindChild("Tipo_Di_Ponte_Termico|Codice").Content

        'carico il tipo: dal file xml di riferimento del calcolo
        CodArchetipoUNI10211 = xnAbaco.FindChild("Archetipo|Codice").Content 'B6
        ' Selects the Elemento whose id equals the bridge-type description, under the archetype's
        ' code. If none is found, the whole psi computation is skipped, psi stays 0, and 0 is
        ' written as the bridge value.
        xmlCalcoloPT = xmlAbacoPT.FindChild("Dati|" & CodArchetipoUNI10211).SearchForAttribute(Nothing, "Elemento", "id", TipoCompMed)

        'carico il componente di riferimento 
        strCodCompRif = xnAbaco.FindChild("Componente_Riferimento|Codice").Content

        ' CaricaComponente1 also checks that the component is opaque. If it is not, a message is
        ' posted and lambdaEq, linf and larp keep their zero defaults.
        If xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", strCodCompRif) Is Nothing Then
            Return False
        Else
            ' Fills lambdaEq (equivalent conductivity), linf (transmittance) and larp (thickness) by
            ' reference.
            CaricaComponente1(strCodCompRif, lambdaEq, linf, larp, codPT)
        End If


        'carico il componente discontinuità
        strCodCompDisc = xnAbaco.FindChild("Componente_Discontinuità|Codice").Content
        ' Any non-empty code counts as present. With an empty code, lambdaDisc, Ucpl and lung stay
        ' 0 and the discontinuity node is not updated.
        If strCodCompDisc > "" Then
            If xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", strCodCompDisc) Is Nothing Then
                Return False
            Else
                ' For bridges whose code starts with SER, only Ucpl is filled, from the window
                ' frame. Otherwise the opaque values are filled, and lung receives the
                ' discontinuity's thickness.
                CaricaComponente2(strCodCompDisc, strCodPt, lambdaDisc, Ucpl, lung, codPT)
            End If
        End If

        'carico le dimensioni del ponte termico
        If Not xmlCalcoloPT Is Nothing Then
            'carico la larghezza del pilastro 
            Dim lap As Single = 0
            ' lap stays 0 when no pillar width is stored; it is passed as the pillar width to the
            ' formulas and to the validity check.
            If Not xnAbaco.FindChild("Componente_Discontinuità|Larghezza_Pilastro") Is Nothing Then
                lap = LoadNum(xnAbaco.FindChild("Componente_Discontinuità|Larghezza_Pilastro").Content)
            End If

            'calcolo la psi
            Dim spmag As Boolean
            Dim Eccezione As String = xmlCalcoloPT.FindChild("Eccezione").Content
            ' The exception tag of the catalogue element chooses the formula. Any tag not listed
            ' here falls to the generic parametric formula in the final branch.
            If Eccezione = "Compluvi" OrElse Eccezione = "Displuvi" Then
                'controllo per componente con eccezione
                angi = LoadNum(xnAbaco.FindChild("Componente_Riferimento|Angolo").Content)
                ' i is read from the stored dimension system, 0 for internal and 1 for external
                ' dimensions.
                i = LoadNum(xnAbaco.FindChild("Dimensioni_Ponte_Termico|Codice").Content) - 1
                psi = CalcoloCompluviDispluvi(xmlCalcoloPT.FindChild("Eccezione").Content, linf, angi, larp, i)
            ElseIf Eccezione = "DaTelaio" OrElse Eccezione = "DaParete" OrElse Eccezione = "DaTelaioConDomanda" OrElse Eccezione = "DaTelaioConParametro" Then
                ' spmag is True only when Isolante_Maggiore reads "True", in any letter case.
                spmag = IIf(xnAbaco.FindChild("Componente_Discontinuità|Isolante_Maggiore").Content = "True", True, False)
                psi = CalcoloPTSerramenti(xmlCalcoloPT, linf, lambdaEq, Ucpl, spmag)
            ElseIf Eccezione = "sommaparam2int" Then
                i = LoadNum(xnAbaco.FindChild("Dimensioni_Ponte_Termico|Codice").Content) - 1
                ' Only this branch passes lung, which CalcolaAltroPt adds to the second
                ' internal-dimension parameter.
                psi = CalcolaAltroPt(xmlCalcoloPT, linf, Ucpl, lap, lambdaEq, i, larp, tamUMed, lung)
            Else
                i = LoadNum(xnAbaco.FindChild("Dimensioni_Ponte_Termico|Codice").Content) - 1
                ' tamUMed is filled ByRef with the Uad ratio computed inside CalcolaAltroPt, and
                ' is written back below.
                psi = CalcolaAltroPt(xmlCalcoloPT, linf, Ucpl, lap, lambdaEq, i, larp, tamUMed)
            End If

            'controllo sulla campo di validità
            If CampoDiValidita(xmlCalcoloPT, tamUMed, lap, lambdaEq, linf, larp, Ucpl, angi, codPT) Then
                Return False
            End If
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''
        'Aggiorno i valori dell'abaco all'interno del ponte termico
        ''''''''''''''''''''''''''''''''''''''''''''''

        'aggiorno il componente di riferimento
        xnCompRif = xnAbaco.FindChild("Componente_Riferimento")
        ' Thickness is rounded to 5 decimals; conductivity and transmittance are rounded to 3.
        xnCompRif.UpdateChildContent("Spessore", ReplaceComma(Math.Round(larp, 5)))
        xnCompRif.UpdateChildContent("Conduttivita_equivalente", ReplaceComma(Math.Round(lambdaEq, 3)))
        xnCompRif.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(linf, 3)))

        'aggiorno il comp. di disc.
        If strCodCompDisc > "" Then
            xnCompDisc = xnAbaco.FindChild("Componente_Discontinuità")
            xnCompDisc.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(Ucpl, 3)))
            ' The pillar width is refreshed only for bridge codes starting with PIN.
            If Left(strCodPt, 3) = "PIN" Then
                xnCompDisc.UpdateChildContent("Larghezza_Pilastro", ReplaceComma(Math.Round(lung, 5)))
            End If
        End If

        'aggiorno la trasm. adimens
        xnCompRif = xnAbaco.FindChild("Trasmittanza_Adimensionale")
        ' The dimensionless transmittance is updated only if the node already exists; it is never
        ' created here.
        If Not xnCompRif Is Nothing Then
            xnAbaco.UpdateChildContent("Trasmittanza_Adimensionale", ReplaceComma(Math.Round(tamUMed, 3)))
        End If

        'aggiorno il valore
        xnAbaco.UpdateChildContent("Valore", ReplaceComma(Math.Round(psi, 3)))

        ' A shared bridge stores half of psi; for example, psi 0.25 becomes 0.125. A missing flag,
        ' or any value other than "True", stores the full psi.
        If xnIn.FindChild("Ponte_Termico_Condiviso") Is Nothing Then
            xnIn.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(psi, 3)))
        ElseIf xnIn.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
            xnIn.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(psi / 2, 3)))
        Else
            xnIn.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(psi, 3)))
        End If

    End Function
    ''' <summary>
    ''' Fills the reference wall's conductivity, transmittance and thickness. Returns False without
    ''' touching the ByRef values when the component is missing or not opaque.
    ''' </summary>
    Public Function CaricaComponente1(codice As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, codPT As String) As Boolean
        If Not ControlloComponenteOpaco(codice, codPT) Then
            Return False
        End If
        CalcolaValoriPerParete(codice, lambda, trasmittanza, spessore, codPT)
        Return True
    End Function
    Private Function ControlloComponenteOpaco(codice As String, codPT As String) As Boolean

        Dim esito As Boolean = True
        Dim xnCompDisc As Chilkat.Xml

        xnCompDisc = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", codice)
        If xnCompDisc Is Nothing Then
            esito = False
            cNuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è valido!")
        Else
            ' Component type code 1 is required; any other code posts a "non è un opaco" message.
            If CInt(LoadNum(xnCompDisc.FindChild("Tipo_Di_Componente|Codice").Content)) <> 1 Then
                esito = False
                cNuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è un opaco!")
            End If
        End If
        Return esito
    End Function
    ''' <summary>
    ''' Derives an equivalent conductivity from the wall's layers, and takes thickness and
    ''' transmittance from its stored output. The component is looked up by id again, so it must
    ''' exist in xmlStrutturePRJ.
    ''' </summary>
    Sub CalcolaValoriPerParete(CodiceStru As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, codPT As String)
        Dim xmlStruttura, xnLayers, xnOutput As Chilkat.Xml

        xmlStruttura = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", CodiceStru)
        xnLayers = xmlStruttura.FindChild("Dati_Componente|Layers|Layer")
        Dim spessoreTot As Single = 0
        Dim tao_matSingle As Single = 0
        Dim spessmat As Single = 0
        Dim conduttivita As Single = 0
        Dim rMateriale As Single = 0

        While xnLayers IsNot Nothing

            conduttivita = LoadNum(xnLayers.FindChild("ConduttivitaCalcolo").Content)
            spessmat = LoadNum(xnLayers.FindChild("Spessore").Content)

            'il master ha valorizzato conduttanza e non conduttivita: traduco
            If conduttivita = 0 Then conduttivita = CSng(LoadNum(xnLayers.FindChild("Conduttanza").Content)) * spessmat
            ' Layers with conductivity at or below 0.06 are left out of both the resistance sum
            ' and the thickness sum.
            If conduttivita > 0.06 Then
                rMateriale += spessmat / conduttivita
                spessoreTot += spessmat
            End If
            xnLayers = xnLayers.NextSibling()
        End While

        'carico l'output
        xnOutput = xmlStruttura.FindChild("Dati_Componente|Output")
        ' spessore and trasmittanza come from the stored output, not from the layer sums. So
        ' spessore can differ from the thickness used for lambda.
        spessore = LoadNum(xnOutput.FindChild("Spessore").Content)
        trasmittanza = LoadNum(xnOutput.FindChild("Trasmittanza_Termica").Content)

        If rMateriale > 0 Then
            tao_matSingle = 1 / rMateriale
        End If
        ' lambda equals counted thickness divided by total layer resistance. For example, layers
        ' of 0.2 at 0.8 and 0.1 at 0.5 give R = 0.45 and a thickness of 0.3, so lambda ≈ 0.667.
        ' With no counted layers, lambda is 0.
        lambda = tao_matSingle * spessoreTot

    End Sub
    ''' <summary>
    ''' Dispatches on the bridge code: codes starting with SER require a transparent component and
    ''' fill only trasmittanza. All other codes require an opaque component and fill all three
    ''' values. A failed check returns False and leaves the ByRef values unchanged.
    ''' </summary>
    Public Function CaricaComponente2(codice As String, tipopt As String, ByRef lambda As Single, ByRef trasmittanza As Single, ByRef spessore As Single, ByRef codPT As String) As Boolean
        If Left(tipopt, 3) = "SER" Then
            If Not ControlloComponenteTrasparente(codice, codPT) Then
                Return False
            End If
            CalcolaValoriPerSerramento(codice, trasmittanza)
        Else
            If Not ControlloComponenteOpaco(codice, codPT) Then
                Return False
            End If
            CalcolaValoriPerParete(codice, lambda, trasmittanza, spessore, codPT)
        End If
        Return True
    End Function
    Private Function ControlloComponenteTrasparente(codice As String, codPT As String) As Boolean
        Dim esito As Boolean = True
        Dim xnCompDisc As Chilkat.Xml
        'carico il componente di riferimento
        xnCompDisc = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", codice)
        If xnCompDisc Is Nothing Then
            esito = False
            cNuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è valido!")
        Else
            ' Component type code 2 is required; any other code posts a "non è un trasparente"
            ' message.
            If CInt(LoadNum(xnCompDisc.FindChild("Tipo_Di_Componente|Codice").Content)) <> 2 Then
                esito = False
                cNuovoMessaggio(0, "Il componente " & codice & " definito nel ponte termico " & codPT & " non è un trasparente.")
            End If
        End If
        Return esito
    End Function
    Sub CalcolaValoriPerSerramento(CodiceStru As String, ByRef trasmittanza As Single)
        Dim xmlStruttura As Chilkat.Xml

        xmlStruttura = xmlStrutturePRJ.SearchForAttribute(Nothing, "Struttura", "id", CodiceStru)

        ' Window type code 2 yields a frame transmittance of 0; every other type reads Kf from the
        ' window output.
        If xmlStruttura.FindChild("Dati_Componente|Tipo_Serramento|Codice").Content = 2 Then
            trasmittanza = 0
        Else
            trasmittanza = LoadNum(xmlStruttura.FindChild("Dati_Componente|Output|Serramento|Kf").Content)
        End If


    End Sub
    ''' <summary>
    ''' Returns ±USol·Lsol·tan(alfa), rounded to 3 decimals, with alfa in degrees. For example, USol
    ''' 0.3, alfa 45 and Lsol 0.4 give 0.12. A Compluvi bridge is negative with internal dimensions
    ''' (0) and positive with external ones (1); a Displuvi bridge is the reverse. Any other
    ''' dimension code or tag returns 0.
    ''' </summary>
    Public Function CalcoloCompluviDispluvi(eccezione As String, USol As Single, alfa As Single, Lsol As Single, dimensioni As Integer) As Single
        Dim angR As Single = (alfa * pi) / 180
        Dim tcp As Double = Lsol * Math.Tan(angR)
        Dim val As Double
        Select Case eccezione
            Case "Compluvi"
                If dimensioni = 0 Then
                    val = -USol * tcp
                ElseIf dimensioni = 1 Then
                    val = USol * tcp
                End If
            Case "Displuvi"
                If dimensioni = 1 Then
                    val = -USol * tcp
                ElseIf dimensioni = 0 Then
                    val = USol * tcp
                End If
        End Select

        CalcoloCompluviDispluvi = Math.Round(val, 3)
    End Function
    ''' <summary>
    ''' Computes psi for window-to-wall junctions, using the formula named by the element's
    ''' Eccezione tag. An unknown tag, or a Nothing element, returns 0.
    ''' </summary>
    Public Function CalcoloPTSerramenti(xmlA As Chilkat.Xml, Upar As Single, lambda As Single, Utel As Single, spessoreMAg As Boolean) As Single

        Dim bul As Single
        Dim cul As Single
        Dim par1 As Single
        Dim par2 As Single
        Dim par3 As Single
        Dim psi As Single
        If Not xmlA Is Nothing Then
            Select Case xmlA.FindChild("Eccezione").Content
                Case "DaTelaio"

                    If Not xmlA Is Nothing Then
                        With xmlA.FindChild("Dimensioni_Esterne")
                            par1 = LoadNum(.FindChild("Param_1").Content)
                            par2 = LoadNum(.FindChild("Param_2").Content)
                            par3 = LoadNum(.FindChild("Param_3").Content)
                        End With
                    End If
                    bul = par1 + par2 * Upar + par3 * lambda
                    If Not xmlA Is Nothing Then
                        With xmlA.FindChild("Dimensioni_Interne")
                            par1 = LoadNum(.FindChild("Param_1").Content)
                            par2 = LoadNum(.FindChild("Param_2").Content)
                            par3 = LoadNum(.FindChild("Param_3").Content)
                        End With
                    End If
                    cul = par1 + par2 * Upar + par3 * lambda

                    ' Interpolates linearly by frame transmittance: Utel 1.9 gives bul, 5.5 gives
                    ' cul, and 3.7 gives their midpoint. Values outside that range extrapolate,
                    ' because nothing is clamped.
                    psi = (Utel - 1.9) / (5.5 - 1.9) * (cul - bul) + bul
                Case "DaParete"
                    If Not xmlA Is Nothing Then
                        With xmlA.FindChild("Formula")
                            par1 = LoadNum(.FindChild("Param_1").Content)
                            par2 = LoadNum(.FindChild("Param_2").Content)
                            par3 = LoadNum(.FindChild("Param_3").Content)
                        End With
                    End If
                    psi = par1 + par2 * Upar + par3 * lambda
                Case "DaTelaioConDomanda"
                    If Not xmlA Is Nothing Then
                        With xmlA.FindChild("Dimensioni_Esterne")
                            par1 = LoadNum(.FindChild("Param_1").Content)
                            par2 = LoadNum(.FindChild("Param_2").Content)
                            par3 = LoadNum(.FindChild("Param_3").Content)
                        End With
                    End If
                    bul = par1 + par2 * Upar + par3 * lambda
                    If Not xmlA Is Nothing Then
                        With xmlA.FindChild("Dimensioni_Interne")
                            par1 = LoadNum(.FindChild("Param_1").Content)
                            par2 = LoadNum(.FindChild("Param_2").Content)
                            par3 = LoadNum(.FindChild("Param_3").Content)
                        End With
                    End If
                    ' In this variant the internal term is either the first parameter alone or
                    ' par2·lambda + par3, depending on whether the insulation is thicker.
                    If spessoreMAg Then
                        cul = par1
                    Else
                        cul = par2 * lambda + par3
                    End If
                    psi = (Utel - 1.9) / (5.5 - 1.9) * (cul - bul) + bul
                Case "DaTelaioConParametro"
                    ' A fixed value scaled by frame transmittance: Utel 1.9 gives 0.03 and 5.5
                    ' gives 0.06.
                    psi = 0.03 * ((Utel - 1.9) / (5.5 - 1.9) + 1)
            End Select

        End If
        CalcoloPTSerramenti = Math.Round(psi, 3)
    End Function
    ''' <summary>
    ''' Evaluates a catalogue formula of the form Param_1 plus two terms. Each term multiplies
    ''' ("per") or divides ("div") a parameter by a project value chosen through the Primo and
    ''' Secondo selectors. Uad, the ratio Upil/Upar, is returned ByRef. The result is rounded to 3
    ''' decimals.
    ''' </summary>
    Public Function CalcolaAltroPt(xmlA As Chilkat.Xml, Upar As Single, Upil As Single, SPIl As Single, lambda As Single, dimensioni As Integer, spessore As Single, ByRef Uad As Single, Optional SommaParam As Single = 0) As Single

        ' Uad stays 1 when Upar is not positive, or when xmlA is Nothing.
        Uad = 1
        Dim L1 As Single
        Dim L2 As Single
        Dim L3 As Single
        Dim op1 As String
        Dim op2 As String
        Dim Param2, Param3 As Single
        Dim prim, sec As String
        Dim primo As Single
        Dim secondo As Single
        Dim eccezione As String
        If Not xmlA Is Nothing Then
            eccezione = xmlA.FindChild("Eccezione").Content
            If Upar > 0 Then
                Uad = Upil / Upar
            End If
            'carico i parametri
            prim = xmlA.FindChild("Parametri|Primo").Content
            sec = xmlA.FindChild("Parametri|Secondo").Content
            ' Unrecognised selector names leave the selected value at 0, so a "per" term becomes
            ' 0. A "div" term by a zero value gives infinity or NaN in Single arithmetic.
            Select Case LCase(prim)
                Case "uad"
                    If Upar > 0 Then
                        Uad = Upil / Upar
                    End If
                    primo = Uad
                Case "lambdaeq"
                    primo = lambda
                Case "spil", "lpin"
                    primo = SPIl
                Case "lpar"
                    primo = spessore
                Case "upar"
                    primo = Upar
            End Select
            Select Case LCase(sec)
                Case "uad"
                    If Upar > 0 Then
                        Uad = Upil / Upar
                    End If
                    secondo = Uad
                Case "lambdaeq"
                    secondo = lambda
                Case "lpar"
                    secondo = spessore
                Case "spil", "lpin"
                    secondo = SPIl
                Case "upar"
                    secondo = Upar
            End Select
        End If
        'dimensioni interne
        If dimensioni = 0 Then
            If Not xmlA Is Nothing Then
                With xmlA.FindChild("Dimensioni_Interne")
                    L1 = LoadNum(.FindChild("Param_1").Content)
                    L2 = LoadNum(.FindChild("Param_2").Content)
                    L3 = LoadNum(.FindChild("Param_3").Content)
                    op1 = .FindChild("Param_2").GetAttrValue("Op")
                    op2 = .FindChild("Param_3").GetAttrValue("Op")
                    ' SommaParam is added to Param_2 only on the internal-dimension path.
                    If eccezione = "sommaparam2int" Then
                        L2 += SommaParam
                    End If

                    'calcolo  
                    Select Case op1
                        Case "per"
                            Param2 = L2 * primo
                        Case "div"
                            Param2 = L2 / primo
                    End Select
                    Select Case op2
                        Case "per"
                            Param3 = L3 * secondo
                        Case "div"
                            Param3 = L3 / secondo
                    End Select

                    ' Formula1 multiplies the two terms and ignores Param_1. For example, a
                    ' Param_2 term of 0.5 times Uad 2 gives 1.0, and a Param_3 term of 0.2 divided
                    ' by lambda 0.5 gives 0.4, so the product is 0.4 while the sum form with
                    ' Param_1 of 0.1 gives 1.5.
                    If eccezione = "Formula1" Then
                        CalcolaAltroPt = Param2 * Param3
                    Else
                        CalcolaAltroPt = L1 + Param2 + Param3
                    End If

                End With

            End If
            'dimensioni esterne
        ElseIf dimensioni = 1 Then
            If Not xmlA Is Nothing Then
                With xmlA.FindChild("Dimensioni_Esterne")
                    L1 = LoadNum(.FindChild("Param_1").Content)
                    L2 = LoadNum(.FindChild("Param_2").Content)
                    L3 = LoadNum(.FindChild("Param_3").Content)
                    op1 = .FindChild("Param_2").GetAttrValue("Op")
                    op2 = .FindChild("Param_3").GetAttrValue("Op")

                    'calcolo  
                    Select Case op1
                        Case "per"
                            Param2 = L2 * primo
                        Case "div"
                            Param2 = L2 / primo
                    End Select
                    Select Case op2
                        Case "per"
                            Param3 = L3 * secondo
                        Case "div"
                            Param3 = L3 / secondo
                    End Select

                    ' The external path always sums; Formula1 and sommaparam2int have no effect
                    ' here.
                    CalcolaAltroPt = L1 + Param2 + Param3

                End With

            End If
        End If
        CalcolaAltroPt = Math.Round(CalcolaAltroPt, 3)
    End Function

#End Region

End Module
