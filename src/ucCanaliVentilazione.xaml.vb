' Provides a WPF editor for one ventilation duct segment, stored as a "Sottosistema" element
' (matched on its guid attribute) under the "Immissione" or "Estrazione" child of
' xmlCanaliVentilazione, chosen by tipoCanale. The host must call inizializza first: it picks that
' section node into xmlDistrAria and fills the combos, and caricaDati then resets the fields and
' loads the segment into them. Salva runs Applica, which inverts ValidateForm, and only on success
' rebuilds the segment element through SalvaXMLCanale. Option Compare Text makes every string
' comparison here case-insensitive, including the description check against oldDesc.
Option Compare Text

Imports System.Math

Public Class ucCanaliVentilazione
    ''' <summary>
    ''' Value of the guid attribute used both to find the segment when loading and to find or create
    ''' it when saving.
    ''' </summary>
    Public selectedGuid As String = ""
    ''' <summary>
    ''' Text of the only item offered in cboCanaliPadre, stored as the segment's Riferimento.
    ''' </summary>
    Public descPadre As String = ""
    ''' <summary>
    ''' Written to Riferimento_Guid on save; nothing here reads it back.
    ''' </summary>
    Public GuidPadre As String = ""
    ''' <summary>
    ''' 0 selects the "Immissione" section; any other value selects "Estrazione".
    ''' </summary>
    Public tipoCanale As Integer
    ''' <summary>
    ''' Section node holding the segments; set by inizializza or SalvaXMLCanale and left unchanged
    ''' when neither finds or creates a node, so caricaDati loads nothing while it is Nothing.
    ''' </summary>
    Private xmlDistrAria As Chilkat.Xml
    ''' <summary>
    ''' Description as last loaded or saved; ValidateForm runs the uniqueness check only when the
    ''' text box differs from it, so a segment keeping its own name is not reported as a duplicate.
    ''' </summary>
    Private oldDesc As String

    Private Sub ucCanaliVentilazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Index 2 (non-metallic preinsulated ducts) offers classes A to C, and every other index,
    ''' including -1, offers A to D. Clearing the items drops the current class selection, so the
    ''' class must be set after the duct type.
    ''' </summary>
    Private Sub cboTipoCondotta_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoCondotta.SelectionChanged
        Dim Condotta As Integer = cboTipoCondotta.SelectedIndex

        Select Case Condotta
            Case 2

                With cboClasse
                    .Items.Clear()
                    .Items.Add("Classe A")
                    .Items.Add("Classe B")
                    .Items.Add("Classe C")
                End With
            Case Else
                With cboClasse
                    .Items.Clear()
                    .Items.Add("Classe A")
                    .Items.Add("Classe B")
                    .Items.Add("Classe C")
                    .Items.Add("Classe D")
                End With
        End Select
    End Sub

    Private Sub cboClasse_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboClasse.SelectionChanged
    End Sub

    ''' <summary>
    ''' Opens the class table matching the duct type; the dialog result ValoreP is parsed as a
    ''' number and used directly as the zero-based class index, so 1 selects Classe B.
    ''' </summary>
    Private Sub btnClasse_Click(sender As Object, e As RoutedEventArgs) Handles btnClasse.Click
        Dim Prospetto As New frmProspettoNew


        Select Case cboTipoCondotta.SelectedIndex
            Case 0
                Prospetto.NomeFile = "11300-2_ProspettoC1.htm"
            Case 1
                Prospetto.NomeFile = "11300-2_ProspettoC2.htm"
            Case 2
                Prospetto.NomeFile = "11300-2_ProspettoC3.htm"
        End Select


        Prospetto.dimensionaFrm()
        If Prospetto.NomeFile <> "" Then
            If Prospetto.ShowDialog Then
                cboClasse.SelectedIndex = LoadNum(Prospetto.ValoreP)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the pressure from the table's selected value, shown with two decimals.
    ''' </summary>
    Private Sub btnPressione_Click(sender As Object, e As RoutedEventArgs) Handles btnPressione.Click
        Dim Prospetto As New frmProspettoNew

        Prospetto.NomeFile = "11300-2_ProspettoC4.htm"
        Prospetto.dimensionaFrm()
        If Prospetto.ShowDialog Then
            txtPressione.Text = LoadNum(Prospetto.ValoreP).ToString("N02")
        End If
    End Sub
    Private Sub cboCanaliPadre_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCanaliPadre.SelectionChanged

    End Sub
    Private Sub cboMetodo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMetodo.SelectionChanged

    End Sub

    ''' <summary>
    ''' Index 0 (outdoors) collapses grid row 1 to zero height, and index 1 (unheated room) restores
    ''' it to automatic height; ValidateForm checks txtBtrx only in the second case.
    ''' </summary>
    Private Sub cboAmbiente_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAmbiente.SelectionChanged
        Select Case cboAmbiente.SelectedIndex
            Case 0
                grdAeraulica.RowDefinitions(1).Height = New GridLength(0)

            Case 1
                grdAeraulica.RowDefinitions(1).Height = GridLength.Auto
        End Select
    End Sub

    Private Sub btnProspetto5_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto5.Click
        Dim Prospetto As New frmProspettoNew
        Dim Datis() As String
        Prospetto.NomeFile = "11300-1_Prospetto_7.htm"
        Prospetto.dimensionaFrm()
        If Prospetto.ShowDialog Then
            ' The returned value holds several fields joined by the "?mci?" marker; only the first
            ' becomes the correction factor.
            Datis = Prospetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtBtrx.Text = LoadNum(Datis(0)).ToString("N02")
        End If
    End Sub

    Private Sub cboOrigineDatiTrasmittanza_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTrasmittanza.SelectionChanged
        ' Shows or hides the analytic transmittance rows whenever the data origin changes.
        layoutTrasmittanza()
    End Sub

    Private Sub btnProspettoA3_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoA3.Click
        Dim Prospetto As New frmProspettoNew

        Prospetto.NomeFile = "11300-2_Prospetto_A3.htm"

        Prospetto.dimensionaFrm()
        If Prospetto.ShowDialog Then

            ' Conductivity is shown with three decimals, one more than the other table-filled
            ' values.
            txtConduttivita.Text = LoadNum(Prospetto.ValoreP).ToString("N03")

        End If
    End Sub

    ''' <summary>
    ''' Digits pass. A typed '.' or ',' is entered as separatoreDecimale at the caret. Any other
    ''' character is blocked.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            With CType(sender, TextBox)
                .SelectedText = separatoreDecimale
                ' Moves the caret past the separator just inserted so typing continues after it.
                .CaretIndex = .SelectionStart + .SelectionLength
            End With
            ' Marking the event handled stops the typed '.' or ',' from being inserted as well.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Item order defines the stored codes: SalvaXMLCanale writes index + 1 and caricaDati reads
    ''' code - 1, so reordering or inserting items changes the meaning of saved data.
    ''' </summary>
    Private Sub popolaCombo()
        With cboTipoCondotta
            .Items.Clear()
            .Items.Add("Rettangolari metalliche")
            .Items.Add("Circolari metalliche")
            .Items.Add("Non metalliche in materiale preisolato")
        End With

        With cboClasse
            .Items.Clear()
            .Items.Add("Classe A")
            .Items.Add("Classe B")
            .Items.Add("Classe C")
            .Items.Add("Classe D")
        End With

        With cboMetodo
            .Items.Clear()
            .Items.Add("Analitico")
        End With

        With cboAmbiente
            .Items.Clear()
            .Items.Add("Esterno")
            .Items.Add("Locale non riscaldato")
        End With

        With cboOrigineDatiTrasmittanza
            .Items.Clear()
            .Items.Add("Calcolo analitico")
            .Items.Add("Inserimento manuale")
        End With
    End Sub

    ''' <summary>
    ''' Needs the combos already filled by inizializza. Setting cboAmbiente to 0 and the
    ''' transmittance origin to 1 fires their handlers, so rows 1 and 5 to 7 end up hidden and the
    ''' transmittance box editable.
    ''' </summary>
    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        txtPortata.Text = ""
        cboTipoCondotta.SelectedIndex = -1
        cboClasse.SelectedIndex = -1
        txtPressione.Text = ""
        caricaCanali()
        cboMetodo.SelectedIndex = 0
        cboAmbiente.SelectedIndex = 0
        txtBtrx.Text = ""
        txtLunghezza.Text = ""
        txtSuperficie.Text = ""
        cboOrigineDatiTrasmittanza.SelectedIndex = 1
        txtDint.Text = ""
        txtDest.Text = ""
        txtConduttivita.Text = ""
        txtTrasmittanza.Text = ""
        txtWvn.Text = ""
    End Sub

    ''' <summary>
    ''' Offers only the current parent description as the choice of parent duct.
    ''' </summary>
    Private Sub caricaCanali()

        cboCanaliPadre.Items.Clear()
        cboCanaliPadre.Items.Add(descPadre)

    End Sub

    ''' <summary>
    ''' Index 0 (analytic) shows rows 5 to 7 for diameters and conductivity and disables direct
    ''' transmittance entry, and index 1 (manual) hides those rows and enables it. With no selection
    ''' (-1) the layout is left as it was.
    ''' </summary>
    Private Sub layoutTrasmittanza()
        Select Case cboOrigineDatiTrasmittanza.SelectedIndex
            Case 0
                grdAeraulica.RowDefinitions(5).Height = GridLength.Auto
                grdAeraulica.RowDefinitions(6).Height = GridLength.Auto
                grdAeraulica.RowDefinitions(7).Height = GridLength.Auto
                txtTrasmittanza.IsEnabled = False

            Case 1
                grdAeraulica.RowDefinitions(5).Height = New GridLength(0)
                grdAeraulica.RowDefinitions(6).Height = New GridLength(0)
                grdAeraulica.RowDefinitions(7).Height = New GridLength(0)
                txtTrasmittanza.IsEnabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Only looks up an existing section node and never creates one; creation happens on save. Must
    ''' run before caricaDati because it sets xmlDistrAria and fills the combos whose indexes
    ''' caricaDati assigns.
    ''' </summary>
    Public Sub inizializza()
        If Not xmlCanaliVentilazione Is Nothing Then
            If xmlCanaliVentilazione.NumChildren > 0 Then
                If tipoCanale = 0 Then
                    If xmlCanaliVentilazione.HasChildWithTag("Immissione") Then
                        xmlDistrAria = xmlCanaliVentilazione.GetChildWithTag("Immissione")
                    End If
                Else
                    If xmlCanaliVentilazione.HasChildWithTag("Estrazione") Then
                        xmlDistrAria = xmlCanaliVentilazione.GetChildWithTag("Estrazione")
                    End If
                End If
            End If
        End If
        popolaCombo()
        layoutTrasmittanza()
    End Sub

    ''' <summary>
    ''' Stored codes are 1-based, so each combo gets code - 1; a code of 2 for the duct type selects
    ''' index 1, and a code of 0 gives -1, which leaves the combo empty.
    ''' </summary>
    Public Sub caricaDati()
        Dim FabbisogniElettrici As Chilkat.Xml
        Dim TrattoDistrib As Chilkat.Xml
        resettaDati()
        If Not xmlDistrAria Is Nothing Then
            ' Finds the segment whose guid attribute equals selectedGuid; if there is none, the
            ' form keeps the blank values from resettaDati.
            TrattoDistrib = xmlDistrAria.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If Not TrattoDistrib Is Nothing Then
                oldDesc = XMLValueFromPath(TrattoDistrib, "Descrizione")
                txtDescrizione.Text = oldDesc
                ' The flow rate is shown without decimals. The duct type below is assigned before
                ' the class because changing the type refills the class list and would discard an
                ' earlier class selection.
                txtPortata.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Portata_Effettiva")).ToString("F00")

                'Tipo di condotta
                cboTipoCondotta.SelectedIndex = LoadNum(XMLValueFromPath(TrattoDistrib, "Tipo_Condotta|Codice")) - 1
                'Classe
                cboClasse.SelectedIndex = LoadNum(XMLValueFromPath(TrattoDistrib, "Classe|Codice")) - 1
                'Pressione condotta
                txtPressione.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Pressione"))
                'Canali padre
                cboCanaliPadre.SelectedValue = XMLValueFromPath(TrattoDistrib, "Riferimento")
                'Metodo

                cboMetodo.SelectedIndex = 0
                ' Always true because the method index was set to 0 just above.
                If cboMetodo.SelectedIndex = 0 Then
                    'Ubiacazione
                    cboAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Ubicazione|Ambiente|Codice")) - 1
                    ' The temperature correction factor is read only for an unheated room; for
                    ' outdoors the box stays blank.
                    If cboAmbiente.SelectedIndex = 1 Then
                        txtBtrx.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Ubicazione|btrx")).ToString("N02")
                    End If
                End If


                'Lunghezza
                txtLunghezza.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Lunghezza")).ToString("N02")

                'Superficie
                txtSuperficie.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Superficie")).ToString("N02")

                'Trasmittanza
                cboOrigineDatiTrasmittanza.SelectedIndex = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Trasmittanza_Termica|Origine_Dei_Dati|Codice")) - 1

                ' Diameters and conductivity are loaded only for analytic origin, while the
                ' transmittance value below is loaded for every origin.
                If cboOrigineDatiTrasmittanza.SelectedIndex = 0 Then
                    txtDint.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Trasmittanza_Termica|Diametro_Interno"))
                    txtDest.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Trasmittanza_Termica|Diametro_Esterno"))

                    txtConduttivita.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Trasmittanza_Termica|Conduttivita"))

                End If

                txtTrasmittanza.Text = LoadNum(XMLValueFromPath(TrattoDistrib, "Calcolo_Analitico|Trasmittanza_Termica|Valore")).ToString("N03")

                ' The power is then read from the electrical-demand sub-element rather than from
                ' the segment itself.
                FabbisogniElettrici = XMLPointerToPath(TrattoDistrib, "Fabbisogni_Elettrici")

                txtWvn.Text = LoadNum(XMLValueFromPath(FabbisogniElettrici, "Potenza"))

            End If
            ' Drops the local references once loading is done.
            FabbisogniElettrici = Nothing
            TrattoDistrib = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one error was found, the reverse of the usual sense. All fields
    ''' are checked so every fault is highlighted and reported at once, except a duplicate
    ''' description, which returns immediately.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim ret As Boolean = False
        Dim vNum As Single
        Dim nMaxValue As Double = 9999999

        ' Clears earlier messages and highlights so only the current errors remain.
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtBtrx.Background = Brushes.White
        txtLunghezza.Background = Brushes.White
        txtPortata.Background = Brushes.White
        txtPressione.Background = Brushes.White
        txtSuperficie.Background = Brushes.White
        txtWvn.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White
        txtDint.Background = Brushes.White
        txtConduttivita.Background = Brushes.White
        ' Restores a neutral grey border and the default thickness on the combos that a failed
        ' check widens to 4.
        cboAmbiente.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAmbiente.ClearValue(Control.BorderThicknessProperty)
        cboTipoCondotta.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoCondotta.ClearValue(Control.BorderThicknessProperty)
        cboClasse.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboClasse.ClearValue(Control.BorderThicknessProperty)

        ' Because comparison is case-insensitive, renaming "Tratto 1" to "tratto 1" counts as
        ' unchanged and skips the uniqueness check.
        If oldDesc <> txtDescrizione.Text Then
            If Not xml_check_descrizioneUnivoca(txtDescrizione.Text) Then
                ucMsg.NuovoMessaggio(0, "Descrizione del tratto già esistente!")
                txtDescrizione.Background = Brushes.Salmon
                ret = True
                Return ret
            End If
        End If

        If txtDescrizione.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ret = True
        End If


        If cboAmbiente.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l' Ambiente!")
            cboAmbiente.BorderBrush = Brushes.Salmon
            cboAmbiente.BorderThickness = New Thickness(4)
            ret = True
        End If


        ' For an unheated room the factor must lie between 0 and 1 inclusive: 0.7 passes, 1.2
        ' fails.
        If cboAmbiente.SelectedIndex = 1 Then
            vNum = LoadNum(txtBtrx.Text)
            If vNum < 0 Or vNum > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di correzione della temperatura!")
                txtBtrx.Background = Brushes.Salmon
                ret = True
            End If
        End If


        If cboTipoCondotta.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di condotta!")
            cboTipoCondotta.BorderBrush = Brushes.Salmon
            cboTipoCondotta.BorderThickness = New Thickness(4)
            ret = True
        End If


        If cboClasse.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare al Classe!")
            cboClasse.BorderBrush = Brushes.Salmon
            cboClasse.BorderThickness = New Thickness(4)
            ret = True
        End If
        ' Length and fan power accept 0, while flow rate, pressure and surface must be strictly
        ' positive; all are capped at 9,999,999.
        vNum = LoadNum(txtLunghezza.Text)
        If vNum < 0 Or vNum > nMaxValue Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Lunghezza!")
            txtLunghezza.Background = Brushes.Salmon
            ret = True
        End If
        vNum = LoadNum(txtPortata.Text)
        If vNum <= 0 Or vNum > nMaxValue Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Portata effettiva!")
            txtPortata.Background = Brushes.Salmon
            ret = True
        End If
        vNum = LoadNum(txtPressione.Text)
        If vNum <= 0 Or vNum > nMaxValue Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Pressione!")
            txtPressione.Background = Brushes.Salmon
            ret = True
        End If
        vNum = LoadNum(txtSuperficie.Text)
        If vNum <= 0 Or vNum > nMaxValue Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Superficie interna del condotto!")
            txtSuperficie.Background = Brushes.Salmon
            ret = True
        End If
        vNum = LoadNum(txtWvn.Text)
        If vNum < 0 Or vNum > nMaxValue Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza effettiva dei ventilatori!")
            txtWvn.Background = Brushes.Salmon
            ret = True
        End If

        ' Transmittance is checked for every origin except analytic (0), including no selection,
        ' and must lie in (0, 100]. The inner diameter and conductivity block below is checked for
        ' every origin except manual (1), so with no selection both blocks apply. The outer
        ' diameter is never checked.
        If cboOrigineDatiTrasmittanza.SelectedIndex <> 0 Then
            vNum = LoadNum(txtTrasmittanza.Text)
            If vNum <= 0 Or vNum > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Trasmittanza!")
                txtTrasmittanza.Background = Brushes.Salmon
                ret = True
            End If
        End If
        If cboOrigineDatiTrasmittanza.SelectedIndex <> 1 Then
            vNum = LoadNum(txtDint.Text)
            If vNum <= 0 Or vNum > nMaxValue Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Diametro interno!")
                txtDint.Background = Brushes.Salmon
                ret = True
            End If
            vNum = LoadNum(txtConduttivita.Text)
            If vNum <= 0 Or vNum > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività del materiale isolante!")
                txtConduttivita.Background = Brushes.Salmon
                ret = True
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Ensures the section node exists, creating "Immissione" or "Estrazione" when it is missing,
    ''' then rebuilds the segment from the form.
    ''' </summary>
    Private Sub SalvaXMLCanale()
        Dim TipoCondotta As Chilkat.Xml
        Dim Formato As Chilkat.Xml
        Dim Metodo As Chilkat.Xml
        Dim TrattoDistrib As Chilkat.Xml
        Dim CalcoloAnalitico As Chilkat.Xml
        Dim Ubiacazione As Chilkat.Xml
        Dim Ambiente As Chilkat.Xml
        Dim TrasmittanzaT As Chilkat.Xml
        Dim FabbisogniElettrici As Chilkat.Xml
        Dim OrigineDati As Chilkat.Xml

        If Not xmlCanaliVentilazione Is Nothing Then
            If xmlCanaliVentilazione.NumChildren > 0 Then
                If tipoCanale = 0 Then
                    If xmlCanaliVentilazione.HasChildWithTag("Immissione") Then
                        xmlDistrAria = xmlCanaliVentilazione.GetChildWithTag("Immissione")
                    Else
                        xmlDistrAria = xmlCanaliVentilazione.NewChild("Immissione", "")
                    End If
                Else
                    If xmlCanaliVentilazione.HasChildWithTag("Estrazione") Then
                        xmlDistrAria = xmlCanaliVentilazione.GetChildWithTag("Estrazione")
                    Else
                        xmlDistrAria = xmlCanaliVentilazione.NewChild("Estrazione", "")
                    End If
                End If
            Else
                If tipoCanale = 0 Then
                    xmlDistrAria = xmlCanaliVentilazione.NewChild("Immissione", "")
                Else
                    xmlDistrAria = xmlCanaliVentilazione.NewChild("Estrazione", "")
                End If
            End If
        End If


        If Not xmlDistrAria Is Nothing Then
            ' An existing segment is emptied and rebuilt so no stale child survives, and its guid
            ' attribute is kept; a new segment is created with the guid attribute set.
            TrattoDistrib = xmlDistrAria.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If Not TrattoDistrib Is Nothing Then
                If TrattoDistrib.NumChildren > 0 Then
                    TrattoDistrib.RemoveAllChildren()
                End If
            Else
                TrattoDistrib = xmlDistrAria.NewChild("Sottosistema", "")
                TrattoDistrib.AddAttribute("guid", selectedGuid)
            End If

            ' Every field is written whatever the current selections, so values in hidden rows
            ' such as btrx or the diameters are saved too. Combo codes are index + 1, so an empty
            ' combo is stored as 0.
            TrattoDistrib.NewChild("Descrizione", txtDescrizione.Text)
            TrattoDistrib.NewChild("Portata_Effettiva", ReplaceComma(txtPortata.Text))
            TipoCondotta = TrattoDistrib.NewChild("Tipo_Condotta", "")
            TipoCondotta.NewChild("Codice", cboTipoCondotta.SelectedIndex + 1)
            TipoCondotta.NewChild("Descrizione", cboTipoCondotta.Text)
            Formato = TrattoDistrib.NewChild("Classe", "")
            Formato.NewChild("Codice", cboClasse.SelectedIndex + 1)
            Formato.NewChild("Descrizione", cboClasse.Text)
            TrattoDistrib.NewChild("Pressione", ReplaceComma(txtPressione.Text))
            ' Stores the parent's visible text, which caricaDati later matches through
            ' SelectedValue.
            TrattoDistrib.NewChild("Riferimento", cboCanaliPadre.Text)
            TrattoDistrib.NewChild("Riferimento_Guid", GuidPadre)
            Metodo = TrattoDistrib.NewChild("Metodo_Di_Calcolo", "")

            Metodo.NewChild("Codice", cboMetodo.SelectedIndex + 1)
            Metodo.NewChild("Descrizione", cboMetodo.Text)

            CalcoloAnalitico = TrattoDistrib.NewChild("Calcolo_Analitico", "")

            Ubiacazione = CalcoloAnalitico.NewChild("Ubicazione", "")
            Ambiente = Ubiacazione.NewChild("Ambiente", "")
            Ambiente.NewChild("Codice", cboAmbiente.SelectedIndex + 1)
            Ambiente.NewChild("Descrizione", cboAmbiente.Text)
            Ubiacazione.NewChild("btrx", ReplaceComma(txtBtrx.Text))
            CalcoloAnalitico.NewChild("Lunghezza", ReplaceComma(txtLunghezza.Text))
            CalcoloAnalitico.NewChild("Superficie", ReplaceComma(txtSuperficie.Text))
            TrasmittanzaT = CalcoloAnalitico.NewChild("Trasmittanza_Termica", "")
            OrigineDati = TrasmittanzaT.NewChild("Origine_Dei_Dati", "")
            OrigineDati.NewChild("Codice", cboOrigineDatiTrasmittanza.SelectedIndex + 1)
            OrigineDati.NewChild("Descrizione", cboOrigineDatiTrasmittanza.Text)
            TrasmittanzaT.NewChild("Diametro_Interno", ReplaceComma(txtDint.Text))
            TrasmittanzaT.NewChild("Diametro_Esterno", ReplaceComma(txtDest.Text))
            TrasmittanzaT.NewChild("Conduttivita", ReplaceComma(txtConduttivita.Text))
            TrasmittanzaT.NewChild("Valore", ReplaceComma(txtTrasmittanza.Text))
            FabbisogniElettrici = TrattoDistrib.NewChild("Fabbisogni_Elettrici", "")
            FabbisogniElettrici.NewChild("Potenza", ReplaceComma(txtWvn.Text))
        End If
        TrattoDistrib = Nothing

    End Sub


#Region "gestione standard"

    ''' <summary>
    ''' Writes only when validation passes, then records the saved description as oldDesc so the
    ''' next validation does not treat the segment's own name as a duplicate.
    ''' </summary>
    Public Sub Salva()
        Dim ret As Boolean = Applica()
        If ret = True Then
            SalvaXMLCanale()
            oldDesc = txtDescrizione.Text
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Turns ValidateForm's "errors found" result into "form valid": True means the data may be
    ''' saved.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim ret As Boolean = False
        If Not ValidateForm() Then
            ret = True
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Clears the form without touching the XML; the stored segment stays as it was.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

#End Region

End Class
