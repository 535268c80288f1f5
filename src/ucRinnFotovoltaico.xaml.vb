' Backs a WPF form that edits one solar photovoltaic generation subsystem, stored as a Chilkat XML
' node in the project tree. On load it fills the combo boxes and resets every field. It then looks
' for a Sottosistema whose Tipo code is 2 under Riscaldamento_ACS/Generazione and, when one is
' found, copies its values into the controls. Selection handlers keep panel visibility, the peak
' power value, the ventilation factor and the twelve monthly reflectance choices in step, and the
' import button overwrites a few fields from a downloaded generator file. Salva runs ValidateForm
' and then rebuilds the node's children from the controls, while Azzera clears the form and
' detaches the node; Option Compare Text makes every string = comparison below case-insensitive,
' including the tag and code checks.
Option Compare Text

Imports MaterialDesignThemes.Wpf
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Callers set xmlElemento before the control loads and later call Salva, Applica or Azzera. The
''' handlers and the load and save routines all work through the shared xmlElemento, xmlGenera and
''' listOstruzioni.
''' </summary>
Public Class ucRinnFotovoltaico
    ''' <summary>
    ''' Set from outside before Loaded fires. It may be the Impianto node or the Riscaldamento_ACS
    ''' node, and impostaXmlGenera and SalvaXMLFotovoltaico can both move it down to
    ''' Riscaldamento_ACS, so after either call it may no longer point at what the caller passed.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' The Sottosistema node this form edits. Nothing means no stored subsystem was found:
    ''' caricaDati is skipped on load, the description uniqueness check is skipped, and the next
    ''' save appends a new Sottosistema with a fresh guid.
    ''' </summary>
    Private xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Rows of the obstruction grid. gestioneOstruzioni and caricaDati may replace the whole
    ''' collection, so each replacement is followed by rebinding grdDatiOstruzioni.ItemsSource;
    ''' otherwise the grid would keep showing the old instance.
    ''' </summary>
    Private listOstruzioni As New ObservableCollection(Of Ostruzione)
    ''' <summary>
    ''' Reflectance entries as "value - label" text. Their order defines the codes: a monthly
    ''' combo's index equals the list index, while cboRiflettanza has an extra first item, so its
    ''' index is the list index plus one.
    ''' </summary>
    Private listRiflettanza As List(Of String)

    ''' <summary>
    ''' Order matters here. The combos are filled before resettaDati selects indexes in them, and
    ''' the target node is located before caricaDati reads from it. The grid is bound last because
    ''' the reset and the load may each have replaced listOstruzioni.
    ''' </summary>
    Private Sub ucRinnFotovoltaico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()
        impostaXmlGenera()
        If xmlGenera IsNot Nothing Then
            caricaDati()
        End If
        grdDatiOstruzioni.ItemsSource = listOstruzioni
    End Sub

#Region "EVENTI UI"
    ''' <summary>
    ''' Opens the generator picker with tipoGeneratore 2, downloads the chosen generator's XML
    ''' export to a temporary file and loads it into the form. gChanged is set even when the dialog
    ''' is cancelled.
    ''' </summary>
    Private Sub btnImporta_Click(sender As Object, e As RoutedEventArgs) Handles btnImporta.Click

        Dim wndGeneratori As New wndGeneratori With {
            .tipoGeneratore = 2
        }
        If wndGeneratori.ShowDialog Then
            If wndGeneratori.generatoreSel IsNot Nothing Then
                Dim codice As String = wndGeneratori.generatoreSel.Codice
                ' The picker's Codice goes into the query string and also names the local file;
                ' for example, a code ABC is saved as ABC.xml in the MC folder under the temp
                ' path.
                Dim strUrl As String = urlArchivi() & "Generatori/Esporta.aspx?id=1&codice=" + codice
                Dim strFile As String = codice & ".xml"
                ' The MC subfolder is created on first use and left in place afterwards; only the
                ' downloaded file is deleted.
                Dim filelocaltest As String = IO.Path.GetTempPath & "MC\"
                If Not IO.Directory.Exists(filelocaltest) Then
                    IO.Directory.CreateDirectory(filelocaltest)
                End If
                ' When scaricaFile reports failure, nothing is loaded and nothing is deleted.
                If mFunctionXml.scaricaFile(strUrl, filelocaltest & strFile) Then
                    Dim xmlWeb As New Chilkat.Xml
                    xmlWeb.LoadXmlFile(filelocaltest & strFile)
                    ' When the loaded root is flagged as CDATA, the tree is decompressed with
                    ' UnzipTree before any child is read.
                    If xmlWeb.Cdata Then
                        xmlWeb.UnzipTree()
                    End If
                    ' An export with no child nodes leaves the form untouched. Otherwise the form
                    ' is reset first, so fields the import does not carry (surface, tilt, azimuth,
                    ' obstructions, monthly values) come back empty or at their defaults.
                    If xmlWeb.NumChildren > 0 Then
                        resettaDati()
                        cboSpecificaTecnica.SelectedIndex = 0
                        caricaDaImport(xmlWeb)
                    End If
                    If IO.File.Exists(filelocaltest & strFile) Then
                        IO.File.Delete(filelocaltest & strFile)
                    End If
                End If
            End If
            wndGeneratori.Close()
        End If
        gChanged = True
    End Sub

    ''' <summary>
    ''' Shared PreviewTextInput filter for the numeric text boxes. Input passes when its first
    ''' character is numeric or when it is a dot, a comma or a minus sign, and is blocked otherwise.
    ''' Both decimal separators are accepted; the save path sends these texts through ReplaceComma.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs) Handles txtAzimut.PreviewTextInput, txtFpv.PreviewTextInput, txtInclinazione.PreviewTextInput, txtInsManApr.PreviewTextInput, txtInsManAgo.PreviewTextInput, txtInsManDic.PreviewTextInput, txtInsManFeb.PreviewTextInput, txtInsManGen.PreviewTextInput, txtInsManGiu.PreviewTextInput, txtInsManLug.PreviewTextInput, txtInsManMag.PreviewTextInput, txtInsManMar.PreviewTextInput, txtInsManNov.PreviewTextInput, txtInsManOtt.PreviewTextInput, txtInsManSet.PreviewTextInput, txtPotenzaPiccoValore.PreviewTextInput, txtRisultApr.PreviewTextInput, txtRisultAgo.PreviewTextInput, txtRisultDic.PreviewTextInput, txtRisultFeb.PreviewTextInput, txtRisultGen.PreviewTextInput, txtRisultGiu.PreviewTextInput, txtRisultLug.PreviewTextInput, txtRisultMag.PreviewTextInput, txtRisultMar.PreviewTextInput, txtRisultNov.PreviewTextInput, txtRisultOtt.PreviewTextInput, txtRisultSet.PreviewTextInput, txtSuperficieApertura.PreviewTextInput
        If Char.IsNumber(e.Text, 0) OrElse e.Text = "." Or e.Text = "," Or e.Text = "-" Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub


    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged

    End Sub

    ''' <summary>
    ''' Index 0 (manual entry) shows only the monthly energy box. Index 1 (the UNI/TS option) shows
    ''' the peak power, ventilation factor and result boxes, and no selection hides all four.
    ''' ValidateForm tests these Visibility values to decide which checks apply, so visibility also
    ''' switches validation.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        If cboOrigineDati.SelectedIndex < 0 Then
            gboxInsManEnergia.Visibility = Visibility.Collapsed
            gboxPotenzaPicco.Visibility = Visibility.Collapsed
            gboxFpv.Visibility = Visibility.Collapsed
            gboxRisultati.Visibility = Visibility.Collapsed
        Else
            If cboOrigineDati.SelectedIndex = 0 Then
                gboxInsManEnergia.Visibility = Visibility.Visible
                gboxPotenzaPicco.Visibility = Visibility.Collapsed
                gboxFpv.Visibility = Visibility.Collapsed
                gboxRisultati.Visibility = Visibility.Collapsed
            Else
                gboxInsManEnergia.Visibility = Visibility.Collapsed
                gboxPotenzaPicco.Visibility = Visibility.Visible
                gboxFpv.Visibility = Visibility.Visible
                gboxRisultati.Visibility = Visibility.Visible
            End If
        End If

    End Sub


    Private Sub cboSuddivisione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSuddivisione.SelectionChanged

    End Sub

    ''' <summary>
    ''' Pushes the master reflectance choice into the twelve monthly combos through
    ''' cboRiflettanza_Cambio.
    ''' </summary>
    Private Sub cboRiflettanza_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRiflettanza.SelectionChanged
        cboRiflettanza_Cambio()
    End Sub

    ''' <summary>
    ''' Each monthly handler guards the master combo. If a month no longer equals the master index
    ''' minus one, the master falls back to index 0, manual entry. When cboRiflettanza_Cambio sets
    ''' the months to master minus one, the test passes and the master is left alone.
    ''' </summary>
    Private Sub cboRifletGen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletGen.SelectionChanged
        If cboRifletGen.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletFeb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletFeb.SelectionChanged
        If cboRifletFeb.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletMar_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletMar.SelectionChanged
        If cboRifletMar.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletApr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletApr.SelectionChanged
        If cboRifletApr.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletMag_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletMag.SelectionChanged
        If cboRifletMag.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletGiu_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletGiu.SelectionChanged
        If cboRifletGiu.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletLug_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletLug.SelectionChanged
        If cboRifletLug.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletAgo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletAgo.SelectionChanged
        If cboRifletAgo.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletSet.SelectionChanged
        If cboRifletSet.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletOtt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletOtt.SelectionChanged
        If cboRifletOtt.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletNov_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletNov.SelectionChanged
        If cboRifletNov.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub
    Private Sub cboRifletDic_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletDic.SelectionChanged
        If cboRifletDic.SelectedIndex <> cboRiflettanza.SelectedIndex - 1 Then
            cboRiflettanza.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Fires whenever the obstruction count changes, including when caricaDati sets it, and resizes
    ''' the row list to match.
    ''' </summary>
    Private Sub txtOstruzioni_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtOstruzioni.ValueChanged
        gestioneOstruzioni()
    End Sub

    ''' <summary>
    ''' On commit, commas in the cell text are turned into dots. The text then goes through LoadNum
    ''' and is written back in N02 format, which gives two decimals with the current culture's group
    ''' separators.
    ''' </summary>
    Private Sub grdDatiOstruzioni_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles grdDatiOstruzioni.CellEditEnding
        If TypeOf e.EditingElement Is TextBox Then
            Dim txt As TextBox = TryCast(e.EditingElement, TextBox)
            Dim val As String = txt.Text.Replace(",", ".")
            txt.Text = LoadNum(val).ToString("N02")
        End If
    End Sub

    ''' <summary>
    ''' Blocks any input that contains no digit, comma or dot. The minus sign is not in the set, so
    ''' negative values cannot be typed into the grid cells.
    ''' </summary>
    Private Sub grdDatiOstruzioni_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles grdDatiOstruzioni.PreviewTextInput
        Dim regex As New Regex("[0123456789,.]")
        If regex.IsMatch(e.Text) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Index 0 is manual: the module type row is collapsed and the value is editable. Index 1 shows
    ''' the module type row, locks the value and fills it from calcoloPotenzaDiPicco; with no module
    ''' type chosen this gives 0.000. No selection clears the module type and the value, keeps the
    ''' row shown and locks the value.
    ''' </summary>
    Private Sub cboPotenzaPicco_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPotenzaPicco.SelectionChanged
        Select Case cboPotenzaPicco.SelectedIndex
            Case 0
                grdPotenzaPicco.RowDefinitions(1).Height = New GridLength(0)
                txtPotenzaPiccoValore.IsEnabled = True
            Case 1
                grdPotenzaPicco.RowDefinitions(1).Height = GridLength.Auto
                txtPotenzaPiccoValore.IsEnabled = False
                txtPotenzaPiccoValore.Text = Format(calcoloPotenzaDiPicco, "0.000")
            Case Else
                cboTipologiaCollettore.SelectedIndex = -1
                grdPotenzaPicco.RowDefinitions(1).Height = GridLength.Auto
                txtPotenzaPiccoValore.Text = Nothing
                txtPotenzaPiccoValore.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Recomputes the peak power only in calculated mode, so a typed manual value is kept. Editing
    ''' the aperture surface does not trigger a recompute here; ValidateForm recalculates the value
    ''' at save time.
    ''' </summary>
    Private Sub cboTipologiaCollettore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipologiaCollettore.SelectionChanged
        If cboPotenzaPicco.SelectedIndex = 1 Then
            txtPotenzaPiccoValore.Text = Format(calcoloPotenzaDiPicco, "0.000")
        End If
    End Sub

    ''' <summary>
    ''' Maps the ventilation choice to a fixed factor in txtFpv: 0.70, 0.75 or 0.80 for indexes 0 to
    ''' 2, and blank with no selection. resettaDati disables txtFpv, so only this handler and the
    ''' loaders fill it.
    ''' </summary>
    Private Sub cboGradoVentilazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboGradoVentilazione.SelectionChanged
        Select Case cboGradoVentilazione.SelectedIndex
            Case 0
                txtFpv.Text = Format(0.7, "0.00")
            Case 1
                txtFpv.Text = Format(0.75, "0.00")
            Case 2
                txtFpv.Text = Format(0.8, "0.00")
            Case Else
                txtFpv.Text = Nothing
        End Select
    End Sub
#End Region

#Region "GESTIONE DATI UI"
    ''' <summary>
    ''' Finds the node to edit. Only the first Sottosistema under Generazione whose Tipo|Codice
    ''' equals 2 is taken, which is the code SalvaXMLFotovoltaico writes. If none matches, xmlGenera
    ''' stays Nothing and the form works as a new entry.
    ''' </summary>
    Private Sub impostaXmlGenera()
        If xmlElemento IsNot Nothing Then
            ' From here on xmlElemento is the Riscaldamento_ACS node when the plant has one. A
            ' plant without one stays as passed in, and SalvaXMLFotovoltaico creates the node.
            If xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
            End If
            If xmlElemento.Tag = "Riscaldamento_ACS" Then
                Dim xmlGenerazione = xmlElemento.GetChildWithTag("Generazione")
                If xmlGenerazione IsNot Nothing Then
                    Dim xmlSottosistema = xmlGenerazione.GetChildWithTag("Sottosistema")
                    ' The walk follows NextSibling from the first Sottosistema, so every later
                    ' sibling under Generazione is tested whatever its tag.
                    While xmlSottosistema IsNot Nothing
                        If mFunctionXml.XMLValueFromPath(xmlSottosistema, "Tipo|Codice") = "2" Then
                            xmlGenera = xmlSottosistema
                            Exit While
                        End If
                        xmlSottosistema = xmlSottosistema.NextSibling
                    End While
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills every combo. Each combo is cleared first, so repeated loads do not duplicate entries.
    ''' Item order matters because codes are saved as SelectedIndex + 1 and read back by subtracting
    ''' one.
    ''' </summary>
    Private Sub popolaCombo()
        '***** LISTA RIFLETTANZE *****
        listRiflettanza = New List(Of String)
        ' Format uses the current culture, so the number part of each label carries the culture's
        ' decimal separator. SalvaXMLFotovoltaico later splits each label at " - " and passes the
        ' number part through ReplaceComma.
        listRiflettanza.Add(Format(0.75, "0.00") & " - Neve (caduta di fresco o con film di ghiaccio)")
        listRiflettanza.Add(Format(0.07, "0.00") & " - Superfici acquose")
        listRiflettanza.Add(Format(0.14, "0.00") & " - Suolo (creta,marne)")
        listRiflettanza.Add(Format(0.04, "0.00") & " - Strade sterrate")
        listRiflettanza.Add(Format(0.07, "0.00") & " - Bosco di conifere d'inverno")
        listRiflettanza.Add(Format(0.26, "0.00") & " - Bosco in autunno/campi con raccolti maturi e piante")
        listRiflettanza.Add(Format(0.1, "0.00") & " - Asfalto invecchiato")
        listRiflettanza.Add(Format(0.22, "0.00") & " - Calcestruzzo invecchiato")
        listRiflettanza.Add(Format(0.3, "0.00") & " - Foglie morte")
        listRiflettanza.Add(Format(0.2, "0.00") & " - Erba secca")
        listRiflettanza.Add(Format(0.26, "0.00") & " - Erba verde")
        listRiflettanza.Add(Format(0.13, "0.00") & " - Tetti o terrazzi in bitume")
        listRiflettanza.Add(Format(0.2, "0.00") & " - Pietrisco")
        listRiflettanza.Add(Format(0.27, "0.00") & " - Superfici scure di edifici (mattoni scuri, vernici scure, ecc.)")
        listRiflettanza.Add(Format(0.6, "0.00") & " - Superfici chiare di edifici (mattoni chiari, vernici chiare, ecc.)")
        '*****************************
        cboSpecificaTecnica.Items.Clear()
        cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 ")

        cboUtilizzo.Items.Clear()
        ' Only the first three entries of gArrayUtilizzoGeneratore are added.
        For nI As Integer = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(nI))
        Next
        cboOrigineDati.Items.Clear()
        cboOrigineDati.Items.Add("Inserimento manuale")
        cboOrigineDati.Items.Add("UNI/TS 11300-4:2016 7.2")
        cboSuddivisione.Items.Clear()
        cboSuddivisione.Items.Add("Per numero di zone")
        cboSuddivisione.Items.Add("Per quote millesimali calcolate in base al fabbisogno termico")
        cboSuddivisione.Items.Add("Per quote millesimali inserite manualmente")
        ' The six module types are in the same order as the coefficients in calcoloPotenzaDiPicco,
        ' so index 0 pairs with 0.15 and index 5 with 0.095.
        cboTipologiaCollettore.Items.Clear()
        cboTipologiaCollettore.Items.Add("Silicio mono cristallino")
        cboTipologiaCollettore.Items.Add("Silicio multi cristallino")
        cboTipologiaCollettore.Items.Add("Film sottile di silicio amorfo")
        cboTipologiaCollettore.Items.Add("Altri strati di film sottile")
        cboTipologiaCollettore.Items.Add("Film sottile di diseleniuro di indio-rame-gallio (CIGS)")
        cboTipologiaCollettore.Items.Add("Film sottile di telluro di cadmio (CdTe)")
        ' Same order as the factors set in cboGradoVentilazione_SelectionChanged.
        cboGradoVentilazione.Items.Clear()
        cboGradoVentilazione.Items.Add("Moduli non ventilati")
        cboGradoVentilazione.Items.Add("Moduli moderatamente ventilati")
        cboGradoVentilazione.Items.Add("Moduli molto ventilati o con ventilazione forzata")
        cboRiflettanza.Items.Clear()
        ' This extra first item shifts every reflectance entry in this combo up by one compared
        ' with the monthly combos.
        cboRiflettanza.Items.Add("Inserimento manuale")
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRiflettanza.Items.Add(listRiflettanza(nI))
        Next
        cboRifletGen.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletGen.Items.Add(listRiflettanza(nI))
        Next
        cboRifletFeb.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletFeb.Items.Add(listRiflettanza(nI))
        Next
        cboRifletMar.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletMar.Items.Add(listRiflettanza(nI))
        Next
        cboRifletApr.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletApr.Items.Add(listRiflettanza(nI))
        Next
        cboRifletMag.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletMag.Items.Add(listRiflettanza(nI))
        Next
        cboRifletGiu.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletGiu.Items.Add(listRiflettanza(nI))
        Next
        cboRifletLug.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletLug.Items.Add(listRiflettanza(nI))
        Next
        cboRifletAgo.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletAgo.Items.Add(listRiflettanza(nI))
        Next
        cboRifletSet.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletSet.Items.Add(listRiflettanza(nI))
        Next
        cboRifletOtt.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletOtt.Items.Add(listRiflettanza(nI))
        Next
        cboRifletNov.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletNov.Items.Add(listRiflettanza(nI))
        Next
        cboRifletDic.Items.Clear()
        For nI As Integer = 0 To listRiflettanza.Count - 1
            cboRifletDic.Items.Add(listRiflettanza(nI))
        Next
        cboPotenzaPicco.Items.Clear()
        cboPotenzaPicco.Items.Add("Inserimento manuale")
        cboPotenzaPicco.Items.Add("UNI/TS 11300-4 Appendice C")
    End Sub

    ''' <summary>
    ''' Puts every control back to its starting state. Setting the selections raises their handlers,
    ''' so this also sets panel visibility, collapses the module type row and clears txtFpv as side
    ''' effects.
    ''' </summary>
    Private Sub resettaDati()
        cboSpecificaTecnica.SelectedIndex = 0
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = 3
        ' Origin index 1 shows the peak power, ventilation and result boxes through
        ' cboOrigineDati_SelectionChanged.
        cboOrigineDati.SelectedIndex = 1
        cboSuddivisione.SelectedIndex = -1

        txtSuperficieApertura.Text = ""
        txtInclinazione.Text = ""
        txtAzimut.Text = ""
        ' Master index 13 is list entry 12, the Pietrisco line with value 0.20. When this
        ' selection changes, cboRiflettanza_Cambio moves all twelve months to that entry.
        cboRiflettanza.SelectedIndex = 13

        ' ValueChanged does not fire when the count is already 0, so gestioneOstruzioni is also
        ' called directly to guarantee an empty list and collapsed grid rows.
        txtOstruzioni.Value = 0
        gestioneOstruzioni()

        txtInsManGen.Text = ""
        txtInsManFeb.Text = ""
        txtInsManMar.Text = ""
        txtInsManApr.Text = ""
        txtInsManMag.Text = ""
        txtInsManGiu.Text = ""
        txtInsManLug.Text = ""
        txtInsManAgo.Text = ""
        txtInsManSet.Text = ""
        txtInsManOtt.Text = ""
        txtInsManNov.Text = ""
        txtInsManDic.Text = ""
        gboxInsManEnergia.Visibility = Visibility.Collapsed

        ' Manual peak power mode collapses the module type row. The following clearing of
        ' cboTipologiaCollettore does not recompute anything because the mode is not 1.
        cboPotenzaPicco.SelectedIndex = 0
        txtPotenzaPiccoValore.Text = ""
        cboTipologiaCollettore.SelectedIndex = -1
        cboTipologiaCollettore.IsEnabled = True
        cboGradoVentilazione.SelectedIndex = -1
        txtFpv.Text = Nothing
        txtFpv.IsEnabled = False

        ' Results start at 0 rather than empty.
        txtRisultGen.Text = "0"
        txtRisultFeb.Text = "0"
        txtRisultMar.Text = "0"
        txtRisultApr.Text = "0"
        txtRisultMag.Text = "0"
        txtRisultGiu.Text = "0"
        txtRisultLug.Text = "0"
        txtRisultAgo.Text = "0"
        txtRisultSet.Text = "0"
        txtRisultOtt.Text = "0"
        txtRisultNov.Text = "0"
        txtRisultDic.Text = "0"

        panDati.Visibility = Visibility.Visible
    End Sub
