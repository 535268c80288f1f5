' Edits the cooling-system regulation data (a description, where the data comes from, the control
' system, the regulation type and an efficiency) stored under a Chilkat XML node, and writes it
' back. On load the control resolves or creates a "Raffrescamento" node, fills the combos, clears
' the controls and shows any saved "Regolazione" values. In table mode the control-system and
' regulation-type combos drive the efficiency through rendimentoDaProspetto; in manual mode the
' user types it. Salva runs ValidateForm through Applica and only then rebuilds the "Regolazione"
' children from scratch. Option Compare Text makes the tag comparisons below case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Input
Imports Xceed.Wpf.Toolkit
Imports System.IO

Public Class ucRaffRegolazione

    ''' <summary>
    ''' Set by the host before Loaded fires. Loaded and SalvaXMLRegolazione may repoint it from the
    ''' parent node to its "Raffrescamento" child.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Stays Nothing until an existing "Regolazione" node is found. In that case LeggiDati shows
    ''' nothing and SalvaXMLRegolazione finds or creates the node.
    ''' </summary>
    Dim xmlRegolazione As Chilkat.Xml

    Private Sub ucRaffRegolazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Three cases: a parent holding "Raffrescamento", where the existing "Regolazione" is
        ' picked up; the "Raffrescamento" node itself, which is used as is; or any other node,
        ' which gets a new empty "Raffrescamento" child.
        If Not xmlElemento Is Nothing Then
            If xmlElemento.HasChildWithTag("Raffrescamento") Then
                'singolo generatore - controllo dati per l'aggiornamento da versioni precedenti
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If Not xmlElemento Is Nothing Then
                    xmlRegolazione = xmlElemento.GetChildWithTag("Regolazione")
                End If
            ElseIf xmlElemento.Tag <> "Raffrescamento" Then
                'creo il tag dei dati di raffrescamento
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
            End If
        End If

        'popolo le combo
        popolaCombo()

        'resetta i controlli
        resettaDati()

        'leggo i dati dal file XML e li visualizzo
        LeggiDati()

    End Sub

    ''' <summary>
    ''' Index 0 (table) makes the efficiency read-only and shows grid rows 2 and 3. Index 1 (manual)
    ''' lets the user type it and collapses those rows to zero height.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        'gestione dei dati in base all'origine del dato

        Select Case cboOrigineDati.SelectedIndex
            Case 0 'prospetto
                txtRendimento.IsEnabled = False
                grdDati.RowDefinitions(2).Height = GridLength.Auto
                grdDati.RowDefinitions(3).Height = GridLength.Auto
            Case 1 'altro
                txtRendimento.IsEnabled = True
                grdDati.RowDefinitions(2).Height = New GridLength(0)
                grdDati.RowDefinitions(3).Height = New GridLength(0)
        End Select
    End Sub

    ''' <summary>
    ''' Each change rebuilds the regulation list and clears its selection. Anyone setting both
    ''' combos in code must set this one first, or the regulation choice is wiped.
    ''' </summary>
    Private Sub cboSistemaControllo_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboSistemaControllo.SelectionChanged
        cboTipoRegolazione.IsEnabled = True

        'in base al sistema di controllo scelto popolo la combo TipoRegolazione
        Select Case cboSistemaControllo.SelectedIndex
            Case 0 'Centralizzata
                With cboTipoRegolazione
                    .Items.Clear()
                    .Items.Add("Regolazione ON-OFF")
                    .Items.Add("Regolazione modulante")
                End With
            ' The zone and single-room systems offer a third, 1°C band option that the centralised
            ' system does not have.
            Case 1, 2 'Controllori di zona, Singolo ambiente
                With cboTipoRegolazione
                    .Items.Clear()
                    .Items.Add("Regolazione ON-OFF")
                    .Items.Add("Regolazione modulante (banda 2°C)")
                    .Items.Add("Regolazione modulante (banda 1°C)")
                End With
        End Select
        ' With nothing selected, the 1-based index passed below is 0, so rendimentoDaProspetto
        ' returns 0 and the efficiency box shows 0 until a type is picked.
        cboTipoRegolazione.SelectedIndex = -1

        'leggo il rendimento dal prospetto 7
        txtRendimento.Text = rendimentoDaProspetto(cboSistemaControllo.SelectedIndex + 1, cboTipoRegolazione.SelectedIndex + 1)
    End Sub

    Private Sub cboTipoRegolazione_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboTipoRegolazione.SelectionChanged
        'in base alla tipologia di regolazione scelta visualizzo il rendimento
        'leggo il rendimento dal prospetto 7
        txtRendimento.Text = rendimentoDaProspetto(cboSistemaControllo.SelectedIndex + 1, cboTipoRegolazione.SelectedIndex + 1)
    End Sub

    Private Sub btnProspetto7_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto7.Click

        'mostro il prospetto 7
        Dim _frmProsp As New frmProspettoNew
        With _frmProsp
            .NomeFile = "11300-3_Prospetto_7.htm"
            .dimensionaFrm()

            ' ValoreP is expected to hold three "?mci?"-separated parts: control-system index,
            ' regulation-type index and efficiency. They are applied in that order, so the system
            ' handler's reset of the type list happens before the type is chosen, and the table
            ' value overrides the efficiency computed by the handlers.
            If .ShowDialog = True Then

                Dim valore As String = .ValoreP

                If valore <> "" Then

                    Dim vettValori As String() = valore.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)
                    cboSistemaControllo.SelectedIndex = mGlobalFunctions.LoadNum(vettValori(0))
                    cboTipoRegolazione.SelectedIndex = mGlobalFunctions.LoadNum(vettValori(1))
                    txtRendimento.Text = mGlobalFunctions.LoadNum(vettValori(2)).ToString("N02")

                End If

            End If
        End With
    End Sub

    ''' <summary>
    ''' Digits pass through. A typed "." or "," is swallowed and replaced at the caret by
    ''' common.separatoreDecimale, so either key gives the same separator. Every other character is
    ''' rejected.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            ' The typed separator is entered as common.separatoreDecimale at the caret.
            If e.Text = "." Or e.Text = "," Then
                With CType(sender, TextBox)
                    .SelectedText = common.separatoreDecimale
                    .CaretIndex = .SelectionStart + .SelectionLength
                End With
                e.Handled = True
            Else
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The item order must match the index codes used by rendimentoDaProspetto, LeggiDati and
    ''' SalvaXMLRegolazione. The regulation-type combo stays disabled until a control system is
    ''' chosen.
    ''' </summary>
    Private Sub popolaCombo()
        'origine dati
        With cboOrigineDati
            .Items.Clear()
            .Items.Add("UNI/TS 11300-3:2010 5.2.4")
            .Items.Add("Inserimento manuale")
        End With

        'sistema di controllo
        With cboSistemaControllo
            .Items.Clear()
            .Items.Add("Regolazione centralizzata")
            .Items.Add("Controllori zona")
            .Items.Add("Controllo singolo ambiente")
        End With

        'tipo regolazione
        cboTipoRegolazione.IsEnabled = False
    End Sub

    Private Sub resettaDati()
        txtDescrizione.Text = ""
        txtRendimento.Text = ""
        ' Must run after popolaCombo, since selecting index 0 needs the items to exist. It also
        ' fires the origin handler, which sets table mode.
        cboOrigineDati.SelectedIndex = 0
        cboSistemaControllo.SelectedIndex = -1
        cboTipoRegolazione.SelectedIndex = -1
    End Sub

    Private Sub LeggiDati()
        'leggo i dati da XML
        If Not xmlRegolazione Is Nothing Then
            txtDescrizione.Text = XMLValueFromPath(xmlRegolazione, "Descrizione")

            ' Codes are stored 1-based, so a saved Codice of 2 becomes index 1 (manual). Setting
            ' the origin first fires its handler. The system is set before the type because its
            ' handler clears the type list.
            cboOrigineDati.SelectedIndex = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlRegolazione, "Origine_Dei_Dati|Codice")) - 1
            If cboOrigineDati.SelectedIndex = 0 Then
                cboSistemaControllo.SelectedIndex = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlRegolazione, "Sistema_Controllo|Codice")) - 1
                cboTipoRegolazione.SelectedIndex = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlRegolazione, "Tipo_Regolazione|Codice")) - 1
            End If

            ' Read last so the saved value replaces whatever the selection handlers just computed.
            txtRendimento.Text = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlRegolazione, "Rendimento")).ToString("N02")
        End If
    End Sub

    ''' <summary>
    ''' Both arguments are 1-based combo indexes, where 0 means nothing is selected and yields 0.
    ''' Example: "Controllori zona" (index 1 → 2) with the 1°C band (index 2 → 3) gives 0.97. Pairs
    ''' not listed keep the initial 0.
    ''' </summary>
    Private Function rendimentoDaProspetto(ByVal SistemaControllo As Integer, ByVal TipoRegolazione As Integer) As Single
        '- Specificare la tipologia di regolazione rispetto ai due parametri che la definiscono:

        '- il sistema di controllo;
        '- la tipologia di regolazione in funzione della possibilità di modulare il regime termico nei vari 
        'ambienti riscaldati.

        Dim Rendimento As Single = 0

        Select Case SistemaControllo
            Case 0 'no combo
                Return 0
            Case Else
                If TipoRegolazione = 0 Then
                    Return 0
                Else
                    Select Case SistemaControllo
                        Case 1 'regolazione centralizzata
                            Select Case TipoRegolazione
                                Case 1 '  ON-OFF 
                                    Rendimento = 0.84
                                Case 2 '  Modulante
                                    Rendimento = 0.9
                            End Select
                        Case 2 'controllo di zona
                            Select Case TipoRegolazione
                                Case 1 '  ON-OFF 
                                    Rendimento = 0.93
                                Case 2 '  Modulante (banda 2°C)
                                    Rendimento = 0.95
                                Case 3 '  Modulante (banda 1°C)
                                    Rendimento = 0.97
                            End Select
                        Case 3 'singolo ambiente
                            Select Case TipoRegolazione
                                Case 1 '  ON-OFF 
                                    Rendimento = 0.94
                                Case 2 '  Modulante (banda 2°C)
                                    Rendimento = 0.96
                                Case 3 ' Modulante (banda 1°C)
                                    Rendimento = 0.98
                            End Select
                    End Select
                    Return Rendimento
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns True when an error was found, not when the form is valid. Applica inverts this
    ''' result.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim errore As Boolean = False

        mVariabili.ucMsg.CancellaMessaggi()

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '           resetto la formattazione dei controlli
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        txtDescrizione.Background = Media.Brushes.White
        ' Clears any highlight left by an earlier run, so only the current errors stay marked.
        txtRendimento.Background = Media.Brushes.White

        ' The grey 172,172,172 border with thickness 1 is the normal look. Errors switch it to
        ' Salmon with thickness 4.
        cboOrigineDati.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderThickness = New Thickness(1)
        cboSistemaControllo.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboSistemaControllo.BorderThickness = New Thickness(1)
        cboTipoRegolazione.BorderBrush = New Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboTipoRegolazione.BorderThickness = New Thickness(1)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '                       DESCRIZIONE 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Trim(txtDescrizione.Text) = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione del sottosistema!")
            txtDescrizione.Background = Media.Brushes.Salmon
            errore = True
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '                       ORIGINE DATO 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If cboOrigineDati.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati!")
            cboOrigineDati.BorderBrush = Media.Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            errore = True
        Else
            ' System and type are required only in table mode, since manual mode hides them.
            If cboOrigineDati.SelectedIndex = 0 Then
                If cboSistemaControllo.SelectedIndex = -1 Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Sistema di controllo!")
                    cboSistemaControllo.BorderBrush = Media.Brushes.Salmon
                    cboSistemaControllo.BorderThickness = New Thickness(4)
                    errore = True
                End If
                If cboTipoRegolazione.SelectedIndex = -1 Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Tipologia di regolazione!")
                    cboTipoRegolazione.BorderBrush = Media.Brushes.Salmon
                    cboTipoRegolazione.BorderThickness = New Thickness(4)
                    errore = True
                End If
            End If
        End If


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '                       RENDIMENTO  
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If cboOrigineDati.SelectedIndex <> 0 Then
            Dim valore As Single = mGlobalFunctions.LoadNum(txtRendimento.Text)
            If valore <= 0 Or valore > 1 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento!")
                txtRendimento.Background = Media.Brushes.Salmon
                errore = True
            End If
        End If

        Return errore

    End Function

    Private Sub SalvaXMLRegolazione()

        ' On a first save, an "Impianto" node is first moved down to its "Raffrescamento" child,
        ' and then "Regolazione" is found or created. When the node is already known, its children
        ' are removed so the rebuild below does not duplicate them.
        If xmlRegolazione Is Nothing Then
            If Not xmlElemento Is Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Raffrescamento") Then
                        xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                    End If
                End If
                If xmlElemento.HasChildWithTag("Regolazione") Then
                    xmlRegolazione = xmlElemento.GetChildWithTag("Regolazione")
                Else
                    xmlRegolazione = xmlElemento.NewChild("Regolazione", "")
                End If
            End If
        Else
            If xmlRegolazione.NumChildren > 0 Then
                xmlRegolazione.RemoveAllChildren()
            End If
        End If

        xmlRegolazione.NewChild("Descrizione", txtDescrizione.Text)

        Dim xmlTemp As Chilkat.Xml = xmlRegolazione.NewChild("Origine_Dei_Dati", "")
        ' Combo indexes are saved 1-based, together with the display text; LeggiDati subtracts 1
        ' when reading back.
        xmlTemp.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
        xmlTemp.NewChild("Descrizione", cboOrigineDati.Text)

        ' In manual mode no control-system or regulation-type nodes are written.
        If cboOrigineDati.SelectedIndex = 0 Then
            xmlTemp = xmlRegolazione.NewChild("Sistema_Controllo", Nothing)
            xmlTemp.NewChild("Codice", cboSistemaControllo.SelectedIndex + 1)
            xmlTemp.NewChild("Descrizione", cboSistemaControllo.Text)

            xmlTemp = xmlRegolazione.NewChild("Tipo_Regolazione", Nothing)
            xmlTemp.NewChild("Codice", cboTipoRegolazione.SelectedIndex + 1)
            xmlTemp.NewChild("Descrizione", cboTipoRegolazione.Text)
        End If

        ' The efficiency is saved from the text box through ReplaceComma, whether it came from the
        ' table or was typed in.
        xmlRegolazione.NewChild("Rendimento", ReplaceComma(txtRendimento.Text))
    End Sub

    Public Sub Salva()
        ' Nothing is written when validation fails. The error messages and highlights from
        ' ValidateForm stay on screen.
        If Applica() Then
            'ricostruisco XML
            SalvaXMLRegolazione()
            ' Message type 2 marks the success notice, unlike the type 0 used for validation
            ' errors.
            mVariabili.ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Also callable on its own by the host to validate without saving.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If ValidateForm() = False Then
            Applica = True
        End If
    End Function

    ''' <summary>
    ''' Only clears the controls. The XML keeps its old values until the next Salva overwrites them.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
