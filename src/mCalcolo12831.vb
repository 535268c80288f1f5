' Computes the design winter heat load of each heated room, zone and building following UNI EN
' 12831, and writes the results into a fresh XML document held in xml12831. Calcolo12831 must run
' first: it reads the climate data from xmlProgetto, fills the module fields m_Te, m_Tme, m_fg1,
' m_fg2 and m_Gw, copies climate nodes into the output, and then calls
' calcoloDispersioniZoneClimatizzate. That routine walks buildings, zones, rooms and elements. It
' sums per-element transmission losses QT, adds the ventilation loss QV from getPortataAriaLocale
' and the reheat loss QRH from getPotenzaDiRipresa, and writes totals at room, zone and building
' level. etaRecuperatore is module state that the walker sets per zone and getPortataAriaLocale
' reads, so the flow calculation depends on being called inside that loop. Option Compare Text
' makes every string comparison here case-insensitive, including the "True" flag checks and the
' Select Case on acronyms.
Option Compare Text

Imports Chilkat
Imports System.Math
Imports IXDEZA.common

Module mCalcolo12831

    ''' <summary>
    ''' Set once per run by Calcolo12831 from Temperatura_Progetto_Invernale. It is read by the
    ''' dispersion walk as the outdoor reference for every room's deltaTe, and as pTe for
    ''' adjacent-space temperatures.
    ''' </summary>
    Dim m_Te As Double      ' Temperatura di progetto esterna invernale            [°C]
    ''' <summary>
    ''' Set from Temperatura_Esterna_Media_Annuale. It feeds the fg2 factor of ground elements and
    ''' becomes their boundary temperature (Te) in the output.
    ''' </summary>
    Dim m_Tme As Double     ' Temperatura Esterna media annuale
    ''' <summary>
    ''' Fixed at 1.45 by Calcolo12831 and copied into g_fg1 for ground elements that are not of
    ''' component type "PT".
    ''' </summary>
    Dim m_fg1 As Double     ' Coeff. di correzione per la temperatura del sito
    ''' <summary>
    ''' Written to the output's Dati_Climatici only. Ground elements compute their own fg2 from the
    ''' room temperature instead of using this value.
    ''' </summary>
    Dim m_fg2 As Double     ' Coeff. di correzione per la temp. media annuale del sito
    ''' <summary>
    ''' Fixed at 1 and copied into g_Gw for ground elements that are not of component type "PT".
    ''' </summary>
    Dim m_Gw As Double      ' Coeff. di correzione per la bassa intermittenza
    ''' <summary>
    ''' Heat-recovery efficiency shared between the dispersion walk, which sets it per building and
    ''' then per zone, and getPortataAriaLocale, which reads it. It must hold the current zone's
    ''' value whenever the flow is computed.
    ''' </summary>
    Dim etaRecuperatore As Double   ' Rendimento del recuperatore

    ' --------------------------------------------------------------------------------------
    ' calcola il carico termico invernale in accordo alla norma UNI-EN 12831
    ' --------------------------------------------------------------------------------------
    Public Function Calcolo12831(silentmode As Boolean) As Boolean
        '
        Dim ptrDatiClimatici As Xml
        '
        ptrDatiClimatici = XMLPointerToPath(xmlProgetto, "Dati_Climatici")
        ' With no climate node, or an empty one, the function returns its default False, and
        ' xml12831 is not replaced or rebuilt.
        If (ptrDatiClimatici Is Nothing) OrElse (ptrDatiClimatici.NumChildren = 0) Then
            Exit Function
        End If
        ' crea xml inizializzato...
        xml12831 = New Xml
        ' A new document is created on every successful run, so each run starts with one
        ' Output_12831 root, and calcoloDispersioniZoneClimatizzate appends exactly one
        ' Carico_Termico_Di_Progetto to it.
        xml12831.Clear()
        xml12831.Encoding = "UTF-8"
        xml12831.Tag = "Output_12831"
        '
        ptrDatiClimatici = xml12831.NewChild("Dati_Climatici", Nothing)
        '
        Dim tmpPtr As Xml
        ' temperatura esterna invernale:
        tmpPtr = XMLPointerToPath(xmlProgetto, "Dati_Climatici|Valori|Temperatura_Progetto_Invernale")
        If tmpPtr IsNot Nothing Then
            ' Each of the three copies is optional. The Correzione_per_esposizione copy matters
            ' later, because the walk looks up the ek exposure factors in xml12831, not in
            ' xmlProgetto.
            XMLCopyTree(tmpPtr, ptrDatiClimatici)
        End If
        ' temperatura esterna media annua:
        tmpPtr = XMLPointerToPath(xmlProgetto, "Dati_Climatici|Valori|Temperatura_Esterna_Media_Annuale")
        If tmpPtr IsNot Nothing Then
            XMLCopyTree(tmpPtr, ptrDatiClimatici)
        End If
        ' correzione per esposizione
        tmpPtr = XMLPointerToPath(xmlProgetto, "Dati_Climatici|Correzione_per_esposizione")
        If tmpPtr IsNot Nothing Then
            XMLCopyTree(tmpPtr, ptrDatiClimatici)
        End If
        '
        ' dati climatici
        m_Te = LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Valori|Temperatura_Progetto_Invernale"))
        m_Tme = LoadNum(XMLValueFromPath(xmlProgetto, "Dati_Climatici|Valori|Temperatura_Esterna_Media_Annuale"))
        '
        m_fg1 = 1.45    ' riferimento norma
        If m_Te <> 20.0 Then
            ' Example: with Te = -5 and Tme = 13, fg2 = Round((20 - 13) / (20 - (-5)), 2) =
            ' Round(7 / 25, 2) = 0.28.
            m_fg2 = Math.Round((20.0 - m_Tme) / (20.0 - m_Te), 2)  ' riferimento norma
        Else
            ' A design temperature of exactly 20 would make the divisor zero, so a fixed 0.4 is
            ' used instead.
            m_fg2 = 0.4
        End If
        m_Gw = 1# ' riferimento norma
        ' dati locali
        ptrDatiClimatici.NewChild("fg1", ReplaceComma(m_fg1))
        ' The values are written with ReplaceComma, as are all numbers stored in the output
        ' document.
        ptrDatiClimatici.NewChild("fg2", ReplaceComma(m_fg2))
        ptrDatiClimatici.NewChild("Gw", ReplaceComma(m_Gw))
        '
        ' costruisce xml 12831
        ' ---------------------------------------------------------------------------------
        calcoloDispersioniZoneClimatizzate()
        '
        cNuovoMessaggio(2, "Calcolo secondo 12831 eseguito!")
        ' --------------------------------------------------------------------------------------
        Calcolo12831 = True  ' ok calcolato
        '
    End Function
    ' --------------------------------------------------------------------------------------
    ' calcola le dispersioni
    ' --------------------------------------------------------------------------------------
    Private Function calcoloDispersioniZoneClimatizzate() As Boolean
        ' riferimenti locali
        Dim ptrEdificio As Xml
        Dim ptrZona As Xml
        Dim ptrAmbiente As Xml
        Dim ptrElemento As Xml
        Dim ptrTmp As Xml
        Dim ptrZonaNonClimatizzataResult As Xml
        Dim ok As Boolean
        '
        ' zona di lavoro
        Dim ptrCTP As Xml = xml12831.NewChild("Carico_Termico_Di_Progetto", Nothing)
        Dim ptrImpianto As Xml
        Dim ptrZonaResult As Xml
        Dim ptrAmbienteResult As Xml
        Dim cd As String
        Dim spx As String
        Dim sRif As String
        '
        ' elemento
        Dim g_Dim As Double
        Dim g_Tra As Double
        Dim g_fg1 As Double
        Dim g_fg2 As Double
        Dim g_Gw As Double
        Dim g_Btr As Double
        Dim g_bDouble As Double
        Dim g_Ht As Double
        Dim g_Qt As Double
        Dim teoConfine As Double    ' temperatura dell'ambiente confinante
        '------------------------------------
        Dim bAmbEsterno As Boolean
        Dim bAmbInterrato As Boolean
        '
        Dim ptrEdificioOpzioni As Xml
        ' cerca la presenza delle opzioni
        ptrEdificioOpzioni = XMLPointerToPath(xml12831, "Dati_Climatici|Correzione_per_esposizione")
        '
        ptrEdificio = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
        ' Buildings are visited as siblings starting from the first Edificio. The loop ends when
        ' NextSibling returns Nothing.
        Do While Not (ptrEdificio Is Nothing)
            cd = ptrEdificio.GetAttrValue("guid")
            ' A building whose guid is "1000" produces no Impianto node, but the loop still
            ' advances past it.
            If (cd <> "1000") Then ' salta il bridge
                '
                etaRecuperatore = 0.0 ' se non sono prevista ventilazione meccanica
                ' The building-level recuperator value is only a starting point. The zone loop
                ' below recomputes etaRecuperatore before any room in the zone is processed.
                ptrTmp = XMLPointerToPath(ptrEdificio, "Impianto|Ventilazione|Trattamento_Aria|Recuperatore")
                If Not (ptrTmp Is Nothing) AndAlso (ptrTmp.FindChild("Presente").Content = "True") Then
                    etaRecuperatore = LoadNum(ptrTmp.FindChild("Rendimento_Recuperatore").Content)
                End If
                '
                ptrImpianto = ptrCTP.NewChild("Impianto", Nothing)
                ptrImpianto.AddAttribute("guid", ptrEdificio.GetAttrValue("guid"))
                ptrImpianto.AddAttribute("Descrizione", ptrEdificio.GetAttrValue("id"))
                Dim ptext1 As String
                Dim ti As Double
                Dim tiEdificio As Double = 0.0
                ' A missing building temperature leaves tiEdificio at 0.
                Dim ptrValore As Xml = XMLPointerToPath(ptrEdificio, "Dati_Generali|Dati_12831|Temperatura|Valore")
                If Not (ptrValore Is Nothing) Then
                    tiEdificio = LoadNum(ptrValore.Content)
                End If
                Dim teo As Double
                Dim deltaTe As Double
                Dim USI_BI As Boolean
                Dim tmpOpzione As Double

                ' USI_BI decides whether stairwell ("VA") elements facing unheated spaces are
                ' counted. It can be True only when regularPROVersion is set and the
                ' Vicini_Assenti option code equals 2.
                If Not regularPROVersion Then
                    USI_BI = False    ' funzione disattivata!
                Else
                    tmpOpzione = LoadNum(XMLValueFromPath(ptrEdificio, "Dati_Generali|Dati_12831|Opzioni_Di_Calcolo|Vicini_Assenti|Codice"))
                    USI_BI = (tmpOpzione = 2)
                End If

                ' evaluate totals
                Dim EdS_sumZonaHt As Double
                Dim EdS_sumZonaQV As Double
                Dim EdS_sumZonaQRH As Double
                Dim EdS_sumZonaQHL As Double

                ' These building totals are declared inside the loop without an initializer.
                ' VB.NET keeps such locals across iterations, so the explicit reset keeps one
                ' building's totals from carrying into the next.
                EdS_sumZonaHt = 0.0
                EdS_sumZonaQV = 0.0
                EdS_sumZonaQRH = 0.0
                EdS_sumZonaQHL = 0.0

                ' --------------------------------------------------------------------------------------
                ' scorre zone
                ' --------------------------------------------------------------------------------------
                ptrZona = XMLPointerToPath(ptrEdificio, "Zone|Zona")
                ' Zones are processed in document order. Each gets a Zona result node carrying its
                ' guid and id.
                Do While Not (ptrZona Is Nothing)
                    '
                    ptrZonaResult = ptrImpianto.NewChild("Zona", Nothing)
                    ptrZonaResult.AddAttribute("guid", ptrZona.GetAttrValue("guid"))
                    ptrZonaResult.AddAttribute("Descrizione", ptrZona.GetAttrValue("id"))
                    ' se la temperatura e' differente per la zona comincia con quello, poi sovrascrivi con l'ambiente
                    ' questo serve per ereditare il parametro dalla Zona
                    '
                    ptrTmp = XMLPointerToPath(ptrZona, "Impianto|Ventilazione|Trattamento_Aria|Recuperatore")
                    ' Precedence for the recuperator: if the zone has a Recuperatore node, only
                    ' that node counts, and a zone node with Presente not "True" gives 0 even if
                    ' the building has one. The building node is consulted only when the zone has
                    ' none.
                    etaRecuperatore = 0.0 ' se non sono prevista ventilazione meccanica
                    If Not (ptrTmp Is Nothing) Then
                        If (ptrTmp.FindChild("Presente").Content = "True") Then
                            etaRecuperatore = LoadNum(ptrTmp.FindChild("Rendimento_Recuperatore").Content)
                        End If
                    Else
                        ptrTmp = XMLPointerToPath(ptrEdificio, "Impianto|Ventilazione|Trattamento_Aria|Recuperatore")
                        If Not (ptrTmp Is Nothing) AndAlso (ptrTmp.FindChild("Presente").Content = "True") Then
                            etaRecuperatore = LoadNum(ptrTmp.FindChild("Rendimento_Recuperatore").Content)
                        End If
                    End If
                    '
                    ' each zone starts again from the building temperature
                    tiEdificio = LoadNum(XMLValueFromPath(ptrEdificio, "Dati_Generali|Dati_12831|Temperatura|Valore"))
                    ' tiEdificio is re-read from the building at the start of each zone, so one
                    ' zone's custom temperature does not leak into the next. The zone value
                    ' replaces it only when the zone's Dati_Personalizzati is "True" and a Valore
                    ' node exists.
                    spx = XMLValueFromPath(ptrZona, "Dati_Generali|Dati_Personalizzati")
                    '
                    If spx = "True" Then
                        ptrValore = XMLPointerToPath(ptrZona, "Dati_Generali|Dati_12831|Temperatura|Valore")
                        If Not (ptrValore Is Nothing) Then
                            tiEdificio = LoadNum(ptrValore.Content)
                        End If
                    End If
                    '
                    ' evaluate totals
                    Dim EdZ_sumAmbienteQT As Double
                    Dim EdZ_sumAmbienteQV As Double
                    Dim EdZ_sumAmbienteQRH As Double
                    Dim EdZ_sumAmbienteQHL As Double

                    ' The zone sums are reset per zone for the same loop-local reason as the
                    ' building sums.
                    EdZ_sumAmbienteQT = 0.0
                    EdZ_sumAmbienteQV = 0.0
                    EdZ_sumAmbienteQRH = 0.0
                    EdZ_sumAmbienteQHL = 0.0


                    ptrAmbiente = XMLPointerToPath(ptrZona, "Ambienti|Ambiente")
                    ' Each room adds one Ambiente result node whose QT, QV, QRH and QHL children
                    ' are rolled up into the zone sums.
                    Do While Not (ptrAmbiente Is Nothing)
                        '
                        ' cerca utilizzazione e temperature
                        '
                        ' temperatura ambiente:
                        ti = 0.0
                        ' A room flagged custom takes its own temperature, and stays at 0 if its
                        ' Valore node is missing. Otherwise it inherits tiEdificio, which by now
                        ' holds the zone value or the building value.
                        spx = XMLValueFromPath(ptrAmbiente, "Dati_Generali|Dati_Personalizzati")
                        If spx = "True" Then
                            ptrValore = XMLPointerToPath(ptrAmbiente, "Dati_Generali|Dati_12831|Temperatura|Valore")
                            If Not (ptrValore Is Nothing) Then
                                ti = LoadNum(ptrValore.Content)
                            End If
                        Else
                            ti = tiEdificio
                        End If
                        '
                        ' temperatura esterna
                        teo = m_Te
                        ' Example: ti = 20 and Te = -5 give deltaTe = 25. This drives QT for the
                        ' D, G, U and SS elements and also QV.
                        deltaTe = ti - teo
                        '
                        ptrAmbienteResult = ptrZonaResult.NewChild("Ambiente", Nothing)
                        ptrAmbienteResult.AddAttribute("guid", ptrAmbiente.GetAttrValue("guid"))
                        ptrAmbienteResult.AddAttribute("Descrizione", ptrAmbiente.GetAttrValue("id"))
                        '
                        Dim EdA_Ht As Double
                        Dim EdA_QV As Double
                        Dim EdA_QRH As Double
                        Dim EdA_QHL As Double
                        ' The room accumulators are reset per room, because VB.NET loop-body
                        ' locals otherwise keep their previous values.
                        EdA_Ht = 0.0
                        EdA_QV = 0.0
                        EdA_QRH = 0.0
                        EdA_QHL = 0.0
                        ' sommatoria della dispersione dei componenti direzionati verso SUE/SUI:
                        ' ------------------------------------------------------------------------------------------------------
                        Dim spxElemento() As String = {"Esterno", "Terreno", "Non_Climatizzato", "Climatizzato", "Serra_Solare"}
                        '
                        For Each s As String In spxElemento
                            ' The five element categories are read in this fixed order, one
                            ' Elementi child list each. The category name itself is not used in
                            ' the calculation; only each element's own acronyms decide its
                            ' treatment.
                            ptrElemento = XMLPointerToPath(ptrAmbiente, "Elementi|" & s & "|Elemento")
                            ' Every element advances to its sibling at the loop end, whether it
                            ' was used, skipped, or not active in heating.
                            Do While Not (ptrElemento Is Nothing)
                                ' ptext1 is cleared so an element's description never comes from a
                                ' previous element.
                                ptext1 = Nothing
                                ' elemento attivo in riscaldamento ?
                                If ptrElemento.GetChildContent("Riscaldamento") = "True" Then
                                    ' prende direzionamento elemento
                                    cd = XMLValueFromPath(ptrElemento, "Tipo_Di_Componente|Acronimo")
                                    ' prende la direzione (D,U,SS,N, etc)
                                    spx = XMLValueFromPath(ptrElemento, "Ambiente_confinante|Acronimo")
                                    '
                                    ok = True ' flag di elemento da usare ok
                                    ' direzione dell'elemento:
                                    Select Case spx
                                        ' This first Select only classifies the boundary and sets
                                        ' ok. D and G are always candidates. U and SS need Livello
                                        ' "0" to be treated as exterior, and N needs Livello "0"
                                        ' to be treated as buried. Any other acronym drops the
                                        ' element.
                                        Case "D"
                                            bAmbEsterno = False
                                            bAmbInterrato = False
                                        Case "G"
                                            bAmbEsterno = False
                                            bAmbInterrato = False
                                        Case "U", "SS"
                                            ' The comparison is on the string, so a Livello
                                            ' written as "0.0" or " 0" would not count as zero.
                                            bAmbEsterno = (XMLValueFromPath(ptrElemento, "Livello") = "0")
                                            bAmbInterrato = False
                                        Case "N"
                                            bAmbInterrato = (XMLValueFromPath(ptrElemento, "Livello") = "0")
                                            bAmbEsterno = False
                                        Case Else
                                            ' Elements with an unrecognised boundary acronym get
                                            ' ok = False and are never written or summed.
                                            bAmbEsterno = False
                                            bAmbInterrato = False
                                            '
                                            ' ignora l'elemento
                                            ' --------------------------------------------------------------------
                                            ok = False
                                    End Select
                                    '
                                    ' -------------------------------------------------------------------------------------
                                    g_fg1 = 1.0 ' riferimento norma
                                    ' These four factors are reset for every element. g_Dim,
                                    ' g_Tra, g_Btr, g_Ht and g_Qt are not reset here, so they hold
                                    ' whatever the branch below assigns.
                                    g_fg2 = 1.0 ' riferimento norma
                                    g_Gw = 1.0  ' riferimento norma
                                    g_bDouble = 1.0 ' default: ricavato dalla struttura
                                    '
                                    ' cerca il tipo dell'ambiente confinante:
                                    Select Case spx
                                        ' For the "D" boundary (as this branch treats it): Ht = A
                                        ' * U * ek, with Btr fixed at 1. The boundary temperature
                                        ' reported as Te is the design outdoor temperature.
                                        Case "D"
                                            ' dispersione verso l'esterno

                                            g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                            g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))
                                            g_Btr = 1.0
                                            g_bDouble = 1.0
                                            ' recupera il valore di bdouble, se possibile...
                                            If LoadNum(XMLValueFromPath(ptrElemento, "Esposizione|Codice")) <> 0 AndAlso ptrEdificioOpzioni IsNot Nothing Then
                                                Dim i As Integer = 0
                                                sRif = XMLValueFromPath(ptrElemento, "Esposizione|Acronimo")
                                                '
                                                While (i < ptrEdificioOpzioni.NumAttributes)
                                                    If (ptrEdificioOpzioni.GetAttributeName(i) = sRif) Then
                                                        g_bDouble = LoadNum(ptrEdificioOpzioni.GetAttributeValue(i))
                                                        Exit While
                                                    End If
                                                    i += 1
                                                End While
                                            End If

                                            ' calcola la dispersione verso l'esterno:
                                            g_Ht = g_Dim * g_Tra * g_Btr * g_bDouble
                                            g_Qt = g_Ht * deltaTe

                                            ' salva qt per result:
                                            ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                            ' temperatura ambiente confine:
                                            teoConfine = teo
                                            '
                                        Case "G"
                                            ' cerca se livello=0 (direttamente a contatto con l'esterno)
                                            '
                                            If cd = "PT" Then
                                                g_fg1 = 1.0 ' riferimento norma
                                                g_fg2 = 1.0 ' riferimento norma
                                                g_Gw = 1.0  ' riferimento norma
                                                g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                                g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))
                                                g_Btr = 1.0
                                                g_Ht = g_fg1 * g_fg2 * g_Dim * g_Tra * g_Btr * g_Gw
                                                g_Qt = g_Ht * deltaTe

                                                ' salva qt per result:
                                                ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                                ' temperatura ambiente confine:
                                                teoConfine = teo
                                            Else
                                                '
                                                g_fg1 = m_fg1  ' riferimento norma
                                                ' fg2 starts at 0, so a room whose ti equals the
                                                ' design temperature gets Ht = 0 instead of a
                                                ' division by zero.
                                                g_fg2 = 0.0
                                                If ti - m_Te <> 0.0 Then
                                                    ' Unlike the module fg2, this one uses the room's
                                                    ' ti. Example: ti = 20, Tme = 13 and Te = -5 give
                                                    ' Round(7 / 25, 2) = 0.28.
                                                    g_fg2 = Math.Round((ti - m_Tme) / (ti - m_Te), 2)  ' riferimento norma
                                                End If
                                                g_Gw = m_Gw ' riferimento norma
                                                g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                                g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))

                                                'Ht = fg1 * fg2 * A * U * Btr * Gw
                                                g_Btr = LoadNum(ptrElemento.GetChildContent("Btrg"))

                                                ' A Btrg that is missing or zero is treated as 1.
                                                If (g_Btr = 0) Then
                                                    g_Btr = 1.0
                                                End If
                                                '
                                                If LoadNum(XMLValueFromPath(ptrElemento, "Origine_Dei_Dati|Codice")) > 2 Then
                                                    ' origine dati è altro: le regole su UI1 non sono incluse se il dato è in Hg!
                                                    g_Ht = g_fg1 * g_fg2 * LoadNum(ptrElemento.GetChildContent("Hg")) * g_Btr * g_Gw
                                                Else
                                                    ' normale, senza alcun controllo extra
                                                    g_Ht = g_fg1 * g_fg2 * g_Dim * g_Tra * g_Btr * g_Gw
                                                End If
                                                ' When the data-origin code is above 2, the stored
                                                ' Hg value replaces A * U. Example of the normal
                                                ' path: 1.45 * 0.28 * A 50 * U 0.4 * Btr 1 * Gw 1 =
                                                ' 8.12, and Qt = 8.12 * 25 = 203. The boundary
                                                ' temperature written for ground elements is Tme.
                                                g_Qt = g_Ht * deltaTe

                                                ' salva qt per result:
                                                ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                                ' temperatura ambiente confine:
                                                teoConfine = m_Tme

                                            End If
                                        ' "U" elements are kept only when bAmbEsterno is set,
                                        ' meaning Livello "0". Btr scales the full indoor-outdoor
                                        ' difference, and teoConfine records the implied
                                        ' temperature of the adjacent space.
                                        Case "U" ' Esterno, ad altro ambiente, etc..
                                            ' considera il Btr dalla norma i dati presenti in Hiu se e' possibile (se livello è =0)
                                            If bAmbEsterno Then
                                                If XMLValueFromPath(ptrElemento, "Livello") = "0" Then
                                                    Dim temp_Hiu As Double
                                                    Dim temp_hu As Double

                                                    ' This default applies when no Btrx data-origin node
                                                    ' exists: Btr = 1, so the adjacent temperature
                                                    ' equals Te.
                                                    g_Btr = 1.0
                                                    teoConfine = calcoloTemperaturaAmbienteAdiacente(ti, g_Btr, m_Te)
                                                    If XMLPointerToPath(ptrElemento, "Fattore_Di_Correzione_Btrx|Origine_Dei_Dati") IsNot Nothing Then
                                                        ' Btr source by data-origin code: 1 is Hu / Hiu, 2
                                                        ' and 3 are the stored value, and 4 is the btrx
                                                        ' computed for the named unheated zone in the 11300
                                                        ' results. Any other code gives 0.
                                                        Select Case XMLPointerToPath(ptrElemento, "Fattore_Di_Correzione_Btrx|Origine_Dei_Dati").GetChildIntValue("Codice")
                                                            Case 1
                                                                ' cerca di calcolare secondo norma
                                                                temp_Hiu = LoadNum(XMLValueFromPath(ptrElemento, "Invernale|Hiu"))
                                                                temp_hu = LoadNum(XMLValueFromPath(ptrElemento, "Invernale|Hu"))
                                                                If temp_Hiu <> 0 Then
                                                                    ' If Hiu is 0, Btr stays at the default 1. Example:
                                                                    ' Hu = 1.2 and Hiu = 3 give Btr = 0.4, so with ti =
                                                                    ' 20 and Te = -5 the adjacent temperature is 20 -
                                                                    ' 0.4 * 25 = 10.
                                                                    g_Btr = Math.Round(temp_hu / temp_Hiu, 4)
                                                                End If
                                                                teoConfine = calcoloTemperaturaAmbienteAdiacente(ti, g_Btr, m_Te)
                                                            Case 2, 3
                                                                ' valore indicato
                                                                temp_Hiu = LoadNum(XMLValueFromPath(ptrElemento, "Invernale|Hiu"))
                                                                ' temp_Hiu is read here but does not enter the
                                                                ' result; only the stored Btrx value is used.
                                                                g_Btr = LoadNum(XMLValueFromPath(ptrElemento, "Fattore_Di_Correzione_Btrx|Valore"))
                                                                teoConfine = calcoloTemperaturaAmbienteAdiacente(ti, g_Btr, m_Te)
                                                            Case 4
                                                                ' ricava il valore dalla zona non climatizzata
                                                                If Not (xmlres Is Nothing) Then
                                                                    sRif = XMLValueFromPath(ptrElemento, "Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata")
                                                                    If Len(sRif) > 0 Then
                                                                        ' cerco la zona non climatizzata nel risultato di 11300 (il parametro e' infatti contenuto li)
                                                                        ptrTmp = XMLPointerToPath(xmlres, "Calcolo_11300|Edifici|Edificio|Zone_Non_Climatizzate")
                                                                        If Not (ptrTmp Is Nothing) Then
                                                                            ptrZonaNonClimatizzataResult = ptrTmp.SearchForAttribute(Nothing, "Zona", "id", sRif)
                                                                            g_Btr = LoadNum(XMLValueFromPath(ptrZonaNonClimatizzataResult, "Riscaldamento|btrx"))
                                                                        End If
                                                                    End If
                                                                End If
                                                                teoConfine = calcoloTemperaturaAmbienteAdiacente(ti, g_Btr, m_Te)
                                                            Case Else
                                                                ' An unrecognised origin code gives Btr = 0 and a
                                                                ' boundary equal to ti. The element is still
                                                                ' written, with Ht and QT equal to 0.
                                                                temp_Hiu = 0.0
                                                                g_Btr = 0.0
                                                                teoConfine = ti
                                                        End Select
                                                    End If
                                                End If
                                                '
                                                g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                                g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))
                                                '
                                                g_Ht = g_Dim * g_Tra * g_Btr
                                                g_Qt = g_Ht * deltaTe

                                                ' salva qt per result:
                                                ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                                '
                                            Else
                                                ' A "U" element not at Livello "0" is dropped.
                                                ok = False
                                            End If
                                        ' Sunspaces follow the same pattern as "U". Btr starts at
                                        ' 1 and is replaced by the btrx of the unheated zone whose
                                        ' id matches Serra_Solare|Descrizione in the 11300
                                        ' results.
                                        Case "SS"
                                            '
                                            ' serra solare:
                                            If bAmbEsterno Then
                                                ' zona direttamente connessa all'esterno:

                                                If XMLValueFromPath(ptrElemento, "Livello") = "0" Then
                                                    g_Btr = 1.0
                                                    teoConfine = ti
                                                    ' With no 11300 results or an empty description, Btr
                                                    ' stays 1 and the adjacent temperature equals Te.
                                                    If Not (xmlres Is Nothing) Then
                                                        sRif = XMLValueFromPath(ptrElemento, "Serra_Solare|Descrizione")
                                                        If Len(sRif) > 0 Then
                                                            ' cerco la zona non climatizzata nel risultato di 11300 (il parametro e' infatti contenuto li)
                                                            ptrTmp = XMLPointerToPath(xmlres, "Calcolo_11300|Edifici|Edificio|Zone_Non_Climatizzate")
                                                            If Not (ptrTmp Is Nothing) Then
                                                                ptrZonaNonClimatizzataResult = ptrTmp.SearchForAttribute(Nothing, "Zona", "id", sRif)
                                                                g_Btr = LoadNum(XMLValueFromPath(ptrZonaNonClimatizzataResult, "Riscaldamento|btrx"))
                                                            End If
                                                        End If
                                                    End If
                                                    teoConfine = calcoloTemperaturaAmbienteAdiacente(ti, g_Btr, m_Te)
                                                End If
                                                ' temperature, btr, trasmittanza, etc
                                                g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                                g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))
                                                ' Qt again uses the full deltaTe, scaled by Btr.
                                                g_Ht = g_Dim * g_Tra * g_Btr
                                                g_Qt = g_Ht * deltaTe
                                                '
                                                ' salva:
                                                ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                            Else
                                                ok = False
                                            End If
                                        ' For "N" boundaries the loss uses the neighbour's stored
                                        ' constant temperature directly instead of Te scaled by
                                        ' Btr.
                                        Case "N"
                                            ' considera il btr e la temperatura calcolata se e' possibile (se livello è =0)
                                            If bAmbInterrato Then
                                                If XMLValueFromPath(ptrElemento, "Livello") = "0" Then
                                                    ptrTmp = ptrElemento.FindChild("Temperatura_Media_Mensile")
                                                    ' A missing Temperatura_Costante_Mensile would make
                                                    ' the neighbour temperature whatever LoadNum returns
                                                    ' for it.
                                                    teoConfine = LoadNum(XMLValueFromPath(ptrElemento, "Temperatura_Costante_Mensile")) ' temperatura del locale coinvolto
                                                End If

                                                ' temperature, btr, trasmittanza, etc
                                                ' controlla se considerare questo elemento come da calcolo:
                                                Dim bCalcolare As Boolean
                                                ' Counting rules: stairwell-exposed ("VA") elements
                                                ' count only when USI_BI is set, and "DI" exposures
                                                ' never count. Every other exposure counts.
                                                bCalcolare = True
                                                ' vano scala: solo nel caso specificato:
                                                If XMLValueFromPath(ptrElemento, "Esposizione|Acronimo") = "VA" Then
                                                    bCalcolare = USI_BI
                                                End If
                                                ' sottotetto: non considerare i muri
                                                If XMLValueFromPath(ptrElemento, "Esposizione|Acronimo") = "DI" Then
                                                    bCalcolare = False
                                                End If
                                                '
                                                If bCalcolare Then
                                                    g_Dim = LoadNum(XMLValueFromPath(ptrElemento, "Valore|Riscaldamento"))
                                                    g_Tra = LoadNum(XMLValueFromPath(ptrElemento, "Trasmittanza_Termica"))
                                                    If (ti - teo <> 0.0) Then
                                                        ' This Btr is informational only and goes to the
                                                        ' output. Example: ti = 20, neighbour = 10 and Te =
                                                        ' -5 give Round(10 / 25, 4) = 0.4. When ti equals
                                                        ' Te, Btr is not recomputed and keeps its previous
                                                        ' value.
                                                        g_Btr = Math.Round((ti - teoConfine) / (ti - m_Te), 4)
                                                    End If
                                                    ' Btr non entra nel calcolo per gli ambienti interrati
                                                    g_Ht = g_Dim * g_Tra
                                                    ' Example: A = 12, U = 0.5, ti = 20 and neighbour =
                                                    ' 10 give Ht = 6 and Qt = 60.
                                                    g_Qt = g_Ht * (ti - teoConfine)    ' devi considerare la temperatura dell'ambiente confinante!
                                                    '
                                                    ' salva:
                                                    ptext1 = XMLValueFromPath(ptrElemento, "Descrizione")
                                                Else
                                                    ok = False
                                                End If
                                            Else
                                                ok = False
                                            End If
                                        Case Else
                                            ' ignora l'elemento
                                            ' --------------------------------------------------------------------
                                            g_Dim = 0
                                            g_Tra = 0
                                            g_fg1 = 0
                                            g_fg2 = 0
                                            g_Btr = 0
                                            g_bDouble = 0
                                            g_Ht = 0
                                            g_Qt = 0
                                    End Select
                                    '
                                    If ok Then
                                        '
                                        Dim ptrElementoResult As Xml
                                        ' One result node is written per kept element, with the
                                        ' inputs and factors that produced its QT, so each output
                                        ' row can be recomputed by hand.
                                        ptrElementoResult = ptrAmbienteResult.NewChild("Elemento", Nothing)
                                        ptrElementoResult.AddAttribute("guid", ptrElemento.GetAttrValue("guid"))
                                        ptrElementoResult.NewChild("Codice", XMLValueFromPath(ptrElemento, "Codice_Struttura"))
                                        ptrElementoResult.NewChild("Tipo_Di_Componente", cd)
                                        ptrElementoResult.NewChild("Ambiente_confinante", spx)
                                        ptrElementoResult.NewChild("Esposizione", XMLValueFromPath(ptrElemento, "Esposizione|Acronimo"))
                                        ptrElementoResult.NewChild("Descrizione", ptext1)
                                        ptrElementoResult.NewChild("Ti", ReplaceComma(ti))
                                        ptrElementoResult.NewChild("Te", ReplaceComma(teoConfine))
                                        ptrElementoResult.NewChild("Dimensione", ReplaceComma(g_Dim))
                                        ptrElementoResult.NewChild("Trasmittanza_Termica", ReplaceComma(g_Tra))
                                        ptrElementoResult.NewChild("fg1", ReplaceComma(g_fg1))
                                        ptrElementoResult.NewChild("fg2", ReplaceComma(g_fg2))
                                        ptrElementoResult.NewChild("Gw", ReplaceComma(g_Gw))
                                        ptrElementoResult.NewChild("ek", ReplaceComma(g_bDouble))
                                        ptrElementoResult.NewChild("Btr", ReplaceComma(g_Btr))
                                        ' Ht is rounded to 4 decimals and QT to 2 for display
                                        ' only. The room sum adds the unrounded g_Qt, so summing
                                        ' the rounded rows can differ slightly from the room QT.
                                        ptrElementoResult.NewChild("Ht", ReplaceComma(Math.Round(g_Ht, 4)))
                                        ptrElementoResult.NewChild("QT", ReplaceComma(Math.Round(g_Qt, 2)))

                                        ' somma la dispersione:
                                        EdA_Ht += g_Qt

                                    End If
                                End If
                                ' Advancing here, outside the Riscaldamento check, means inactive
                                ' elements are skipped without ending the loop.
                                ptrElemento = ptrElemento.NextSibling()
                            Loop
                        Next

                        ' calcola la portata d'aria e la sua dispersione:
                        EdA_QV = 0.34 * getPortataAriaLocale(ptrZona, ptrAmbiente) * (ti - teo)
                        '
                        ' reperisce l'input del fattore di ripresa e la superficie
                        ' dell'ambiente:
                        '
                        Dim uRH As Double
                        Dim S_RH As Double
                        ' QRH is counted only for rooms with a positive floor area, and equals the
                        ' reheat power per unit area times that area.
                        EdA_QRH = 0.0
                        S_RH = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Area"))
                        If S_RH > 0.0 Then
                            ' legge la potenza di ripresa [W / mq]
                            uRH = getPotenzaDiRipresa(ptrEdificio, ptrZona, ptrAmbiente)
                            ' calcola la dispersione per rispondere al fattore di ripresa
                            EdA_QRH = uRH * S_RH ' [Watt]
                        End If
                        ' salva risultati:
                        ptrAmbienteResult.NewChild("QT", ReplaceComma(Math.Round(EdA_Ht, 2)))
                        ' QV was computed above as 0.34 * flow * (ti - Te). Example: a flow of 30
                        ' and a difference of 25 give 0.34 * 30 * 25 = 255. A room with no
                        ' positive volume gets QV = 0.
                        ptrAmbienteResult.NewChild("QV", ReplaceComma(Math.Round(EdA_QV, 2)))
                        ptrAmbienteResult.NewChild("QRH", ReplaceComma(Math.Round(EdA_QRH, 2)))
                        '
                        ' bilancio della dispersione dell'ambiente:
                        EdA_QHL = EdA_Ht + EdA_QV + EdA_QRH
                        ' The room's total loss is QT + QV + QRH, all unrounded. Example: 203 +
                        ' 255 + 100 = 558.
                        ptrAmbienteResult.NewChild("QHL", ReplaceComma(Math.Round(EdA_QHL, 2)))
                        '
                        ' SOMMATORIE:
                        ' ------------------------------------------------------------------------------------------------------
                        EdZ_sumAmbienteQT = EdZ_sumAmbienteQT + EdA_Ht
                        ' The zone sums also add unrounded room values, so rounding happens only
                        ' when each level is written.
                        EdZ_sumAmbienteQV = EdZ_sumAmbienteQV + EdA_QV
                        EdZ_sumAmbienteQRH = EdZ_sumAmbienteQRH + EdA_QRH
                        EdZ_sumAmbienteQHL = EdZ_sumAmbienteQHL + EdA_QHL
                        '
                        ptrAmbiente = ptrAmbiente.NextSibling()
                    Loop ' ambiente
                    '
                    ptrZonaResult.NewChild("QT", ReplaceComma(Math.Round(EdZ_sumAmbienteQT, 2)))
                    ' The zone results carry the same four totals as a room, summed over every
                    ' room in the zone.
                    ptrZonaResult.NewChild("QV", ReplaceComma(Math.Round(EdZ_sumAmbienteQV, 2)))
                    ptrZonaResult.NewChild("QRH", ReplaceComma(Math.Round(EdZ_sumAmbienteQRH, 2)))
                    ptrZonaResult.NewChild("QHL", ReplaceComma(Math.Round(EdZ_sumAmbienteQHL, 2)))
                    ' sommatoria a livello di edificio:
                    ' ----------------------------------------------------------------------------------------
                    EdS_sumZonaHt += EdZ_sumAmbienteQT
                    ' The building totals accumulate unrounded zone sums, in the same way as the
                    ' zone level.
                    EdS_sumZonaQV += EdZ_sumAmbienteQV
                    EdS_sumZonaQRH += EdZ_sumAmbienteQRH
                    EdS_sumZonaQHL += EdZ_sumAmbienteQHL
                    ' The next zone starts with its own recuperator efficiency and temperature,
                    ' set at the top of the zone loop.
                    ptrZona = ptrZona.NextSibling()
                Loop ' zona
                ' The building-level QT, QV, QRH and QHL go on the Impianto node after all its
                ' zones are done.
                ptrImpianto.NewChild("QT", ReplaceComma(Math.Round(EdS_sumZonaHt, 2)))
                ptrImpianto.NewChild("QV", ReplaceComma(Math.Round(EdS_sumZonaQV, 2)))
                ptrImpianto.NewChild("QRH", ReplaceComma(Math.Round(EdS_sumZonaQRH, 2)))
                ptrImpianto.NewChild("QHL", ReplaceComma(Math.Round(EdS_sumZonaQHL, 2)))
                '
            End If
            ' This advance runs for skipped buildings too, because it sits outside the guid check.
            ptrEdificio = ptrEdificio.NextSibling()
        Loop
        '
        ' ------------------------------------------------------------------------------------------'
        calcoloDispersioniZoneClimatizzate = True
        '
    End Function
    ' --------------------------------------------------------------------------------------------
    ' questa routine calcola la temperatura ambiente di un locale adiacente a uno riscaldato
    ' conoscendo la differenza di temperatura tra i due locali adiacenti (Btr)
    ' --------------------------------------------------------------------------------------------
    '
    Private Function calcoloTemperaturaAmbienteAdiacente(pTi As Double, pBtr As Double, pTe As Double) As Double
        ' The adjacent temperature is ti - Btr * (ti - Te), rounded to 2 decimals. Btr = 0 gives
        ' ti, Btr = 1 gives Te, and Btr = 0.5 with ti = 20 and Te = -5 gives 7.5.
        calcoloTemperaturaAmbienteAdiacente = Math.Round(pTi - pBtr * (pTi - pTe), 2)
    End Function

    ' -----------------------------------------------------------------------------------------------------------------------------
    ' legge l'xml principale e ricava la portata d'aria esterna secondo 12831
    ' cerca i dati dell'ambiente (dati_personalizzati o dalle impostazioni di zona)
    '
    Private Function getPortataAriaLocale(ByRef ptrZona As Xml, ByRef ptrAmbiente As Xml) As Double
        '
        Dim QV As Double = 0
        ' A room with zero or unknown volume skips everything below and returns flow 0.
        Dim V As Double = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Volume"))
        Dim RAx As Double = 0
        Dim ptr As Xml
        Dim jdx As Integer
        Dim idx As Integer

        If V > 0 Then
            '
            If XMLValueFromPath(ptrAmbiente, "Ventilazione|Ventilazione_Personalizzata") = "True" Then
                ' ptr decides where the air-change values are read: from the room when it has
                ' custom ventilation, otherwise from the zone. The use, ventilation-type and
                ' origin codes below are always read from the zone.
                ptr = ptrAmbiente
            Else
                ptr = ptrZona
            End If
            ' Both codes are shifted to zero-based values, so Codice 1 becomes 0. jdx is also
            ' passed to calcoloQve_10339 further down.
            jdx = CInt(LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Destinazione_Uso|Codice")) - 1)
            idx = CInt(LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Tipo_Ventilazione|Codice")) - 1)
            ' For use codes 1 or 2 with ventilation type code 1, the stored Dati_12831 air-change
            ' rate is used directly and the data-origin settings are ignored.
            If (jdx < 2) And (idx = 0) Then
                RAx = LoadNum(XMLValueFromPath(ptr, "Ventilazione|Dati_12831|Tasso_Ricambio_Aria"))
            Else
                ' Any data-origin code other than 1 also uses the stored rate. Only code 1 selects
                ' among the three methods below.
                If LoadNum(XMLValueFromPath(ptr, "Ventilazione|Dati_12831|Origine_Dei_Dati|Codice")) <> 1 Then
                    ' origine dati: automatica. RAx comunque è dalle impostazioni (il "default" di partenza)
                    RAx = LoadNum(XMLValueFromPath(ptr, "Ventilazione|Dati_12831|Tasso_Ricambio_Aria"))
                Else
                    ' As_ is shared by methods 1 and 3. A zone origin code outside 1 to 3 leaves
                    ' RAx at 0, so the room gets no ventilation loss.
                    Dim As_ As Double
                    '
                    Select Case LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Origine_Tasso_Ricambio|Codice"))
                        Case 1
                            ' secondo uni 10339
                            idx = CInt(LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Ambiente|Codice")) - 1) ' 1 re, 2 pieno, etc.
                            As_ = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Area"))
                            '
                            If V > 0.0 Then ' evita che il ns. file secondo 12831 NON sia obbligato ad avere tutti gli ambienti forzatamente abitati
                                ' The result of calcoloQve_10339 is divided by V to turn it into a
                                ' rate per unit volume. V is already known to be positive here.
                                RAx = calcoloQve_10339(jdx, idx, As_, V) / V
                            End If
                            If RAx = 0.0 Then
                                ' The fallback reads Ventilazione|Tasso_Ricambio_Aria, which is a
                                ' different path from the Dati_12831 rate used above.
                                RAx = LoadNum(XMLValueFromPath(ptr, "Ventilazione|Tasso_Ricambio_Aria"))
                            End If
                        ' The manual method uses the same fallback path as method 1.
                        Case 2
                            ' manuale
                            RAx = LoadNum(XMLValueFromPath(ptr, "Ventilazione|Tasso_Ricambio_Aria"))
                        Case 3
                            ' indicazioni DM 06/08/2009
                            Dim Qop As Double
                            Dim Qos As Double
                            Dim Ns As Double
                            As_ = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Area"))
                            Dim Vol As Double = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Volume"))
                            Qop = LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Qop"))
                            Qos = LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Qos"))
                            Ns = LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Ns"))
                            Dim Qv_ni_Med As Double = 0
                            Dim Qv_ns_Med As Double = 0
                            If Qop > 0.0 Then
                                ' Example: Qop = 10, Ns = 0.1, As_ = 20 and Vol = 60 give Round(10
                                ' * 3.6 * 0.1 * 20 / 60, 2) = 1.2. Qos = 1.5 adds Round(1.5 * 3.6
                                ' * 20 / 60, 2) = 1.8, so RAx = 3.0.
                                Qv_ni_Med = Math.Round((Qop * 3.6 * Ns) * (As_ / Vol), 2)
                            End If
                            If Qos > 0.0 Then
                                Qv_ns_Med = Math.Round((Qos * 3.6) * (As_ / Vol), 2)
                            End If
                            '
                            RAx = Qv_ni_Med + Qv_ns_Med
                    End Select
                End If
            End If
            '
            Dim eta As Double = 0.0  ' se la ventilazione è naturale...
            ' Recovery is applied only when the zone's ventilation type code is not 1 and its
            ' flow-type code is not 1. Example: V = 60, RAx = 0.5 and eta = 0.7 give a flow of 60
            ' * 0.5 * 0.3 = 9.
            If (LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Tipo_Ventilazione|Codice")) <> 1) Then
                ' rendimento del recuperatore:
                If (LoadNum(XMLValueFromPath(ptrZona, "Ventilazione|Ventilazione_Meccanica|Tipo_Portata|Codice")) <> 1) Then
                    ' portata costante: prende i dati da attuale progetto
                    eta = etaRecuperatore
                End If
            End If
            '
            QV = V * RAx * (1.0 - eta)
            '
        End If
        '
        getPortataAriaLocale = QV
    End Function
    '
    ' carica i parametri di progetto per un dato locale
    Private Function getPotenzaDiRipresa(ByRef ptrEdificio As Xml, ByRef ptrZona As Xml, ByRef ptrAmbiente As Xml) As Double
        ' Precedence is room custom data first, then zone custom data, then the building.
        Dim Pri As Double = 0.0 ' Watt / mq
        ' se il dato e' personalizzato redirige indirizzando verso quello:
        If (XMLValueFromPath(ptrAmbiente, "Dati_Generali|Dati_Personalizzati") = "True") Then
            ' A room flagged custom uses its own value even if it is missing, in which case
            ' LoadNum decides the result. The zone and building are not consulted.
            Pri = LoadNum(XMLValueFromPath(ptrAmbiente, "Dati_Generali|Dati_12831|Fattore_Di_Ripresa|Valore"))
        Else
            ' se la zona e' personalizzata vede la zona, altrimenti vede l'impianto come fonte del parametro
            If (XMLValueFromPath(ptrZona, "Dati_Generali|Dati_Personalizzati") = "True") Then
                Pri = LoadNum(XMLValueFromPath(ptrZona, "Dati_Generali|Dati_12831|Fattore_Di_Ripresa|Valore"))
            Else
                Pri = LoadNum(XMLValueFromPath(ptrEdificio, "Dati_Generali|Dati_12831|Fattore_Di_Ripresa|Valore"))
            End If
        End If

        ' The value is a power per unit area. The caller multiplies it by the room area to get
        ' QRH, and only for rooms with a positive area.
        getPotenzaDiRipresa = Pri

    End Function


End Module