#End Region

#Region " FUNZIONI ESTERNE"

    ''' <summary>
    ''' Only a real entry (an index above 0) is pushed to the months. Choosing manual entry leaves
    ''' the monthly choices as they are so they can be edited one by one. For example, master index
    ''' 5 sets every month to index 4.
    ''' </summary>
    Private Sub cboRiflettanza_Cambio()
        If cboRiflettanza.SelectedIndex > 0 Then
            cboRifletGen.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletFeb.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletMar.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletApr.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletMag.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletGiu.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletLug.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletAgo.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletSet.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletOtt.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletNov.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletDic.SelectedIndex = cboRiflettanza.SelectedIndex - 1
        End If
    End Sub


    ''' <summary>
    ''' Each call adds or removes as many rows as needed to match the count. A count of 0 replaces
    ''' the list and hides grid rows 1 and 2. The grid is rebound because the list object may have
    ''' been replaced.
    ''' </summary>
    Private Sub gestioneOstruzioni()
        If txtOstruzioni.Value = 0 Then
            listOstruzioni = New ObservableCollection(Of Ostruzione)
            grdDatiOstruzioni.ItemsSource = listOstruzioni

            grdOstruzioni.RowDefinitions(1).Height = New GridLength(0)
            grdOstruzioni.RowDefinitions(2).Height = New GridLength(0)
        Else

            ' Difference between the wanted and the current row count. With 3 rows and a count of
            ' 5, numDaAgg is 2 and the first loop adds two zero rows; with a count of 1 it is -2
            ' and the second loop removes the last two rows. A For loop whose upper bound is below
            ' 1 does not run, so only one of the loops acts.
            Dim numDaAgg As Integer = CInt(txtOstruzioni.Value - listOstruzioni.Count)
            For i As Integer = 1 To numDaAgg

                listOstruzioni.Add(New Ostruzione With {.AziScomp = 0, .AziAppa = 0, .Altezza = 0})
            Next
            For i As Integer = 1 To -numDaAgg
                listOstruzioni.RemoveAt(listOstruzioni.Count - 1)
            Next
            grdDatiOstruzioni.ItemsSource = listOstruzioni
            grdOstruzioni.RowDefinitions(1).Height = GridLength.Auto
            grdOstruzioni.RowDefinitions(2).Height = GridLength.Auto
        End If
    End Sub

    ''' <summary>
    ''' Peak power is a per-type coefficient times the aperture surface read with LoadNum. For
    ''' example, 20 in the surface box with multi-crystalline silicon (index 1) gives 0.13 × 20 =
    ''' 2.6, shown as 2.600. With no module type, Pp keeps its default of 0.
    ''' </summary>
    Private Function calcoloPotenzaDiPicco() As Double
        Dim Pp As Double
        Select Case cboTipologiaCollettore.SelectedIndex
            Case 0
                Pp = 0.15 * LoadNum(txtSuperficieApertura.Text)
            Case 1
                Pp = 0.13 * LoadNum(txtSuperficieApertura.Text)
            Case 2
                Pp = 0.06 * LoadNum(txtSuperficieApertura.Text)
            Case 3
                Pp = 0.035 * LoadNum(txtSuperficieApertura.Text)
            Case 4
                Pp = 0.105 * LoadNum(txtSuperficieApertura.Text)
            Case 5
                Pp = 0.095 * LoadNum(txtSuperficieApertura.Text)
        End Select
        Return Pp
    End Function

    ''' <summary>
    ''' Fills the fields an imported generator carries. Order matters because each selection raises
    ''' a handler that writes a computed peak power or a fixed ventilation factor. The imported
    ''' ValorePotenza and ValoreFPV are assigned after those selections, so the imported values are
    ''' what stay in the boxes.
    ''' </summary>
    Private Sub caricaDaImport(xmlImport As Chilkat.Xml)

        cboSpecificaTecnica.SelectedIndex = 0
        txtDescrizione.Text = mFunctionXml.XMLValueFromPath(xmlImport, "Descrizione")
        ' Forces the calculated origin so the peak power and ventilation boxes filled below are
        ' visible.
        cboOrigineDati.SelectedIndex = 1

        ' ODatiPotenzaPicco is used as the index directly, while TipoModulo and GradoVentilazione
        ' are stored one-based and reduced by one.
        cboPotenzaPicco.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlImport, "ODatiPotenzaPicco"))
        cboTipologiaCollettore.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlImport, "TipoModulo")) - 1
        ' Commas become dots before LoadNum. The number is then assigned to Text by default
        ' conversion, not with the fixed formats that caricaDati uses.
        txtPotenzaPiccoValore.Text = LoadNum(Replace(mFunctionXml.XMLValueFromPath(xmlImport, "ValorePotenza"), ",", "."))
        cboGradoVentilazione.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlImport, "GradoVentilazione")) - 1
        txtFpv.Text = LoadNum(Replace(mFunctionXml.XMLValueFromPath(xmlImport, "ValoreFPV"), ",", "."))

    End Sub

    ''' <summary>
    ''' Copies the stored subsystem into the controls, turning every one-based code into a
    ''' SelectedIndex by subtracting one. The master reflectance is set before the months, so
    ''' cboRiflettanza_Cambio first aligns all months and the stored monthly codes then override
    ''' them. Any month that differs resets the master to manual entry.
    ''' </summary>
    Private Sub caricaDati()

        Dim xmlAppo As Chilkat.Xml

        cboSpecificaTecnica.SelectedIndex = 0
        txtDescrizione.Text = mFunctionXml.XMLValueFromPath(xmlGenera, "Descrizione")

        cboUtilizzo.SelectedIndex = 3

        ' A stored code that yields -1 (code 0 or missing) falls back to the first suddivisione
        ' option.
        cboSuddivisione.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlGenera, "Suddivisione|Codice")) - 1
        If cboSuddivisione.SelectedIndex = -1 Then
            cboSuddivisione.SelectedIndex = 0
        End If

        ' FindChild looks only at direct children. Without a Fotovoltaico node, only the
        ' description and the suddivisione are loaded.
        Dim xmlSolare As Chilkat.Xml = xmlGenera.FindChild("Fotovoltaico")
        If xmlSolare IsNot Nothing Then

            cboOrigineDati.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlSolare, "Origine_Dei_Dati|Codice")) - 1

            ' Surface uses F2 (two decimals, no group separators); tilt and azimuth use N02.
            txtSuperficieApertura.Text = LoadNum(mFunctionXml.XMLValueFromPath(xmlSolare, "Dati_Modulo|Superficie")).ToString("F2")
            txtInclinazione.Text = LoadNum(mFunctionXml.XMLValueFromPath(xmlSolare, "Dati_Modulo|Inclinazione")).ToString("N02")
            txtAzimut.Text = LoadNum(mFunctionXml.XMLValueFromPath(xmlSolare, "Dati_Modulo|Azimut")).ToString("N02")
            Dim xmlDatiComuni As Chilkat.Xml = xmlSolare.FindChild("Irradianza")
            If xmlDatiComuni IsNot Nothing Then
                Dim xmlRiflettanza As Chilkat.Xml = xmlDatiComuni.FindChild("Riflettanza")
                If xmlRiflettanza IsNot Nothing Then
                    ' Example: a stored master code of 14 gives index 13, and
                    ' cboRiflettanza_Cambio sets every month to 12. If the stored January code is
                    ' then 5, January becomes 4, which differs from 12 and switches the master to
                    ' manual entry.
                    cboRiflettanza.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlRiflettanza, "Origine_Dei_Dati|Codice")) - 1
                    ' From here on, xmlRiflettanza is the Codice child, whose attributes, named by
                    ' gMonthDesc, hold one reflectance code per month.
                    xmlRiflettanza = xmlRiflettanza.FindChild("Codice")
                    cboRifletGen.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(0))) - 1
                    cboRifletFeb.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(1))) - 1
                    cboRifletMar.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(2))) - 1
                    cboRifletApr.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(3))) - 1
                    cboRifletMag.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(4))) - 1
                    cboRifletGiu.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(5))) - 1
                    cboRifletLug.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(6))) - 1
                    cboRifletAgo.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(7))) - 1
                    cboRifletSet.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(8))) - 1
                    cboRifletOtt.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(9))) - 1
                    cboRifletNov.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(10))) - 1
                    cboRifletDic.SelectedIndex = LoadNum(xmlRiflettanza.GetAttrValue(gMonthDesc(11))) - 1

                End If
                xmlDatiComuni = xmlDatiComuni.FindChild("Ostruzioni")
                If xmlDatiComuni IsNot Nothing Then
                    ' Setting the count raises ValueChanged, which adds or removes rows in the
                    ' current list. The list is then rebuilt from the stored Ostruzione nodes, so
                    ' only the stored rows remain.
                    txtOstruzioni.Value = LoadNum(mFunctionXml.XMLValueFromPath(xmlDatiComuni, "Numero_Ostruzioni"))
                    ' The variable is reused to walk the Ostruzione siblings. SalvaXMLFotovoltaico
                    ' writes them after Numero_Ostruzioni, so starting from the first one the walk
                    ' reaches each of them.
                    xmlRiflettanza = xmlDatiComuni.FindChild("Ostruzione")
                    listOstruzioni = New ObservableCollection(Of Ostruzione)
                    While xmlRiflettanza IsNot Nothing
                        Dim tOstruzione As New Ostruzione
                        tOstruzione.AziScomp = LoadNum(mFunctionXml.XMLValueFromPath(xmlRiflettanza, "Azimut_Scomparire"))
                        tOstruzione.AziAppa = LoadNum(mFunctionXml.XMLValueFromPath(xmlRiflettanza, "Azimut_Apparire"))
                        tOstruzione.Altezza = LoadNum(mFunctionXml.XMLValueFromPath(xmlRiflettanza, "Altezza"))
                        listOstruzioni.Add(tOstruzione)
                        xmlRiflettanza = xmlRiflettanza.NextSibling
                    End While
                    ' Rebinding is needed because the collection was just replaced.
                    grdDatiOstruzioni.ItemsSource = listOstruzioni
                End If
            End If
            ' The origin was set earlier in this method, so this branch follows the stored origin
            ' code. Manual entry reads the typed monthly energy; the other origin reads module
            ' data, peak power and monthly results.
            If cboOrigineDati.SelectedIndex = 0 Then
                xmlDatiComuni = xmlSolare.FindChild("Energia_Elettrica_Prodotta")
                If xmlDatiComuni IsNot Nothing Then
                    txtInsManGen.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(0))).ToString("N02")
                    txtInsManFeb.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(1))).ToString("N02")
                    txtInsManMar.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(2))).ToString("N02")
                    txtInsManApr.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(3))).ToString("N02")
                    txtInsManMag.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(4))).ToString("N02")
                    txtInsManGiu.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(5))).ToString("N02")
                    txtInsManLug.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(6))).ToString("N02")
                    txtInsManAgo.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(7))).ToString("N02")
                    txtInsManSet.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(8))).ToString("N02")
                    txtInsManOtt.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(9))).ToString("N02")
                    txtInsManNov.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(10))).ToString("N02")
                    txtInsManDic.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(11))).ToString("N02")
                End If
            Else
                ' The module type is selected before the ventilation grade and the peak power
                ' origin, and the stored values are assigned after them, so values the handlers
                ' compute are overwritten by the stored ones.
                xmlDatiComuni = xmlSolare.FindChild("Dati_Modulo")
                If xmlDatiComuni IsNot Nothing Then
                    cboTipologiaCollettore.SelectedIndex = LoadNum(mFunctionXml.XMLValueFromPath(xmlDatiComuni, "Tipologia|Codice")) - 1
                    cboGradoVentilazione.SelectedIndex = Val(mFunctionXml.XMLValueFromPath(xmlDatiComuni, "Grado_Ventilazione|Codice")) - 1
                End If
                ' SearchForTag with Nothing searches the subtree below Fotovoltaico from its
                ' start, not only the direct children.
                xmlDatiComuni = xmlSolare.SearchForTag(Nothing, "Sistema")
                If xmlDatiComuni IsNot Nothing Then
                    xmlAppo = xmlDatiComuni.SearchForTag(Nothing, "Potenza_Picco")
                    If xmlAppo IsNot Nothing Then
                        cboPotenzaPicco.SelectedIndex = Val(mFunctionXml.XMLValueFromPath(xmlAppo, "Origine_Dei_Dati|Codice")) - 1
                        txtPotenzaPiccoValore.Text = LoadNum(mFunctionXml.XMLValueFromPath(xmlAppo, "Valore")).ToString("F3")
                        ' Efficienza sits under Sistema next to Potenza_Picco, which is where
                        ' SalvaXMLFotovoltaico writes it. Assigning it after the ventilation
                        ' selection replaces the fixed factor that handler wrote.
                        txtFpv.Text = LoadNum(xmlDatiComuni.GetChildContent("Efficienza")).ToString
                    End If
                End If
                xmlDatiComuni = xmlSolare.SearchForTag(Nothing, "Energia_Elettrica_Prodotta")
                If xmlDatiComuni IsNot Nothing Then
                    txtRisultGen.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(0))).ToString("F2")
                    txtRisultFeb.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(1))).ToString("F2")
                    txtRisultMar.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(2))).ToString("F2")
                    txtRisultApr.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(3))).ToString("F2")
                    txtRisultMag.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(4))).ToString("F2")
                    txtRisultGiu.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(5))).ToString("F2")
                    txtRisultLug.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(6))).ToString("F2")
                    txtRisultAgo.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(7))).ToString("F2")
                    txtRisultSet.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(8))).ToString("F2")
                    txtRisultOtt.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(9))).ToString("F2")
                    txtRisultNov.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(10))).ToString("F2")
                    txtRisultDic.Text = LoadNum(xmlDatiComuni.GetAttrValue(gMonthDesc(11))).ToString("F2")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one check fails, the reverse of Applica. Earlier highlights and
    ''' messages are cleared first. Every check then runs, so all problems are reported together,
    ''' each adding a message and a salmon highlight.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim ret As Boolean = False
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtSuperficieApertura.Background = Brushes.White
        txtInclinazione.Background = Brushes.White
        txtAzimut.Background = Brushes.White
        txtPotenzaPiccoValore.Background = Brushes.White

        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.ClearValue(Control.BorderThicknessProperty)
        cboPotenzaPicco.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPotenzaPicco.ClearValue(Control.BorderThicknessProperty)
        cboTipologiaCollettore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipologiaCollettore.ClearValue(Control.BorderThicknessProperty)
        cboGradoVentilazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboGradoVentilazione.ClearValue(Control.BorderThicknessProperty)

        ' An empty description is an error. Otherwise the description of an existing node must
        ' pass xml_check_descrizioneGenerazione, which receives the node's guid attribute along
        ' with the text.
        If txtDescrizione.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ret = True
        ElseIf xmlGenera IsNot Nothing Then
            If mFunctionXml.xml_check_descrizioneGenerazione(txtDescrizione.Text, xmlGenera.GetAttrValue("guid")) = False Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                ret = True
            End If
        End If
        If cboOrigineDati.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati dell'erogazione!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            ret = True
        End If

        ' A surface below 1 is rejected, for example 0.5. For a valid surface, any peak power mode
        ' other than manual gets its value recomputed here, because editing the surface alone does
        ' not refresh it.
        Dim Superficie As Single = LoadNum(txtSuperficieApertura.Text)
        If Superficie < 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Superficie di captazione dell'impianto fotovoltaico!")
            txtSuperficieApertura.Background = Brushes.Salmon
            ret = True
        Else
            If cboPotenzaPicco.SelectedIndex <> 0 Then
                txtPotenzaPiccoValore.Text = calcoloPotenzaDiPicco.ToString("F3")
            End If
        End If

        ' Superficie is reused as a Single holder for the other checks. Tilt must not be negative.
        Superficie = LoadNum(txtInclinazione.Text)
        If Superficie < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l' Inclinazione (angolo fra pannello e terreno)!")
            txtInclinazione.Background = Brushes.Salmon
            ret = True
        End If

        ' Azimuth must lie between -180 and 180 inclusive: 180 passes and 180.5 fails.
        Superficie = LoadNum(txtAzimut.Text)
        If Superficie < -180 Or Superficie > 180 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l' Azimut (angolo tra pannello e sud)!")
            txtAzimut.Background = Brushes.Salmon
            ret = True
        End If

        ' Peak power checks apply only while the box is visible, which
        ' cboOrigineDati_SelectionChanged ties to origin index 1.
        If gboxPotenzaPicco.Visibility = Visibility.Visible Then
            If cboPotenzaPicco.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati Potenza di picco dell'impianto fotovoltaico!")
                cboPotenzaPicco.BorderBrush = Brushes.Salmon
                cboPotenzaPicco.BorderThickness = New Thickness(4)
                ret = True
            End If
            ' Row 1 being Auto means cboPotenzaPicco_SelectionChanged has shown the module type
            ' row, in calculated mode or with no origin chosen; only then is a module type
            ' required.
            If grdPotenzaPicco.RowDefinitions(1).Height = GridLength.Auto Then
                If cboTipologiaCollettore.SelectedIndex < 0 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il Tipo di modulo!")
                    cboTipologiaCollettore.BorderBrush = Brushes.Salmon
                    cboTipologiaCollettore.BorderThickness = New Thickness(4)
                    ret = True
                End If
            End If
            Superficie = LoadNum(txtPotenzaPiccoValore.Text)
            If Superficie < 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Valore di Potenza di picco dell'impianto fotovoltaico!")
                txtPotenzaPiccoValore.Background = Brushes.Salmon
                ret = True
            End If
        End If

        ' A ventilation grade is required only while the ventilation box is visible.
        If gboxFpv.Visibility = Visibility.Visible Then
            If cboGradoVentilazione.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Grado di ventilazione dei modul!")
                cboGradoVentilazione.BorderBrush = Brushes.Salmon
                cboGradoVentilazione.BorderThickness = New Thickness(4)
                ret = True
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes the form into xmlGenera, creating the node when none exists. An existing node has all
    ''' its child nodes removed and rebuilt in a fixed order, so any other child previously stored
    ''' under it is dropped.
    ''' </summary>
    Private Sub SalvaXMLFotovoltaico()

        Dim xmlRinn As Chilkat.Xml
        Dim xmlTemp As Chilkat.Xml
        Dim xmlAppo As Chilkat.Xml

        Dim xmlCopy As New Chilkat.Xml


        ' New node path: when xmlElemento is the Impianto node, Riscaldamento_ACS is reused or
        ' created under it. Generazione is then reused or created in the same way, and a new
        ' Sottosistema carrying a guid attribute is appended.
        If xmlGenera Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    'sono nel caso di nuovo generatore
                    If Not xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Generazione") Then
                    xmlTemp = xmlElemento.GetChildWithTag("Generazione")
                Else
                    xmlTemp = xmlElemento.NewChild("Generazione", "")
                End If

                ' NewChild appends, so any other Sottosistema already under Generazione stays in
                ' place before the new one.
                xmlGenera = xmlTemp.NewChild("Sottosistema", "")
                xmlGenera.AddAttribute("guid", common.getGUID)
            End If
        Else
            xmlGenera.RemoveAllChildren
        End If

        ' Tipo goes to position 0 and Specifica_Tecnica_Calcolo right after it, so these are the
        ' first two children. Tipo code 2 is what impostaXmlGenera looks for on the next load.
        xmlTemp = xmlGenera.NewChildBefore(0, "Tipo", Nothing)
        xmlTemp.NewChild("Codice", "2")
        xmlTemp.NewChild("Descrizione", "Solare fotovoltaico")
        xmlTemp = xmlGenera.NewChildAfter(0, "Specifica_Tecnica_Calcolo", Nothing)
        xmlTemp.NewChild("Codice", cboSpecificaTecnica.SelectedIndex + 1)
        xmlTemp.NewChild("Descrizione", cboSpecificaTecnica.Text)

        ' Built from a literal and inserted after the second child, so it becomes the third.
        ' xmlCopy is replaced by a fresh node below.
        xmlCopy.LoadXml("<Intervento_generatore_successivo><Codice>1</Codice><Descrizione>Automatico</Descrizione></Intervento_generatore_successivo>")
        xmlGenera.InsertChildTreeAfter(1, xmlCopy)


        ' Validation rejects a missing origin before Salva gets here. With no origin, only the
        ' three leading children would be written.
        If cboOrigineDati.SelectedIndex <> -1 Then

            ' xmlCopy is a detached holder for the Riflettanza and Ostruzioni trees. It is built
            ' once and later passed to XMLCopyChildTree with the new Irradianza node in either
            ' branch.
            xmlCopy = New Chilkat.Xml
            xmlRinn = xmlCopy.NewChild("Riflettanza", Nothing)
            xmlAppo = xmlRinn.NewChild("Origine_Dei_Dati", Nothing)
            xmlAppo.NewChild("Codice", cboRiflettanza.SelectedIndex + 1)
            xmlAppo.NewChild("Descrizione", cboRiflettanza.Text)
            xmlAppo = xmlRinn.NewChild("Codice", Nothing)
            xmlTemp = xmlRinn.NewChild("Valore", Nothing)
            xmlRinn = xmlRinn.NewChild("Descrizione", Nothing)

            ' For each month, the code (index + 1), the number part and the label part of the
            ' combo text are written as attributes named by gMonthDesc. For example, a month on
            ' "0.26 - Erba verde" at index 10 yields code 11, a value from "0.26" via
            ' ReplaceComma, and the label "Erba verde". This relies on each month holding a list
            ' entry whose text has exactly one " - ".
            Dim aDati() As String
            aDati = Split(cboRifletGen.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(0), cboRifletGen.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(0), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(0), aDati(1))
            aDati = Split(cboRifletFeb.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(1), cboRifletFeb.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(1), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(1), aDati(1))
            aDati = Split(cboRifletMar.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(2), cboRifletMar.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(2), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(2), aDati(1))
            aDati = Split(cboRifletApr.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(3), cboRifletApr.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(3), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(3), aDati(1))
            aDati = Split(cboRifletMag.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(4), cboRifletMag.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(4), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(4), aDati(1))
            aDati = Split(cboRifletGiu.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(5), cboRifletGiu.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(5), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(5), aDati(1))
            aDati = Split(cboRifletLug.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(6), cboRifletLug.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(6), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(6), aDati(1))
            aDati = Split(cboRifletAgo.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(7), cboRifletAgo.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(7), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(7), aDati(1))
            aDati = Split(cboRifletSet.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(8), cboRifletSet.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(8), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(8), aDati(1))
            aDati = Split(cboRifletOtt.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(9), cboRifletOtt.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(9), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(9), aDati(1))
            aDati = Split(cboRifletNov.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(10), cboRifletNov.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(10), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(10), aDati(1))
            aDati = Split(cboRifletDic.Text, " - ")
            xmlAppo.AddAttribute(gMonthDesc(11), cboRifletDic.SelectedIndex + 1)
            xmlTemp.AddAttribute(gMonthDesc(11), mFunctionXml.ReplaceComma(aDati(0)))
            xmlRinn.AddAttribute(gMonthDesc(11), aDati(1))

            ' Numero_Ostruzioni comes from the spinner, followed by one Ostruzione per list row in
            ' list order.
            xmlRinn = xmlCopy.NewChild("Ostruzioni", Nothing)
            xmlRinn.NewChild("Numero_Ostruzioni", txtOstruzioni.Value.ToString)
            For nI As Integer = 0 To listOstruzioni.Count - 1
                xmlAppo = xmlRinn.NewChild("Ostruzione", Nothing)
                xmlAppo.NewChild("Azimut_Scomparire", mFunctionXml.ReplaceComma(listOstruzioni(nI).AziScomp.ToString))
                xmlAppo.NewChild("Azimut_Apparire", mFunctionXml.ReplaceComma(listOstruzioni(nI).AziAppa.ToString))
                xmlAppo.NewChild("Altezza", mFunctionXml.ReplaceComma(listOstruzioni(nI).Altezza.ToString))
            Next

            ' Descrizione, Utilizzo and Suddivisione follow the three leading children. Utilizzo
            ' always gets code 3 whatever cboUtilizzo shows; only its description comes from the
            ' combo.
            xmlGenera.NewChild("Descrizione", txtDescrizione.Text)
            xmlTemp = xmlGenera.NewChild("Utilizzo", Nothing) 'aggiunto 18/01/2023
            xmlTemp.NewChild("Codice", "3")
            xmlTemp.NewChild("Descrizione", cboUtilizzo.Text)


            ' The suddivisione code is SelectedIndex + 1, which caricaDati reads back by
            ' subtracting one.
            xmlTemp = xmlGenera.NewChild("Suddivisione", Nothing)
            xmlTemp.NewChild("Codice", cboSuddivisione.SelectedIndex + 1)
            xmlTemp.NewChild("Descrizione", cboSuddivisione.Text)

            Dim xmlSolare As Chilkat.Xml = xmlGenera.NewChild("Fotovoltaico", Nothing)
            xmlTemp = xmlSolare.NewChild("Origine_Dei_Dati", Nothing)
            xmlTemp.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
            xmlTemp.NewChild("Descrizione", cboOrigineDati.Text)

            ' Surface, tilt and azimuth are saved as typed text passed through ReplaceComma, not
            ' re-parsed.
            xmlRinn = xmlSolare.NewChild("Dati_Modulo", Nothing)
            xmlRinn.NewChild("Superficie", mFunctionXml.ReplaceComma(txtSuperficieApertura.Text))
            xmlRinn.NewChild("Inclinazione", mFunctionXml.ReplaceComma(txtInclinazione.Text))
            xmlRinn.NewChild("Azimut", mFunctionXml.ReplaceComma(txtAzimut.Text))

            ' Manual origin stores the typed monthly energy. The other origin extends Dati_Modulo
            ' and adds Sistema and the monthly results. Both branches write Irradianza from
            ' xmlCopy.
            If cboOrigineDati.SelectedIndex = 0 Then
                xmlTemp = xmlSolare.NewChild("Irradianza", Nothing)
                mFunctionXml.XMLCopyChildTree(xmlCopy, xmlTemp)

                xmlTemp = xmlSolare.NewChild("Energia_Elettrica_Prodotta", Nothing)
                xmlTemp.AddAttribute(gMonthDesc(0), mFunctionXml.ReplaceComma(txtInsManGen.Text))
                xmlTemp.AddAttribute(gMonthDesc(1), mFunctionXml.ReplaceComma(txtInsManFeb.Text))
                xmlTemp.AddAttribute(gMonthDesc(2), mFunctionXml.ReplaceComma(txtInsManMar.Text))
                xmlTemp.AddAttribute(gMonthDesc(3), mFunctionXml.ReplaceComma(txtInsManApr.Text))
                xmlTemp.AddAttribute(gMonthDesc(4), mFunctionXml.ReplaceComma(txtInsManMag.Text))
                xmlTemp.AddAttribute(gMonthDesc(5), mFunctionXml.ReplaceComma(txtInsManGiu.Text))
                xmlTemp.AddAttribute(gMonthDesc(6), mFunctionXml.ReplaceComma(txtInsManLug.Text))
                xmlTemp.AddAttribute(gMonthDesc(7), mFunctionXml.ReplaceComma(txtInsManAgo.Text))
                xmlTemp.AddAttribute(gMonthDesc(8), mFunctionXml.ReplaceComma(txtInsManSet.Text))
                xmlTemp.AddAttribute(gMonthDesc(9), mFunctionXml.ReplaceComma(txtInsManOtt.Text))
                xmlTemp.AddAttribute(gMonthDesc(10), mFunctionXml.ReplaceComma(txtInsManNov.Text))
                xmlTemp.AddAttribute(gMonthDesc(11), mFunctionXml.ReplaceComma(txtInsManDic.Text))
            Else
                ' xmlRinn still points at Dati_Modulo, so Tipologia and Grado_Ventilazione become
                ' its children, which are the paths caricaDati reads.
                xmlTemp = xmlRinn
                xmlRinn = xmlTemp.NewChild("Tipologia", Nothing)
                xmlRinn.NewChild("Codice", cboTipologiaCollettore.SelectedIndex + 1)
                xmlRinn.NewChild("Descrizione", cboTipologiaCollettore.Text)

                xmlRinn = xmlTemp.NewChild("Grado_Ventilazione", Nothing)
                xmlRinn.NewChild("Codice", cboGradoVentilazione.SelectedIndex + 1)
                xmlRinn.NewChild("Descrizione", cboGradoVentilazione.Text)

                xmlTemp = xmlSolare.NewChild("Irradianza", Nothing)
                mFunctionXml.XMLCopyChildTree(xmlCopy, xmlTemp)

                ' Efficienza is written under Sistema beside Potenza_Picco, where caricaDati reads
                ' it back.
                xmlTemp = xmlSolare.NewChild("Sistema", Nothing)
                xmlRinn = xmlTemp.NewChild("Potenza_Picco", Nothing)
                Dim xmlGFPVAppo As Chilkat.Xml = xmlRinn.NewChild("Origine_Dei_Dati", Nothing)
                xmlGFPVAppo.NewChild("Codice", cboPotenzaPicco.SelectedIndex + 1)
                xmlGFPVAppo.NewChild("Descrizione", cboPotenzaPicco.Text)
                xmlRinn.NewChild("Valore", mFunctionXml.ReplaceComma(txtPotenzaPiccoValore.Text))
                xmlTemp.NewChild("Efficienza", mFunctionXml.ReplaceComma(txtFpv.Text))

                xmlTemp = xmlSolare.NewChild("Energia_Elettrica_Prodotta", Nothing)
                xmlTemp.AddAttribute(gMonthDesc(0), mFunctionXml.ReplaceComma(txtRisultGen.Text))
                xmlTemp.AddAttribute(gMonthDesc(1), mFunctionXml.ReplaceComma(txtRisultFeb.Text))
                xmlTemp.AddAttribute(gMonthDesc(2), mFunctionXml.ReplaceComma(txtRisultMar.Text))
                xmlTemp.AddAttribute(gMonthDesc(3), mFunctionXml.ReplaceComma(txtRisultApr.Text))
                xmlTemp.AddAttribute(gMonthDesc(4), mFunctionXml.ReplaceComma(txtRisultMag.Text))
                xmlTemp.AddAttribute(gMonthDesc(5), mFunctionXml.ReplaceComma(txtRisultGiu.Text))
                xmlTemp.AddAttribute(gMonthDesc(6), mFunctionXml.ReplaceComma(txtRisultLug.Text))
                xmlTemp.AddAttribute(gMonthDesc(7), mFunctionXml.ReplaceComma(txtRisultAgo.Text))
                xmlTemp.AddAttribute(gMonthDesc(8), mFunctionXml.ReplaceComma(txtRisultSet.Text))
                xmlTemp.AddAttribute(gMonthDesc(9), mFunctionXml.ReplaceComma(txtRisultOtt.Text))
                xmlTemp.AddAttribute(gMonthDesc(10), mFunctionXml.ReplaceComma(txtRisultNov.Text))
                xmlTemp.AddAttribute(gMonthDesc(11), mFunctionXml.ReplaceComma(txtRisultDic.Text))
            End If
        End If
        ' Runs after the node is complete, on every save, including the save that creates a new
        ' node.
        gSolareFotovoltaico(xmlGenera) 'aggiunto 18/01/2023
    End Sub
#End Region

#Region "Funzioni Pubbliche"
    ''' <summary>
    ''' Saves only when Applica reports a valid form. On failure, the messages left by ValidateForm
    ''' stay on screen and the XML is not touched.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLFotovoltaico()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' True when the form passes validation, the opposite of what ValidateForm returns.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim ret As Boolean = False
        If ValidateForm() = False Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The form is reset and the node is detached from the project tree. xmlGenera is cleared, so
    ''' the next save adds a new sottosistema.
    ''' </summary>
    Public Sub Azzera()
        ' xmlElemento is left where impostaXmlGenera or the last save moved it, so the next save
        ' creates the new Sottosistema under that same node.
        resettaDati()
        If xmlGenera IsNot Nothing Then
            xmlGenera.RemoveFromTree()
            xmlGenera = Nothing
        End If
    End Sub
#End Region

End Class
