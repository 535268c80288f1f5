' Reads the Appendice_A data of a project from a Chilkat XML tree into the appA model, then shows
' it in the form's controls, and keeps the insulation-layer list and its grid rows matched to the
' chosen layer count. leggiDati is the entry point: it walks the Appendice_A element and the
' optional Appendice_A3 element, turns stored 1-based codes into 0-based selection indices, and
' ends by calling AssegnaDati, which formats the model values into text boxes, combo boxes and
' check boxes. AssegnaDati calls gestTabellaStrati before it writes layer values, because that
' routine blanks the fields of any grid row it newly reveals. The other helpers compute equivalent
' lengths and weighted terminal temperatures from their arguments only. Because of Option Compare
' Text, every string comparison in the file ignores case, including the tag check and the "True"
' tests.
Option Compare Text
Imports Chilkat
Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

#Region "Procedure"
    ''' <summary>
    ''' First makes appA.calcTrasm.strato hold exactly newNum entries, then shows grid rows 2 to 5
    ''' for layers 2 to newNum and collapses the rest; row 1 is never touched. A row is collapsed by
    ''' giving it a height of 0. When a row goes from collapsed to Auto, its thickness, origin and
    ''' conductivity inputs are blanked first, so values typed before it was hidden do not come
    ''' back. A newNum outside 1 to 5 still resizes the list but leaves every row as it was.
    ''' </summary>
    Private Sub gestTabellaStrati(newNum As Integer)
        'rende righe invisibili / visibili in base al n° di strati scelto
        Dim nn As Integer

        'Se non sono presenti dati in appA istanzio
        If appA.calcTrasm.strato Is Nothing Then
            appA.calcTrasm.strato = New List(Of Strati)
        End If

        'conto numero strati in oggetto
        nn = appA.calcTrasm.strato.Count

        'Se strati in oggetto sono minori di newnum aggiungo nuovi elementi Strato
        If appA.calcTrasm.strato.Count < newNum Then
            ' New layers are numbered after the last existing one and start empty: thickness 0,
            ' lambda 0, origin -1 (no combo selection). Example: with 2 entries and newNum 4,
            ' layers 3 and 4 are appended.
            Dim nuovoStrato As Strati
            Dim iMinimo = appA.calcTrasm.strato.Count + 1
            For i As Integer = iMinimo To newNum
                nuovoStrato = New Strati
                nuovoStrato.numStrato = i
                nuovoStrato.spessoreIso = 0
                nuovoStrato.origineDatiLambda = -1
                nuovoStrato.lambda = 0
                'aggiungo nuovo elemento alla lista
                appA.calcTrasm.strato.Add(nuovoStrato)
            Next
        End If
        'Se strati in oggetto sono maggiori di newnum rimuovo elementi Strato in eccesso
        If appA.calcTrasm.strato.Count > newNum Then
            ' Entries are removed from the end so the lower indices stay valid. Example: with 5
            ' entries and newNum 2, indices 4, 3 and 2 are removed, leaving layers 1 and 2.
            Dim iMaximo = appA.calcTrasm.strato.Count
            For i As Integer = iMaximo To newNum + 1 Step -1
                appA.calcTrasm.strato.RemoveAt(i - 1)
            Next
        End If

        ' The list is resized even when the grid does not exist yet; only the row layout is
        ' skipped.
        If grdStrati Is Nothing Then Return
        Select Case newNum
            Case 1
                ''Strato2
                grdStrati.RowDefinitions(2).Height = New GridLength(0)
                ''Strato3
                grdStrati.RowDefinitions(3).Height = New GridLength(0)
                ''Strato4
                grdStrati.RowDefinitions(4).Height = New GridLength(0)
                ''Strato5
                grdStrati.RowDefinitions(5).Height = New GridLength(0)
            Case 2
                If grdStrati.RowDefinitions(2).Height = New GridLength(0) Then
                    'Strato2
                    txtSpesStrato2.Text = ""
                    cboOrigineStrato2.SelectedIndex = -1
                    txtCondutStrato2.Text = ""
                End If
                grdStrati.RowDefinitions(2).Height = GridLength.Auto
                ''Strato3
                grdStrati.RowDefinitions(3).Height = New GridLength(0)
                ''Strato4
                grdStrati.RowDefinitions(4).Height = New GridLength(0)
                ''Strato5
                grdStrati.RowDefinitions(5).Height = New GridLength(0)
            Case 3
                If grdStrati.RowDefinitions(2).Height = New GridLength(0) Then
                    ''Strato2
                    txtSpesStrato2.Text = ""
                    cboOrigineStrato2.SelectedIndex = -1
                    txtCondutStrato2.Text = ""
                End If
                grdStrati.RowDefinitions(2).Height = GridLength.Auto
                If grdStrati.RowDefinitions(3).Height = New GridLength(0) Then
                    ''Strato3
                    txtSpesStrato3.Text = ""
                    cboOrigineStrato3.SelectedIndex = -1
                    txtCondutStrato3.Text = ""
                End If
                grdStrati.RowDefinitions(3).Height = GridLength.Auto
                ''Strato4
                grdStrati.RowDefinitions(4).Height = New GridLength(0)
                ''Strato5
                grdStrati.RowDefinitions(5).Height = New GridLength(0)
            Case 4
                If grdStrati.RowDefinitions(2).Height = New GridLength(0) Then
                    ''Strato2
                    txtSpesStrato2.Text = ""
                    cboOrigineStrato2.SelectedIndex = -1
                    txtCondutStrato2.Text = ""
                End If
                grdStrati.RowDefinitions(2).Height = GridLength.Auto
                If grdStrati.RowDefinitions(3).Height = New GridLength(0) Then
                    ''Strato3
                    txtSpesStrato3.Text = ""
                    cboOrigineStrato3.SelectedIndex = -1
                    txtCondutStrato3.Text = ""
                End If
                grdStrati.RowDefinitions(3).Height = GridLength.Auto
                If grdStrati.RowDefinitions(4).Height = New GridLength(0) Then
                    ''Strato4
                    txtSpesStrato4.Text = ""
                    cboOrigineStrato4.SelectedIndex = -1
                    txtCondutStrato4.Text = ""
                End If
                grdStrati.RowDefinitions(4).Height = GridLength.Auto
                ''Strato5
                grdStrati.RowDefinitions(5).Height = New GridLength(0)
            Case 5
                If grdStrati.RowDefinitions(2).Height = New GridLength(0) Then
                    ''Strato2
                    txtSpesStrato2.Text = ""
                    cboOrigineStrato2.SelectedIndex = -1
                    txtCondutStrato2.Text = ""
                End If
                grdStrati.RowDefinitions(2).Height = GridLength.Auto
                If grdStrati.RowDefinitions(3).Height = New GridLength(0) Then
                    ''Strato3
                    txtSpesStrato3.Text = ""
                    cboOrigineStrato3.SelectedIndex = -1
                    txtCondutStrato3.Text = ""
                End If
                grdStrati.RowDefinitions(3).Height = GridLength.Auto
                If grdStrati.RowDefinitions(4).Height = New GridLength(0) Then
                    ''Strato4
                    txtSpesStrato4.Text = ""
                    cboOrigineStrato4.SelectedIndex = -1
                    txtCondutStrato4.Text = ""
                End If
                grdStrati.RowDefinitions(4).Height = GridLength.Auto
                If grdStrati.RowDefinitions(5).Height = New GridLength(0) Then
                    'Strato5
                    txtSpesStrato5.Text = ""
                    cboOrigineStrato5.SelectedIndex = -1
                    txtCondutStrato5.Text = ""
                End If
                grdStrati.RowDefinitions(5).Height = GridLength.Auto
        End Select
    End Sub
    Private Function CalcoloLunghezzaEqStaffe(lunghezza As Single) As Single
        'ai fini della valutazione della potreza dei pezzi speciali viene considerata una
        'lunghezza equivalente ridotta di 10 volte rispetto a quella di progetto
        ' Example: 25 m of design length counts as 2.5 m for the brackets.
        Return lunghezza / 10
    End Function
    Private Function CalcoloLunghezzaEqCT(NPompe As Integer, NValvole As Integer, NFlange As Integer) As Single
        'ai fini della valutazione della potreza dei pezzi speciali viene considerata una
        'lunghezza equivalente in C.T. per ogni pompa, valvola e flangia
        ' Example: 2 pumps, 3 valves and 4 flanges give 0.6 + 1.8 + 0.4 = 2.8 m.
        Return NPompe * 0.3 + NValvole * 0.6 + NFlange * 0.1
    End Function
    ''' <summary>
    ''' Writes its results into the caller's Temav array, for months or terminals 0 to 11, so Temav
    ''' and Fem need at least 12 elements. Each weight is (Fem/FemRef)^(1/n), and the mean
    ''' temperature is Tint plus that weight times DTref. Example: Fem 500, FemRef 1000, n 1.3 gives
    ''' 0.5^0.769 ≈ 0.587, so Tint 20 and DTref 50 give about 49.3.
    ''' </summary>
    Private Sub CalcoloTemperaturaMediaUnitaTerminali(Temav() As Single, Tint As Single, DTref As Single, Fem() As Single, FemRef As Single, n As Single)
        'dai valori di Temperatura intermedia nelle Unita Terminali si calcolano le Temperature medie Ponderate Tmi
        Dim Weigth(12) As Single, i As Integer
        For i = 0 To 11
            'fattore di peso Weigth
            If FemRef <> 0 Then
                ' If FemRef is 0, every weight stays 0, so every Temav entry becomes 0.
                Weigth(i) = (Fem(i) / FemRef) ^ (1 / n)
            End If
            'calcolo della Temperatura media di ogni singolo Terminale
            If Weigth(i) = 0 Then
                Temav(i) = 0
            Else
                Temav(i) = Tint + Weigth(i) * DTref
            End If
        Next
        'end sub calcoloTemperatureMedia
    End Sub
#End Region
#Region "Lettura"
    ''' <summary>
    ''' Fills appA from xmlElem and then refreshes the controls through AssegnaDati.
    ''' SearchForTag(Nothing, tag) returns the first matching descendant. Only the Strato,
    ''' Singolarita and Appendice_A3 lookups are tested for Nothing, so the input is expected to
    ''' contain every other section read here. Each Codice value is stored 1-based and becomes a
    ''' 0-based combo index through the subtraction of 1: code 1 becomes index 0.
    ''' </summary>
    Public Sub leggiDati(xmlElem As Chilkat.Xml)
        Dim xmlApp As Chilkat.Xml
        Dim elem As Chilkat.Xml
        Dim node As Chilkat.Xml
        Dim n2 As Chilkat.Xml
        With xmlElem
            xmlApp = .SearchForTag(Nothing, "Appendice_A")
            elem = xmlApp.SearchForTag(Nothing, "Trasmittanza_Tubazioni_Dati_Calcolo")
            'lettura campi Trasmittanza_Tubazioni_Dati_Calcolo
            With appA.calcTrasm
                n2 = elem.SearchForTag(Nothing, "Origine_Dei_Dati")
                .origineDati = LoadNum(n2.GetChildContent("Codice")) - 1
                n2 = elem.SearchForTag(Nothing, "Tipo_Tubazioni")
                .tipoTubazioni = LoadNum(n2.GetChildContent("Codice")) - 1
                .diametroEstTubo = LoadNum(elem.GetChildContent("Diametro_Esterno_Tubi"))
                n2 = elem.SearchForTag(Nothing, "Conduttivita_Materiale_Intorno_Tubo")
                node = n2.SearchForTag(Nothing, "Origine_Dei_Dati")
                .originedatiLambdaG = LoadNum(node.GetChildContent("Codice")) - 1
                .lambdaG = LoadNum(n2.GetChildContent("LambdaG"))
                n2 = elem.SearchForTag(Nothing, "Profondita_Incasso_z")
                node = n2.SearchForTag(Nothing, "Origine_Dei_Dati")
                .origineDatiZ = LoadNum(node.GetChildContent("Codice")) - 1
                .Z = LoadNum(n2.GetChildContent("Valore_Profondita_z"))
                .interasseTubo = LoadNum(elem.GetChildContent("Interasse_Tubazioni"))
                .numStratiIso = LoadNum(elem.GetChildContent("Numero_Strati_Isolanti"))
                ' Layers are stored as consecutive Strato sibling elements. Reading starts at the
                ' first one, moves with NextSibling, and stops either at the first sibling with a
                ' different tag or when the loop counter passes numStratiIso.
                n2 = elem.SearchForTag(Nothing, "Strato")
                ' The layer list is rebuilt from scratch on every load, so layers from an earlier
                ' project never survive.
                .strato = New List(Of Strati)
                If (n2 IsNot Nothing) Then
                    For i As Single = 0 To .numStratiIso
                        If (n2.Tag <> "Strato") Then Exit For
                        'leggi strato
                        Dim strtIso As New Strati
                        strtIso.numStrato = LoadNum(n2.GetChildContent("Strato_Numero"))
                        strtIso.spessoreIso = LoadNum(n2.GetChildContent("Spessore_Isolante"))
                        strtIso.origineDatiLambda = n2.GetChildContent("Origine_Dei_Dati")
                        strtIso.lambda = LoadNum(n2.GetChildContent("Lambda_Isolante"))
                        .strato.Add(strtIso)
                        n2 = n2.NextSibling
                    Next
                End If
            End With
            ' The transmittance is read from the calculation-data element, while the length below
            ' comes from the Appendice_A element itself.
            appA.trasmittanza = LoadNum(elem.GetChildContent("Trasmittanza_Elementi"))
            appA.lunghezza = LoadNum(xmlApp.GetChildContent("Lunghezza_Elementi"))
            n2 = xmlApp.SearchForTag(Nothing, "Posizione_Tubazioni")
            appA.posizioneTubazioni = LoadNum(n2.GetChildContent("Codice")) - 1
            appA.btrx = LoadNum(xmlApp.GetChildContent("Fattore_Di_Correzione_Btrx"))
            appA.percentualeRec = LoadNum(xmlApp.GetChildContent("Percentuale_Di_Utilizzo_Recupero"))
            ' Any text other than "True" (compared without case), including an empty value, gives
            ' False.
            appA.regolazioneZona = IIf(XMLValueFromPath(xmlApp, "Regolazione_Zona") = "True", True, False)
            n2 = xmlApp.SearchForTag(Nothing, "Singolarita")
            If n2 IsNot Nothing Then
                appA.staffePresenti = IIf(n2.GetChildContent("Staffe_Presenti") = "True", True, False)
                If appA.staffePresenti Then appA.lunghezzaEqSf = LoadNum(n2.GetChildContent("Lunghezza_Equivalente"))
                ' The central-plant counts, equivalent length and equivalent transmittance are
                ' read only for position index 9 (stored code 10). For any other position they
                ' keep the values they already had.
                If appA.posizioneTubazioni = 9 Then
                    ' XMLValueFromPath takes a bar-separated path of nested tags below n2.
                    appA.numPompe = LoadNum(XMLValueFromPath(n2, "In_Centrale_Termica|Pompe_Di_Circolazione"))
                    appA.numValvole = LoadNum(XMLValueFromPath(n2, "In_Centrale_Termica|Valvole_Miscelatrici"))
                    appA.numFlange = LoadNum(XMLValueFromPath(n2, "In_Centrale_Termica|Flangia"))
                    appA.lunghezzaEqCT = LoadNum(XMLValueFromPath(n2, "In_Centrale_Termica|Lunghezza_Equivalente"))
                    appA.trasmEq = LoadNum(XMLValueFromPath(n2, "In_Centrale_Termica|Trasmittanza_Equivalente"))
                End If
            End If

            'lettura campi Dati_Temperatura_Media
            elem = xmlApp.SearchForTag(Nothing, "Dati_Temperatura_Media")
            n2 = elem.SearchForTag(Nothing, "Riscaldamento")
            With appA.tempMedia
                node = n2.SearchForTag(Nothing, "Origine_Dei_Dati")
                .origineDati = LoadNum(node.GetChildContent("Codice")) - 1
                .origineDatiDescr = node.GetChildContent("Descrizione")
                .tAvg = LoadNum(n2.GetChildContent("Temp_Media"))
            End With

            ' Called again in AssegnaDati after cboTipoCalcolo has been set from the loaded
            ' origin.
            MostraNascondiTemp()

            'campi tabella Circuito
            xmlApp = .SearchForTag(Nothing, "Appendice_A3")
            If xmlApp IsNot Nothing Then
                With appA.tempMedia
                    .tipoCircuito = LoadNum(XMLValueFromPath(xmlApp, "Tipo_Circuito|Codice")) - 1
                    ' The circuit type decides which fields exist in the file. Types 0 to 2 carry
                    ' the terminal data. For types 1 and 2, the Regolazione flag picks between a
                    ' constant supply temperature and the regulated quantities. Type 3 carries
                    ' only flow and supply temperature. Fields not read for the current type are
                    ' not reset.
                    Select Case .tipoCircuito
                        Case 0
                            .portata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Portata_Acqua"))
                            .potenzaTerminali = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Potenza_Nominale"))
                            .esponenteCurva = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Esponente_Curva"))
                            .tempSetPoint = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Setpoint"))
                            .tempSaltoRiferimento = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Salto_termico_Rif"))
                        Case 1
                            .portata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Portata_Acqua"))
                            .bRegolazione = IIf(XMLValueFromPath(xmlApp, "Dati_Circuito|Regolazione") = "True", True, False)
                            .potenzaTerminali = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Potenza_Nominale"))
                            .esponenteCurva = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Esponente_Curva"))
                            .tempSetPoint = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Setpoint"))
                            .tempSaltoRiferimento = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Salto_termico_Rif"))
                            If Not .bRegolazione Then
                                .tempMandata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Mandata"))
                            Else
                                .tempSaltoPrj = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Salto_termico_Prj"))
                            End If
                        Case 2
                            .portata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Portata_Acqua"))
                            .bRegolazione = IIf(XMLValueFromPath(xmlApp, "Dati_Circuito|Regolazione") = "True", True, False)
                            .potenzaTerminali = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Potenza_Nominale"))
                            .esponenteCurva = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Esponente_Curva"))
                            .tempSetPoint = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Setpoint"))
                            .tempSaltoRiferimento = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Salto_termico_Rif"))
                            If Not .bRegolazione Then
                                .tempMandata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Mandata"))
                            Else
                                .tempMediaTeorica = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Media_Teorica"))
                                .sovraTempMandata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Sovratemperatura_Mandata"))
                            End If
                        Case 3
                            .portata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Portata_Acqua"))
                            .tempMandata = LoadNum(XMLValueFromPath(xmlApp, "Dati_Circuito|Temperatura_Mandata"))
                    End Select
                    .bValvola = IIf(XMLValueFromPath(xmlApp, "Valvole_Miscelatrici") = "True", True, False)
                    If .bValvola Then .tempValvola = LoadNum(XMLValueFromPath(xmlApp, "Sovratemperatura_X_Valvola"))
                End With
            End If

            elem = Nothing
            xmlApp = Nothing
            node = Nothing
            n2 = Nothing
        End With
        AssegnaDati()
    End Sub
    ''' <summary>
    ''' Copies the model into the controls, showing numbers with culture-aware formats: "N02" gives
    ''' grouped digits and two decimals. Lengths are multiplied by 1000 for display, so a diameter
    ''' of 0.025 shows as 25.
    ''' </summary>
    Private Sub AssegnaDati()
        With appA
            txtLunghezze.Text = .lunghezza.ToString("N02")
            cboPosTubazioni.SelectedIndex = .posizioneTubazioni
            txtBtrx.Text = .btrx.ToString("N02")
            txtPercentualeRec.Text = .percentualeRec.ToString("N00")
            chkRecupero.IsChecked = IIf(.regolazioneZona, True, False)
            'Caricamento dei dati di dettaglio per il calcolo della trasmittanza
            With .calcTrasm
                cboOrigineDatiTrasmittanza.SelectedIndex = .origineDati
                cboTipoTubazioni.SelectedIndex = .tipoTubazioni
                txtDiametroEst.Text = (.diametroEstTubo * 1000).ToString
                ' For position index 8, the layer count and layer rows are always applied. For any
                ' other position they are applied only when a pipe type after the first is
                ' selected.
                If Not (cboPosTubazioni.SelectedIndex = 8) Then
                    If cboTipoTubazioni.SelectedIndex > 0 Then
                        txtNumStrati.Text = .numStratiIso.ToString
                        ' Must run before the layer fields are filled below. It blanks newly
                        ' revealed rows, and it pads or trims strato to the layer count, so the
                        ' loop then covers exactly the layers shown.
                        gestTabellaStrati(CInt(.numStratiIso))
                    End If
                Else
                    txtNumStrati.Text = .numStratiIso.ToString
                    gestTabellaStrati(.numStratiIso)
                End If
                txtLambdaG.Text = .lambdaG.ToString("N02")
                txtZ.Text = (.Z * 1000).ToString
                cboOrigineDatiLambdaG.SelectedIndex = .originedatiLambdaG
                cboOrigineDatiZ.SelectedIndex = .origineDatiZ
                txtInterasse.Text = (.interasseTubo * 1000).ToString

                ' The layer values are written only when this pipe-choice condition holds. Only
                ' the first five layers have controls; any further entries are ignored.
                If SceltaTubazione > NON_ISO_ARIA Then
                    For i As Integer = 0 To .strato.Count - 1
                        Select Case i
                            Case 0
                                txtSpesStrato1.Text = (.strato(i).spessoreIso * 1000).ToString
                                ' The origin combo is matched by value, not by position, so the
                                ' stored origin must equal one of the combo's item values.
                                cboOrigineStrato1.SelectedValue = .strato(i).origineDatiLambda
                                txtCondutStrato1.Text = .strato(i).lambda.ToString
                            Case 1
                                txtSpesStrato2.Text = (.strato(i).spessoreIso * 1000).ToString
                                cboOrigineStrato2.SelectedValue = .strato(i).origineDatiLambda
                                txtCondutStrato2.Text = .strato(i).lambda.ToString
                            Case 2
                                txtSpesStrato3.Text = (.strato(i).spessoreIso * 1000).ToString
                                cboOrigineStrato3.SelectedValue = .strato(i).origineDatiLambda
                                txtCondutStrato3.Text = .strato(i).lambda.ToString
                            Case 3
                                txtSpesStrato4.Text = (.strato(i).spessoreIso * 1000).ToString
                                cboOrigineStrato4.SelectedValue = .strato(i).origineDatiLambda
                                txtCondutStrato4.Text = .strato(i).lambda.ToString
                            Case 4
                                txtSpesStrato5.Text = (.strato(i).spessoreIso * 1000).ToString
                                cboOrigineStrato5.SelectedValue = .strato(i).origineDatiLambda
                                txtCondutStrato5.Text = .strato(i).lambda.ToString
                        End Select
                    Next
                End If
            End With

            ' When this flag is set, the transmittance box shows the text "CALC" instead of a
            ' number.
            If appA.txtTrasmCalc Then
                txtTrasmittanze.Text = "CALC"
            Else
                txtTrasmittanze.Text = appA.trasmittanza.ToString("N02")
            End If
            chkStaff.IsChecked = IIf(.staffePresenti, True, False)
            ' IsChecked is a nullable Boolean; an unset value counts as not checked, so the
            ' brackets length is shown only for a checked box.
            If chkStaff.IsChecked Then
                txtLunghEqStaffe.Text = .lunghezzaEqSf.ToString
            End If
            txtPompe.Text = .numPompe.ToString
            txtValvole.Text = .numValvole.ToString
            txtFlange.Text = .numFlange.ToString
            txtLunghEq.Text = .lunghezzaEqCT.ToString("N02")
            txtTrasmEq.Text = .trasmEq.ToString("N04")
            cboTipoCalcolo.SelectedIndex = .tempMedia.origineDati
            ' Assigned without a format string, unlike the other temperatures.
            TxtTAvg.Text = .tempMedia.tAvg
            MostraNascondiTemp()

            ' The circuit type is selected and the layout refreshed before the circuit values are
            ' written. Every circuit field is then filled whatever the type, including fields the
            ' file did not supply for that type.
            cboCircuito.SelectedIndex = .tempMedia.tipoCircuito
            LayoutTemperature()
            txtPortata.Text = .tempMedia.portata.ToString("F02")
            chkRegolazione.IsChecked = .tempMedia.bRegolazione
            txtPotenzaTerminali.Text = .tempMedia.potenzaTerminali.ToString("N02")
            txtEsponenteCurva.Text = .tempMedia.esponenteCurva.ToString("N02")
            txtTempSetPoint.Text = .tempMedia.tempSetPoint.ToString("N02")
            txtSaltoTermicoRif.Text = .tempMedia.tempSaltoRiferimento.ToString("N02")
            txtMandataCostante.Text = .tempMedia.tempMandata.ToString("N02")
            txtSaltoTermicoPrj.Text = .tempMedia.tempSaltoPrj.ToString("N02")
            txtTMediaTeorica.Text = .tempMedia.tempMediaTeorica.ToString("N02")
            txtSovratemperaturaMandata.Text = .tempMedia.sovraTempMandata.ToString("N02")
            chkValvolaMiscelatrice.IsChecked = .tempMedia.bValvola
            ' The valve overtemperature is written only when the mixing-valve box ends up checked;
            ' otherwise the text box keeps its current content.
            If chkValvolaMiscelatrice.IsChecked Then txtTempValvola.Text = .tempMedia.tempValvola.ToString("N02")
        End With
    End Sub

#End Region

End Class
