' Edits a transparent building component whose layout is single, inner/outer pair, or with an
' outer glass, as chosen by cboTipo, and stores it as a Chilkat XML node. Loaded sets the Italian
' culture, wires events from the verification control and the first embedded ucSerramento, calls
' Inizializza to fill the combos and rebuild the four-row result list, then calls LeggiTrasparente
' if xNodoTrasp is set. Salva runs Applica, which validates through ValidateField, computes
' transmittances in CalcoliKappaFinestre and CalcoloUwInGriglia and refreshes the checks; only on
' success does SalvaTrasparente rewrite the node through Salvaxml and raise
' AggiornaElementoTrasparente. Salvaxml and LeggiTrasparente mirror each other: combo codes are
' saved as index plus one, and both pass the same slot numbers to the ucSerramento writers and
' readers. Under Option Compare Text the = comparisons on strings here ignore case.
Option Compare Text

Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Chilkat

Public Class ucTrasparente
    ''' <summary>
    ''' Node to load when the control loads; Loaded reads it only if it is not Nothing, so it must
    ''' be assigned before the control enters the visual tree.
    ''' </summary>
    Public xNodoTrasp As Chilkat.Xml

    ''' <summary>
    ''' Raised by SalvaTrasparente with the Struttura node that Salvaxml has just filled, so a
    ''' listener can refresh its own view of that node.
    ''' </summary>
    Public Event AggiornaElementoTrasparente(xn As Chilkat.Xml)

    ''' <summary>
    ''' Taken from the loaded node's guid attribute and written back unchanged by Salvaxml, so
    ''' SalvaTrasparente can find and replace the same Struttura node instead of adding a new one.
    ''' </summary>
    Private GuidTrasparente As String
    ''' <summary>
    ''' First window editor, hosted in grdSerramento1; its emissivity, frame and Rsi/Rse events are
    ''' the ones handled here, and its RSi/RSe are pushed whenever the surface resistances change.
    ''' </summary>
    Private ucserr1 As New ucSerramento
    ''' <summary>
    ''' Second editor, hosted in grdSerramento2 and used only for cboTipo 1 or 2; for index 2 it is
    ''' switched to coupled mode with Accoppiata(True).
    ''' </summary>
    Private ucserr2 As New ucSerramento
    ''' <summary>
    ''' Result rows bound to grdResult and addressed by position everywhere: 0 transmittance (RUw),
    ''' 1 resistance (RRw), 2 added resistance (RRWagg), 3 total (RUtot); initResult must keep this
    ''' order.
    ''' </summary>
    Private lstResult As New ObjectModel.ObservableCollection(Of RisultatoComponente)
    ''' <summary>
    ''' Set when the grid editor's TextBox loses keyboard focus; tells grdResult_CellEditEnding to
    ''' commit textValue instead of the editor's current text, then it is cleared.
    ''' </summary>
    Private focusChanged As Boolean
    ''' <summary>
    ''' Upper-cased editor text captured by KeyboardLostFocus at the moment focus left the editor.
    ''' </summary>
    Private textValue As String
    Private Sub ucTrasparente_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Setting it-IT on the thread and on the control's Language makes number-to-text
        ' conversions and bindings use a comma decimal separator, which the grid edit handlers and
        ' the numeric key filter also account for.
        Dim cult As CultureInfo = New CultureInfo("it-IT")
        Thread.CurrentThread.CurrentUICulture = cult
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture
        Me.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' nasconde il tab relativo alle verifiche termo-igrometriche se regular
        If Not regularPROVersion Then
            ' Without the PRO version the verification control and its companion grid are
            ' collapsed; the verification and summer-power sections of save and load test the same
            ' flag.
            ucVerificheTrasparenti.Visibility = Windows.Visibility.Collapsed
            grdVuota.Visibility = Windows.Visibility.Collapsed
        End If

        'Nasconde il Tab Carrier in versione invernale
        TabCarrier.Visibility = Windows.Visibility.Collapsed
        ' Collapsed first so a false gCalcoloEstivo leaves the Carrier tab hidden.
        If gCalcoloEstivo Then TabCarrier.Visibility = Windows.Visibility.Visible

        'richiamo la user per le varifiche
        ucVerificheTrasparenti.Inizializza("Trasparenti")
        ' Loaded can run more than once, so each handler is removed before being added, leaving
        ' exactly one subscription per event.
        RemoveHandler ucVerificheTrasparenti.LeggiTrasmittanza, AddressOf LeggiTrasmittanzaTrasparenti
        RemoveHandler ucVerificheTrasparenti.LeggiVerificheIgro, AddressOf LeggiVIgroTrasparenti
        RemoveHandler ucVerificheTrasparenti.MostraNascondiTAB, AddressOf MostraNascondiTab
        RemoveHandler ucserr1.RecuperaEmissivita, AddressOf CaricaEmissivita
        RemoveHandler ucserr1.AbilitaEmissivita, AddressOf AbilitaEmissivita
        RemoveHandler ucserr1.AbilitaTelaio, AddressOf AbilitaTelaioC
        AddHandler ucVerificheTrasparenti.LeggiTrasmittanza, AddressOf LeggiTrasmittanzaTrasparenti
        AddHandler ucVerificheTrasparenti.LeggiVerificheIgro, AddressOf LeggiVIgroTrasparenti
        AddHandler ucVerificheTrasparenti.MostraNascondiTAB, AddressOf MostraNascondiTab
        AddHandler ucserr1.RecuperaEmissivita, AddressOf CaricaEmissivita
        AddHandler ucserr1.AbilitaEmissivita, AddressOf AbilitaEmissivita
        AddHandler ucserr1.AbilitaTelaio, AddressOf AbilitaTelaioC
        ucVerificheTrasparenti.tpComponente = "Trasparente"
        'richiamo la UC serramento
        Inizializza()

        ' Inizializza has already reset the combos and recreated lstResult, so loading fills a
        ' clean form; without a node the form stays at its defaults.
        If Not xNodoTrasp Is Nothing Then
            LeggiTrasparente(xNodoTrasp)
        End If
    End Sub

    'abilita solo i numeric button
    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As TextCompositionEventArgs)

        ' Only the first character of the composed text is tested; Handled = True swallows the
        ' input, so anything other than a digit, '.' or ',' never reaches the box.
        If Char.IsNumber(e.Text, 0) Or e.Text = "." Or e.Text = "," Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills default surface resistances for the chosen orientation: 0 gives 0.13/0.04, 1 gives
    ''' 0.10/0.04, 2 gives 0.17/0.04, 3 gives 0.13/0.13, and 4 or 5 blank both for manual entry.
    ''' Doubles become text with the it-IT culture, e.g. 0.13 shows as "0,13".
    ''' </summary>
    Private Sub cboGiacitura_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboGiacitura.SelectionChanged
        Select Case cboGiacitura.SelectedIndex
            Case 0
                txtRsi.Text = 0.13
                txtRse.Text = 0.04
            Case 3
                txtRsi.Text = 0.13
                txtRse.Text = 0.13
            Case 2
                txtRsi.Text = 0.17
                txtRse.Text = 0.04
            Case 1
                txtRsi.Text = 0.1
                txtRse.Text = 0.04
            Case 4
                txtRsi.Text = ""
                txtRse.Text = ""
            Case 5
                txtRsi.Text = ""
                txtRse.Text = ""
        End Select
        ' Pushed to ucserr1 at once, because the text boxes' LostFocus handlers do not fire on
        ' programmatic text changes.
        ucserr1.RSi = LoadNum(txtRsi.Text)
        ucserr1.RSe = LoadNum(txtRse.Text)
    End Sub

    ''' <summary>
    ''' Index 0 means the component is described through the embedded window editors and results are
    ''' computed, so the result grid and second results box are disabled; any other index enables
    ''' them for direct entry.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        NascondiDaOrigine()
        If cboOrigineDati.SelectedIndex = 0 Then
            grdResult.IsEnabled = False
            GBoxRisultati2.IsEnabled = False
        Else
            grdResult.IsEnabled = True
            GBoxRisultati2.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Changing the layout type re-runs the visibility logic so the matching editors and result
    ''' boxes appear.
    ''' </summary>
    Private Sub cboTipo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipo.SelectionChanged
        NascondiDaOrigine()
    End Sub

    ''' <summary>
    ''' Index 0 (table source) shows rows 1 and 2 of the closure grid and enables the table button;
    ''' index 1 collapses both rows to zero height and disables it.
    ''' </summary>
    Private Sub cboOrigineDatiTapparelle_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTapparelle.SelectionChanged
        Select Case cboOrigineDatiTapparelle.SelectedIndex
            Case 0
                grdChiusurePresenti.RowDefinitions(1).Height = GridLength.Auto
                grdChiusurePresenti.RowDefinitions(2).Height = GridLength.Auto
                btnRes.IsEnabled = True
            Case 1
                grdChiusurePresenti.RowDefinitions(1).Height = New GridLength(0.0)
                grdChiusurePresenti.RowDefinitions(2).Height = New GridLength(0.0)
                btnRes.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' The closure section is visible only while chkChiusure is checked; Salvaxml and
    ''' LeggiTrasparente also skip closure data when it is unchecked.
    ''' </summary>
    Private Sub chkChiusure_Checked(sender As Object, e As RoutedEventArgs) Handles chkChiusure.Checked
        grdChiusurePresenti.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub chkChiusure_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkChiusure.Unchecked
        grdChiusurePresenti.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Index 0 shows the glass table row and enables btnGgl, index 1 collapses the row and disables
    ''' the button; Inizializza defaults to 1.
    ''' </summary>
    Private Sub cmbOrigineGgln_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineGgln.SelectionChanged
        Select Case cmbOrigineGgln.SelectedIndex
            Case 0
                grdApporti.RowDefinitions(1).Height = GridLength.Auto
                btnGgl.IsEnabled = True
            Case 1
                grdApporti.RowDefinitions(1).Height = New GridLength(0.0)
                btnGgl.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' The file name ends with htm, so the modal branch always runs. On OK, ValoreP is split on
    ''' "?mci?" into the resistance value, the closure type index and the permeability index.
    ''' </summary>
    Private Sub btnRes_Click(sender As Object, e As RoutedEventArgs) Handles btnRes.Click

        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-1_Prospetto_B4.htm"
        If frm.NomeFile.EndsWith("htm") Then
            If frm.ShowDialog Then

                Dim res() As String = Split(frm.ValoreP.ToString, "?mci?")

                ' txtDR is written first, but setting the two indices fires their SelectionChanged
                ' handlers, which recompute txtDR from SelezionaResistenzaTermica_ProspettoC4; the
                ' lookup value wins whenever an index actually changes.
                txtDR.Text = LoadNum(res(0))
                cboTipotapparella.SelectedIndex = res(1)
                cboPermeabilita.SelectedIndex = res(2)
            End If
        Else
            frm.Show()
        End If


    End Sub

    ''' <summary>
    ''' Same dialog pattern for the glass table: the result carries the Ggl value and the glass type
    ''' index.
    ''' </summary>
    Private Sub btnGgl_Click(sender As Object, e As RoutedEventArgs) Handles btnGgl.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-1_Prospetto_B5.htm"
        If frm.NomeFile.EndsWith("htm") Then
            If frm.ShowDialog Then

                Dim res() As String = Split(frm.ValoreP.ToString, "?mci?")

                ' Setting cboTipoVetro fires its handler, which replaces txtggl with the fixed
                ' value for that index; the dialog's value only survives when the index is
                ' unchanged.
                txtggl.Text = LoadNum(res(0))
                cboTipoVetro.SelectedIndex = res(1)
            End If
        Else
            frm.Show()
        End If
    End Sub

    Private Sub cboTipoVetro_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoVetro.SelectionChanged
        If cboTipoVetro.SelectedIndex <> -1 Then
            ' Choose is 1-based, hence SelectedIndex + 1; e.g. index 2 picks "0.67", turned into
            ' "0,67" under it-IT. An index above 5 makes Choose return Nothing.
            txtggl.Text = LoadNum(Choose(cboTipoVetro.SelectedIndex + 1, "0.85", "0.75", "0.67", "0.7", "0.5", "0.75"))
        End If
    End Sub

    Private Sub cboTipotapparella_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipotapparella.SelectionChanged
        ' Both combos feed the same lookup, so txtDR follows whichever changed last, paired with
        ' the other combo's current index.
        txtDR.Text = SelezionaResistenzaTermica_ProspettoC4(cboTipotapparella.SelectedIndex, cboPermeabilita.SelectedIndex)
    End Sub

    Private Sub cboPermeabilita_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPermeabilita.SelectionChanged
        txtDR.Text = SelezionaResistenzaTermica_ProspettoC4(cboTipotapparella.SelectedIndex, cboPermeabilita.SelectedIndex)
    End Sub

    Private Sub grdResult_Loaded(sender As Object, e As RoutedEventArgs) Handles grdResult.Loaded
        ' Fixed height for the first column header row of the FlexGrid.
        grdResult.ColumnHeaders.Rows(0).Height = 30
    End Sub

    ''' <summary>
    ''' The FlexGrid text editor arrives wrapped in a Border; its inner TextBox is hooked so a focus
    ''' loss during editing can be detected, and the flag is cleared for the new edit.
    ''' </summary>
    Private Sub grdResult_PrepareCellForEdit(sender As Object, e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdResult.PrepareCellForEdit
        If TypeOf e.Editor Is Border Then
            Dim txtBox As TextBox = TryCast(TryCast(e.Editor, Border).Child, TextBox)
            focusChanged = False
            AddHandler txtBox.LostKeyboardFocus, AddressOf KeyboardLostFocus
        End If


    End Sub

    Private Sub grdResult_CellEditEnding(sender As Object, e As C1.WPF.FlexGrid.CellEditEventArgs) Handles grdResult.CellEditEnding
        If TypeOf e.Editor Is Border Then
            Dim txtBox As TextBox = TryCast(TryCast(e.Editor, Border).Child, TextBox)

            ' If focus left the editor, the text captured then is committed, otherwise the current
            ' text; in both cases dots become commas so the value parses under it-IT, e.g. "1.25"
            ' is committed as "1,25".
            If focusChanged Then
                txtBox.Text = textValue.Replace(".", ",")
                focusChanged = False
            Else
                txtBox.Text = txtBox.Text.Replace(".", ",")
            End If
        End If
    End Sub

    Private Sub KeyboardLostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If TypeOf e.OldFocus Is TextBox Then
            Dim txt As TextBox = TryCast(e.OldFocus, TextBox)
            ' Upper-casing leaves digits and separators as typed; the flag makes the next
            ' CellEditEnding use this text.
            textValue = txt.Text.ToUpper
            focusChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Only ucserr1 receives the resistances here; ucserr2 gets them when CalcoliKappaFinestre runs
    ''' for the inner/outer layout.
    ''' </summary>
    Private Sub txtRsi_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtRsi.LostFocus
        ucserr1.RSi = LoadNum(txtRsi.Text)
    End Sub

    Private Sub txtRse_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtRse.LostFocus
        ucserr1.RSe = LoadNum(txtRse.Text)
    End Sub

    ''' <summary>
    ''' Sizes and opens the surface resistance table. On OK the second field of ValoreP, after empty
    ''' parts are dropped, becomes Rsi and Rse is fixed at 0.04; ucserr1 sees them only after a
    ''' LostFocus, CaricaRsiRse or CalcoliKappaFinestre.
    ''' </summary>
    Private Sub btnRsi_Click(sender As Object, e As RoutedEventArgs) Handles btnRsi.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "10077-1_Tabella_A1.htm"
        frm.dimensionaFrm()
        If frm.ShowDialog Then
            Dim valore As String = frm.ValoreP
            If valore <> "" Then
                Dim split() As String = valore.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)
                txtRsi.Text = LoadNum(split(1))
                txtRse.Text = 0.04
            End If
        End If

    End Sub

    Private Sub txtid_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtid.GotFocus
        txtid.SelectAll()
    End Sub

    Private Sub txtid_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtid.LostFocus
        ' Codes are kept upper-case; converting on leave normalises whatever was typed or pasted.
        txtid.Text = UCase(txtid.Text)
    End Sub

    'nasconde il tab igro
    Public Sub MostraNascondiTab(mostra As Boolean)
        ' Raised by ucVerificheTrasparenti and called by LeggiTrasparente; showing the tab also
        ' sets the moisture control's component type to 1, the same value Inizializza uses.
        If mostra Then
            TabVIgro.Visibility = Windows.Visibility.Visible
            vIgroTrasparenti.tipoComponente = 1

        Else
            TabVIgro.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Handler for ucserr1.RecuperaEmissivita; the Single is written into the editable combo as
    ''' text in the current culture, so it need not match a listed item.
    ''' </summary>
    Public Sub CaricaEmissivita(emiss As Single)
        cboEmiss.Text = emiss
    End Sub
    ''' <summary>
    ''' Handler for ucserr1.AbilitaEmissivita: any non-zero value enables the combo, 0 disables it.
    ''' </summary>
    Public Sub AbilitaEmissivita(abilita As Single)
        cboEmiss.IsEnabled = Not abilita = 0
    End Sub

    ''' <summary>
    ''' Handler for ucserr1.AbilitaTelaio: the first flag enables the metal-frame box, the second
    ''' sets its check state.
    ''' </summary>
    Private Sub AbilitaTelaioC(chk As Boolean, ValChk As Boolean)
        chkTelaio.IsEnabled = chk
        chkTelaio.IsChecked = IIf(ValChk, True, False)
    End Sub

    ''' <summary>
    ''' Writes the form into xn. Attributes are cleared first but children are only appended, so the
    ''' caller must empty the node beforehand, as SalvaTrasparente does. Each combo is saved as
    ''' SelectedIndex + 1, so no selection (-1) is stored as 0 and reads back as -1.
    ''' </summary>
    Public Sub Salvaxml(xn As Chilkat.Xml)

        xn.RemoveAllAttributes()
        xn.AddAttribute("id", txtid.Text)
        xn.AddAttribute("guid", GuidTrasparente)
        xn.AddAttribute("Tipo_Di_Componente", "Trasparente")
        xn.NewChild("Descrizione", txtdescr.Text)
        xn.NewChild("Descrizione1", txtprovenienza.Text)

        Dim x1 As Chilkat.Xml
        x1 = xn.NewChild("Tipo_Di_Componente", "")
        x1.NewChild("Codice", "2")
        x1.NewChild("Descrizione", "Trasparente")

        Dim x2 As Chilkat.Xml
        x2 = xn.NewChild("Dati_Componente", "")
        Dim x3 As Chilkat.Xml
        x3 = x2.NewChild("Tipo_Serramento", "")
        x3.NewChild("Codice", cboTipo.SelectedIndex + 1)
        x3.NewChild("Descrizione", cboTipo.Text)

        ' The frame distance is written only for the two-element layouts; LeggiTrasparente reads
        ' it under the same condition.
        If cboTipo.SelectedIndex <> 0 Then
            x2.NewChild("Distanza", ReplaceComma(txtDistTelai.Text))
        End If

        x3 = x2.NewChild("Origine_Dei_Dati", "")
        x3.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
        x3.NewChild("Descrizione", cboOrigineDati.Text)

        x3 = x2.NewChild("Giacitura", "")
        x3.NewChild("Codice", cboGiacitura.SelectedIndex + 1)
        x3.NewChild("Descrizione", cboGiacitura.Text)

        x2.NewChild("Rsi", ReplaceComma(txtRsi.Text))
        x2.NewChild("Rse", ReplaceComma(txtRse.Text))

        x3 = x2.NewChild("Verifiche", "")

        ' The orientation used for the transmittance check is saved only while that check is on,
        ' and LeggiTrasparente restores it under the same condition.
        If ucVerificheTrasparenti.tglTrasmittanza.IsChecked Then x3.NewChild("Giacitura", ucVerificheTrasparenti.cboVerificaCome.SelectedItem)
        x3.NewChild("Trasmittanza_Termica", IIf(ucVerificheTrasparenti.tglTrasmittanza.IsChecked, "True", "False"))
        x3.NewChild("Verifica_Igrometrica", IIf(ucVerificheTrasparenti.tglVIgrometrica.IsChecked, "True", "False"))

        ' Window editor data are written only when data come from the editors. Slots: single
        ' layout uses 1, inner/outer uses 2 and 3, outer-glass uses 2 and 4; LeggiXML must be
        ' called with the same numbers.
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                Select Case cboTipo.SelectedIndex
                    Case 0
                        ucserr1.CreaXML(x2, 1)
                    Case 1
                        ucserr1.CreaXML(x2, 2)
                        ucserr2.CreaXML(x2, 3)
                    Case 2
                        ucserr1.CreaXML(x2, 2)
                        ucserr2.CreaXML(x2, 4)
                End Select

        End Select

        Dim x4 As Chilkat.Xml
        x4 = x2.NewChild("Resistenza_Termica_Aggiuntiva", "")

        x4.NewChild("Tapparelle_Presenti", IIf(chkChiusure.IsChecked, "True", "False"))
        ' Closure data are written only when closures are present; type and permeability codes
        ' only for the table source (index 0), while F_Shut and the added resistance are always
        ' written in that case.
        If chkChiusure.IsChecked Then

            Dim x5 As Chilkat.Xml
            x5 = x4.NewChild("Origine_Dei_Dati", "")
            x5.NewChild("Codice", cboOrigineDatiTapparelle.SelectedIndex + 1)
            x5.NewChild("Descrizione", cboOrigineDatiTapparelle.Text)

            Select Case cboOrigineDatiTapparelle.SelectedIndex
                Case 0
                    Dim x6 As Chilkat.Xml
                    x6 = x4.NewChild("Tipo_Chiusura", "")
                    x6.NewChild("Codice", cboTipotapparella.SelectedIndex + 1)
                    x6.NewChild("Descrizione", cboTipotapparella.Text)

                    Dim x7 As Chilkat.Xml
                    x7 = x4.NewChild("Permeabilita_Chiusura", "")
                    x7.NewChild("Codice", cboPermeabilita.SelectedIndex + 1)
                    x7.NewChild("Descrizione", cboPermeabilita.Text)

                Case 1

            End Select

            x4.NewChild("F_Shut", ReplaceComma(txtfshut.Text))
            x4.NewChild("Resistenza_Termica_Addizionale", ReplaceComma(txtDR.Text))
        End If

        Dim x8 As Chilkat.Xml
        x8 = x2.NewChild("Apporti_Solari", "")
        x8.NewChild("Emissivita_Superficie_Esterna", ReplaceComma(cboEmiss.Text))

        Dim x9 As Chilkat.Xml
        x9 = x8.NewChild("Origine_Dei_Dati", "")
        x9.NewChild("Codice", cmbOrigineGgln.SelectedIndex + 1)
        x9.NewChild("Descrizione", cmbOrigineGgln.Text)

        ' Glass type code is written only for table source index 0; Ggl is written in every case.
        Select Case cmbOrigineGgln.SelectedIndex
            Case 0
                Dim x10 As Chilkat.Xml
                x10 = x8.NewChild("Tipo_Vetro", "")
                x10.NewChild("Codice", cboTipoVetro.SelectedIndex + 1)
                x10.NewChild("Descrizione", cboTipoVetro.Text)
        End Select

        x8.NewChild("Ggl", ReplaceComma(txtggl.Text))
        ' Summer power flags exist only in the PRO version, matching the conditional read in
        ' LeggiTrasparente.
        If regularPROVersion Then
            x8 = x2.NewChild("Potenza_Estiva", "")
            x8.NewChild("Telaio_Metallico", IIf(chkTelaio.IsChecked, "True", "False"))
            x8.NewChild("Con_Schermo", IIf(chkSchermoInterno.IsChecked, "True", "False"))
        End If


        x4 = x2.NewChild("Output", "")
        Dim ciclo As Integer
        ' ciclo sets how many output blocks the loop writes: index 0 or 2 gives one pass (i = 2),
        ' index 1 gives two (i = 2 and 3). With no type selected ciclo stays 0 and the loop does
        ' not run.
        Select Case cboTipo.SelectedIndex
            Case 0
                ciclo = 2
            Case 1
                ciclo = 3
            Case 2
                ciclo = 2
        End Select


        For i = 2 To ciclo
            Select Case cboTipo.SelectedIndex
                Case 0
                    Dim x11 As Chilkat.Xml
                    x11 = x4.NewChild("Serramento", "")
                    x11.NewChild("Ag", ReplaceComma(txtRAg.Text))
                    x11.NewChild("Af", ReplaceComma(txtRAf.Text))
                    x11.NewChild("Ap", ReplaceComma(txtRAp.Text))
                    x11.NewChild("Lg", ReplaceComma(txtRLg.Text))
                    x11.NewChild("Kg", ReplaceComma(txtRUg.Text))
                    x11.NewChild("Kf", ReplaceComma(txtRUf.Text))
                    x11.NewChild("Kp", ReplaceComma(txtRUp.Text))
                    x11.NewChild("Kl", ReplaceComma(txtRPg.Text))
                    ' Kw of the first block comes from result row 0, not from txtRUw1.
                    x11.NewChild("Kw", ReplaceComma(lstResult(0).Valore.ToString))

                Case 1, 2
                    If i = 2 Then
                        Dim x11 As Chilkat.Xml
                        x11 = x4.NewChild("Serramento_Interno", "")
                        x11.NewChild("Ag", ReplaceComma(txtRAg.Text))
                        x11.NewChild("Af", ReplaceComma(txtRAf.Text))
                        x11.NewChild("Ap", ReplaceComma(txtRAp.Text))
                        x11.NewChild("Lg", ReplaceComma(txtRLg.Text))
                        x11.NewChild("Kg", ReplaceComma(txtRUg.Text))
                        x11.NewChild("Kf", ReplaceComma(txtRUf.Text))
                        x11.NewChild("Kp", ReplaceComma(txtRUp.Text))
                        x11.NewChild("Kl", ReplaceComma(txtRPg.Text))
                        x11.NewChild("Kw", ReplaceComma(lstResult(0).Valore.ToString))
                    End If

                    If i = 3 Then
                        Dim x11 As Chilkat.Xml
                        x11 = x4.NewChild("Serramento_Esterno", "")
                        x11.NewChild("Ag", ReplaceComma(txtRAg2.Text))
                        x11.NewChild("Af", ReplaceComma(txtRAf2.Text))
                        x11.NewChild("Ap", ReplaceComma(txtRAp2.Text))
                        x11.NewChild("Lg", ReplaceComma(txtRLg2.Text))
                        x11.NewChild("Kg", ReplaceComma(txtRUg2.Text))
                        x11.NewChild("Kf", ReplaceComma(txtRUf2.Text))
                        x11.NewChild("Kp", ReplaceComma(txtRUp2.Text))
                        x11.NewChild("Kl", ReplaceComma(txtRPg2.Text))
                        ' The outer block's Kw comes from txtRUw2, which CalcoliKappaFinestre
                        ' fills for the inner/outer layout.
                        x11.NewChild("Kw", ReplaceComma(txtRUw2.Text))

                    End If
            End Select
        Next

        ' Totals are taken from lstResult by position, following the order fixed in initResult.
        x4.NewChild("Resistenza", ReplaceComma(lstResult(1).Valore.ToString))
        x4.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(0).Valore.ToString))
        x4.NewChild("Resistenza_Termica_Aggiuntiva", ReplaceComma(lstResult(2).Valore.ToString))
        x4.NewChild("Trasmittanza_Totale", ReplaceComma(lstResult(3).Valore.ToString))

        If ucVerificheTrasparenti.tglTrasmittanza.IsChecked Then
            Dim x5 As Chilkat.Xml
            x5 = x4.NewChild("Verifica_Trasmittanza", "")
            x5.NewChild("Limite_Di_Legge", ReplaceComma(ucVerificheTrasparenti.lblTLim.Text))
            x5.NewChild("Verifica", ucVerificheTrasparenti.lblVTrasm.Text)

            ' The glass check is skipped for the inner/outer layout; otherwise it is written when
            ' ControlloEsistenzaVerificavetri returns True, reusing the limit and outcome of the
            ' transmittance check.
            If cboTipo.SelectedIndex <> 1 Then
                If ControlloEsistenzaVerificavetri() Then
                    x5 = x4.NewChild("Verifica_Vetri", "")
                    x5.NewChild("Limite_Di_Legge", ReplaceComma(ucVerificheTrasparenti.lblTLim.Text))
                    x5.NewChild("Verifica", ucVerificheTrasparenti.lblVTrasm.Text)
                End If
            End If
        End If


        ' Moisture check data are appended under Dati_Componente by the moisture control itself.
        If ucVerificheTrasparenti.tglVIgrometrica.IsChecked Then vIgroTrasparenti.SalvaXmlVerificaIgrometrica(x2)

    End Sub

    ''' <summary>
    ''' Fills the form from a saved node in the order Salvaxml writes it. Order matters because
    ''' setting combos fires their SelectionChanged handlers: cboTipo and cboOrigineDati come first
    ''' so the right editors are shown, and each combo is set before the text its handler would
    ''' overwrite.
    ''' </summary>
    Private Sub LeggiTrasparente(xnt As Chilkat.Xml)
        GuidTrasparente = xnt.GetAttrValue("guid")
        txtid.Text = xnt.GetAttrValue("id")
        txtdescr.Text = XMLValueFromPath(xnt, "Descrizione")
        txtprovenienza.Text = XMLValueFromPath(xnt, "Descrizione1")

        Dim x2 As Chilkat.Xml
        x2 = xnt.FindChild("Dati_Componente")
        ' Setting cboTipo runs NascondiDaOrigine; the stored code minus one restores the index.
        cboTipo.SelectedIndex = LoadNum(XMLValueFromPath(x2, "Tipo_Serramento|Codice")) - 1
        If cboTipo.SelectedIndex <> 0 Then txtDistTelai.Text = LoadNum(XMLValueFromPath(x2, "Distanza"))

        cboOrigineDati.SelectedIndex = XMLValueFromPath(x2, "Origine_Dei_Dati|Codice") - 1

        ' A missing orientation node leaves no selection, which ValidateField then reports before
        ' any save.
        If XMLPointerToPath(x2, "Giacitura") Is Nothing Then
            cboGiacitura.SelectedIndex = -1
        Else
            cboGiacitura.SelectedIndex = XMLValueFromPath(x2, "Giacitura|Codice") - 1
        End If


        ' Read after cboGiacitura because its handler overwrites txtRsi and txtRse with defaults;
        ' these lines restore the saved values.
        txtRsi.Text = LoadNum(XMLValueFromPath(xnt, "Dati_Componente|Rsi"))
        txtRse.Text = LoadNum(XMLValueFromPath(xnt, "Dati_Componente|Rse"))

        If regularPROVersion Then
            ' Verification state is restored only in the PRO version; the comparison with "True"
            ' ignores case under Option Compare Text.
            ucVerificheTrasparenti.tglTrasmittanza.IsChecked = IIf(XMLValueFromPath(x2, "Verifiche|Trasmittanza_Termica") = "True", True, False)


            ' necessaria caricare label prima di chiamare il clicl del tglTrasmittanza
            If ucVerificheTrasparenti.tglTrasmittanza.IsChecked Then

                ucVerificheTrasparenti.cboVerificaCome.SelectedItem = XMLValueFromPath(x2, "Verifiche|Giacitura")
                Dim v As String = XMLValueFromPath(x2, "Output|Verifica_Trasmittanza|Verifica")

                ucVerificheTrasparenti.EllTrasm.Visibility = Windows.Visibility.Visible
                ' One icon shows for "Positiva" or "Negativa"; any other stored outcome hides
                ' both.
                ucVerificheTrasparenti.icoTrasmGreen.Visibility = IIf(v = "Positiva", Windows.Visibility.Visible, Windows.Visibility.Hidden)
                ucVerificheTrasparenti.icoTrasmRed.Visibility = IIf(v = "Negativa", Windows.Visibility.Visible, Windows.Visibility.Hidden)
                ucVerificheTrasparenti.lblT.Visibility = Windows.Visibility.Visible
                ucVerificheTrasparenti.lblTMin.Visibility = Windows.Visibility.Visible
                ucVerificheTrasparenti.lblTLim.Visibility = Windows.Visibility.Visible

                ucVerificheTrasparenti.lblT.Text = LoadNum(XMLValueFromPath(x2, "Output|Trasmittanza_Totale"))
                ucVerificheTrasparenti.lblTLim.Text = LoadNum(XMLValueFromPath(x2, "Output|Verifica_Trasmittanza|Limite_Di_Legge"))
            Else
                ucVerificheTrasparenti.EllTrasm.Visibility = Windows.Visibility.Hidden
                ucVerificheTrasparenti.lblT.Visibility = Windows.Visibility.Hidden
                ucVerificheTrasparenti.lblTMin.Visibility = Windows.Visibility.Hidden
                ucVerificheTrasparenti.lblTLim.Visibility = Windows.Visibility.Hidden
            End If


            ' Moisture state is restored only when an origin is selected; showing the tab
            ' reinitialises the moisture control before the outcome icon is set.
            If cboOrigineDati.SelectedIndex >= 0 Then
                ucVerificheTrasparenti.tglVIgrometrica.IsChecked = IIf(XMLValueFromPath(x2, "Verifiche|Verifica_Igrometrica") = "True", True, False)
                If ucVerificheTrasparenti.tglVIgrometrica.IsChecked Then
                    MostraNascondiTab(True)
                    vIgroTrasparenti.inizializza()

                    Dim v As String = XMLValueFromPath(x2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica")

                    ucVerificheTrasparenti.EllIgroS.Visibility = Windows.Visibility.Visible
                    ucVerificheTrasparenti.icoIgroSGreen.Visibility = IIf(v = "Positiva", Windows.Visibility.Visible, Windows.Visibility.Hidden)
                    ucVerificheTrasparenti.icoIgroSred.Visibility = IIf(v = "Negativa", Windows.Visibility.Visible, Windows.Visibility.Hidden)

                Else
                    MostraNascondiTab(False)
                    ucVerificheTrasparenti.EllIgroS.Visibility = Windows.Visibility.Hidden

                End If

            End If

        End If


        ' Same slot numbers as in Salvaxml, so each editor reads back its own block.
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                Select Case cboTipo.SelectedIndex
                    Case 0
                        ucserr1.LeggiXML(x2, 1)

                    Case 1
                        ucserr1.LeggiXML(x2, 2)
                        ucserr2.LeggiXML(x2, 3)
                    Case 2
                        ucserr1.LeggiXML(x2, 2)
                        ucserr2.LeggiXML(x2, 4)
                End Select
        End Select


        chkChiusure.IsChecked = IIf(XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|Tapparelle_Presenti") = "True", True, False)
        If chkChiusure.IsChecked Then
            ' The closure combos fire handlers that recompute txtDR, so the saved txtDR is read
            ' afterwards and wins.
            cboOrigineDatiTapparelle.SelectedIndex = XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|Origine_Dei_Dati|Codice") - 1
            Select Case cboOrigineDatiTapparelle.SelectedIndex
                Case 0
                    cboTipotapparella.SelectedIndex = XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|Tipo_Chiusura|Codice") - 1
                    cboPermeabilita.SelectedIndex = XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|Permeabilita_Chiusura|Codice") - 1
            End Select

            txtfshut.Text = LoadNum(XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|F_Shut"))
            txtDR.Text = LoadNum(XMLValueFromPath(x2, "Resistenza_Termica_Aggiuntiva|Resistenza_Termica_Addizionale"))
        End If

        cboEmiss.Text = LoadNum(XMLValueFromPath(x2, "Apporti_Solari|Emissivita_Superficie_Esterna"))

        cmbOrigineGgln.SelectedIndex = XMLValueFromPath(x2, "Apporti_Solari|Origine_Dei_Dati|Codice") - 1

        Select Case cmbOrigineGgln.SelectedIndex
            Case 0
                ' Setting the glass type fires its handler and overwrites txtggl; the saved Ggl
                ' read next restores the stored value.
                cboTipoVetro.SelectedIndex = XMLValueFromPath(x2, "Apporti_Solari|Tipo_Vetro|Codice") - 1

        End Select

        txtggl.Text = LoadNum(XMLValueFromPath(x2, "Apporti_Solari|Ggl"))

        If cboOrigineDati.SelectedIndex >= 0 Then
            If ucVerificheTrasparenti.tglVIgrometrica.IsChecked Then vIgroTrasparenti.LeggiVerificaIgrometrica(x2)
        End If

        If regularPROVersion Then
            chkTelaio.IsChecked = IIf(XMLValueFromPath(x2, "Potenza_Estiva|Telaio_Metallico") = "True", True, False)
            chkSchermoInterno.IsChecked = IIf(XMLValueFromPath(x2, "Potenza_Estiva|Con_Schermo") = "True", True, False)
        End If

        ' Same pass count as Salvaxml: one block for index 0 or 2, two for index 1.
        Dim ciclo As Integer
        Select Case cboTipo.SelectedIndex
            Case 0
                ciclo = 2
            Case 1
                ciclo = 3
            Case 2
                ciclo = 2
        End Select


        For i = 2 To ciclo
            Select Case cboTipo.SelectedIndex
                Case 0
                    ' Values are shown with three decimals, e.g. 1.4 appears as "1,400" under
                    ' it-IT.
                    txtRAg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Ag")), "0.000")
                    txtRAf.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Af")), "0.000")
                    txtRAp.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Ap")), "0.000")
                    txtRLg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Lg")), "0.000")
                    txtRUg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Kg")), "0.000")
                    txtRUf.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Kf")), "0.000")
                    txtRUp.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Kp")), "0.000")
                    txtRPg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Kl")), "0.000")
                    txtRUw1.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento|Kw")), "0.000")

                Case 1, 2
                    If i = 2 Then
                        txtRAg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Ag")), "0.000")
                        txtRAf.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Af")), "0.000")
                        txtRAp.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Ap")), "0.000")
                        txtRLg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Lg")), "0.000")
                        txtRUg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Kg")), "0.000")
                        txtRUf.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Kf")), "0.000")
                        txtRUp.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Kp")), "0.000")
                        txtRPg.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Kl")), "0.000")
                        txtRUw1.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Interno|Kw")), "0.000")
                    End If
                    If i = 3 Then
                        txtRAg2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Ag")), "0.000")
                        txtRAf2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Af")), "0.000")
                        txtRAp2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Ap")), "0.000")
                        txtRLg2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Lg")), "0.000")
                        txtRUg2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Kg")), "0.000")
                        txtRUf2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Kf")), "0.000")
                        txtRUp2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Kp")), "0.000")
                        txtRPg2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Kl")), "0.000")
                        txtRUw2.Text = Format(LoadNum(XMLValueFromPath(x2, "Output|Serramento_Esterno|Kw")), "0.000")
                    End If


            End Select
        Next
        ' lstResult was recreated by Inizializza during Loaded, so rows 0 to 3 exist when these
        ' positions are written.
        lstResult(1).Valore = LoadNum(XMLValueFromPath(x2, "Output|Resistenza"))
        lstResult(0).Valore = LoadNum(XMLValueFromPath(x2, "Output|Trasmittanza_Termica"))
        lstResult(2).Valore = LoadNum(XMLValueFromPath(x2, "Output|Resistenza_Termica_Aggiuntiva"))
        lstResult(3).Valore = LoadNum(XMLValueFromPath(x2, "Output|Trasmittanza_Totale"))

    End Sub

    ''' <summary>
    ''' Handler for ucVerificheTrasparenti.LeggiVerificheIgro: returns the surface condensation
    ''' outcome through Vcs and leaves Vcint as passed in.
    ''' </summary>
    Public Sub LeggiVIgroTrasparenti(ByRef Vcs As Boolean, ByRef Vcint As Boolean)
        Vcs = vIgroTrasparenti.VerificaCondSup
    End Sub

    ''' <summary>
    ''' Resets the whole form to defaults; Azzera calls it too. cboOrigineDati is set to 0 first so
    ''' later NascondiDaOrigine calls show the editors, combos are refilled from global arrays each
    ''' time, and initResult runs last so lstResult is a fresh four-row list.
    ''' </summary>
    Private Sub Inizializza()

        cboOrigineDati.SelectedIndex = 0

        txtdescr.Text = ""
        txtprovenienza.Text = ""
        txtRsi.Text = ""
        txtRse.Text = ""
        txtDistTelai.Text = ""

        ' Remove before Add keeps one subscription when Inizializza runs again through Loaded or
        ' Azzera.
        RemoveHandler ucserr1.RecuperaRsiRse, AddressOf CaricaRsiRse
        AddHandler ucserr1.RecuperaRsiRse, AddressOf CaricaRsiRse

        ' The editors are created with the control and added to their hosts only once, so repeated
        ' resets keep the same instances.
        If Not grdSerramento1.Children.Contains(ucserr1) Then grdSerramento1.Children.Add(ucserr1)
        If Not grdSerramento2.Children.Contains(ucserr2) Then grdSerramento2.Children.Add(ucserr2)

        ucserr1.Inizializza()
        ucserr2.Inizializza()


        NascondiDaOrigine()

        cboGiacitura.Items.Clear()

        For i = 0 To garrayGiacitura.Count - 1
            cboGiacitura.Items.Add(garrayGiacitura(i))
        Next
        ' No orientation is preselected, so one must be chosen before ValidateField passes.
        cboGiacitura.SelectedIndex = -1

        cboEmiss.Items.Clear()
        cboEmiss.Items.Add(0.837)
        cboEmiss.Items.Add(0.4)
        cboEmiss.Items.Add(0.2)
        cboEmiss.Items.Add(0.1)

        cmbOrigineGgln.Items.Clear()
        For i As Integer = 0 To UBound(garrayOrigineTrasmittanzaEnSolare)
            cmbOrigineGgln.Items.Add(garrayOrigineTrasmittanzaEnSolare(i))
        Next
        ' Default source is index 1, which hides the glass table row and disables btnGgl.
        cmbOrigineGgln.SelectedIndex = 1

        cboTipoVetro.Items.Clear()
        For i As Integer = 0 To UBound(garrayTipoVetro)
            cboTipoVetro.Items.Add(garrayTipoVetro(i))
        Next

        cboOrigineDatiTapparelle.Items.Clear()
        cboOrigineDatiTapparelle.Items.Add("UNI/TS 11300-1:2014 Prospetto B.4")
        cboOrigineDatiTapparelle.Items.Add("Inserimento manuale")
        ' Default is manual entry (index 1), which collapses the table rows.
        cboOrigineDatiTapparelle.SelectedIndex = 1

        If regularPROVersion Then chkTelaio.IsEnabled = True
        cboPermeabilita.Items.Clear()
        cboTipotapparella.Items.Clear()
        cboTipotapparella.Items.Add("Chiusure avvolgibili in alluminio")
        cboTipotapparella.Items.Add("Chiusure avvolgibili in legno e plastica senza riempimento in schiuma")
        cboTipotapparella.Items.Add("Chiusure avvolgibili in plastica con riempimento in schiuma")
        cboTipotapparella.Items.Add("Chiusure in legno da 25 mm a 30 mm di spessore")

        cboPermeabilita.Items.Add("Alta permeabilità all'aria")
        cboPermeabilita.Items.Add("Media permeabilità all'aria")
        cboPermeabilita.Items.Add("Bassa permeabilità all'aria")



        txtggl.Text = ""
        ' Default fshut 0.6, shown as "0,6" under it-IT and used by CalcoloUwInGriglia.
        txtfshut.Text = 0.6
        txtDR.Text = ""

        chkTelaio.IsChecked = False
        chkSchermoInterno.IsChecked = False

        CaricaComboGiacituraVerifiche("Trasparente", ucVerificheTrasparenti.cboVerificaCome)


        TabDatiSerr.Visibility = Windows.Visibility.Collapsed
        TabVIgro.Visibility = Windows.Visibility.Collapsed

        vIgroTrasparenti.tipoComponente = 1
        vIgroTrasparenti.inizializza()

        initResult()
    End Sub

    ''' <summary>
    ''' Builds the four result rows in the fixed order other methods index into, then clears and
    ''' reassigns ItemsSource so the grid binds the new collection.
    ''' </summary>
    Private Sub initResult()
        lstResult = New ObjectModel.ObservableCollection(Of RisultatoComponente)
        Dim r As New RisultatoComponente
        r.Nome = "RUw"
        r.Descrizione = "Trasmittanza termica"
        r.Um = "[W/(m²·K)]"
        r.Valore = 0.0
        lstResult.Add(r)

        r = New RisultatoComponente
        r.Nome = "RRw"
        r.Descrizione = "Resistenza termica "
        r.Um = "[m²·K/W]"
        r.Valore = 0.0
        lstResult.Add(r)

        r = New RisultatoComponente
        r.Nome = "RRWagg"
        r.Descrizione = "Resistenza termica aggiuntiva "
        r.Um = "[m²·K/W]"
        r.Valore = 0.0
        lstResult.Add(r)

        r = New RisultatoComponente
        r.Nome = "RUtot"
        r.Descrizione = "Trasmittanza termica serramento"
        r.Um = "[W/(m²·K)]"
        r.Valore = 0.0
        lstResult.Add(r)

        grdResult.ItemsSource = Nothing
        grdResult.ItemsSource = lstResult

    End Sub

    ''' <summary>
    ''' Handler for ucserr1.RecuperaRsiRse; its arguments are ignored and the current text boxes are
    ''' read instead.
    ''' </summary>
    Private Sub CaricaRsiRse(Rsi As Single, rse As Single)
        ' The event passes its arguments by value, so the requester's own fields are written.
        ucserr1.RSi = LoadNum(txtRsi.Text)
        ucserr1.RSe = LoadNum(txtRse.Text)
    End Sub

    ''' <summary>
    ''' Both editor hosts are collapsed first; only when origin is 0 does NascondiDaTipo show the
    ''' ones the layout needs. In the PRO version the metal-frame box is disabled for origin 0,
    ''' where AbilitaTelaioC can enable it, and enabled for other origins.
    ''' </summary>
    Private Sub NascondiDaOrigine()
        grdSerramento1.Visibility = Windows.Visibility.Collapsed
        grdSerramento2.Visibility = Windows.Visibility.Collapsed
        If cboOrigineDati.SelectedIndex = 0 Then

            TabDatiSerr.Visibility = Windows.Visibility.Visible
            If regularPROVersion Then chkTelaio.IsEnabled = False
            NascondiDaTipo()

        Else
            TabDatiSerr.Visibility = Windows.Visibility.Collapsed
            If regularPROVersion Then chkTelaio.IsEnabled = True
        End If


    End Sub

    ''' <summary>
    ''' Row 6 of grdGenerale and GBoxRisultati2 hold the second element's results: zero height for
    ''' the single layout, Auto for the two-element ones. For index 1 or 2 the second results box is
    ''' shown whatever the origin, while for index 0 it is collapsed only when origin is 0.
    ''' </summary>
    Private Sub NascondiDaTipo()
        Select Case cboTipo.SelectedIndex
            Case 0
                'SERRAMENTO NON ACCOPPIATO
                If cboOrigineDati.SelectedIndex = 0 Then
                    grdSerramento1.Visibility = Windows.Visibility.Visible
                    ucserr1.tipo = 0
                    grdSerramento2.Visibility = Windows.Visibility.Collapsed
                    ucserr1.GBoxSerramento1.Header = "Serramento"
                    ucserr2.Accoppiata(False)
                    lblSerramento.Content = "Serramento"

                    grdGenerale.RowDefinitions(6).Height = New GridLength(0.0)
                    GBoxRisultati2.Visibility = Windows.Visibility.Collapsed
                End If

            Case 1
                'SERRAMENTO INTERNO/ESTERNO
                If cboOrigineDati.SelectedIndex = 0 Then

                    grdSerramento1.Visibility = Windows.Visibility.Visible
                    grdSerramento2.Visibility = Windows.Visibility.Visible
                    ucserr1.GBoxSerramento1.Header = "Serramento interno"
                    ucserr2.GBoxSerramento1.Header = "Serramento esterno"
                    ucserr2.Accoppiata(False)
                    lblSerramento.Content = "Serramento interno"

                    grdGenerale.RowDefinitions(6).Height = GridLength.Auto
                End If
                GBoxRisultati2.Visibility = Windows.Visibility.Visible
                lblSerramento2.Content = "Serramento esterno"

            Case 2
                'VETRO ESTERNO
                If cboOrigineDati.SelectedIndex = 0 Then
                    grdSerramento1.Visibility = Windows.Visibility.Visible
                    grdSerramento2.Visibility = Windows.Visibility.Visible
                    ucserr1.GBoxSerramento1.Header = "Serramento"
                    ucserr2.GBoxSerramento1.Header = "Dati vetro esterno"
                    ' Only the outer-glass layout switches ucserr2 into coupled mode; the other
                    ' layouts call Accoppiata(False).
                    ucserr2.Accoppiata(True)

                    lblSerramento.Content = "Serramento "

                    grdGenerale.RowDefinitions(6).Height = GridLength.Auto

                End If
                GBoxRisultati2.Visibility = Windows.Visibility.Visible
                lblSerramento2.Content = "Dati vestro esterno"

        End Select


    End Sub

    ''' <summary>
    ''' Looks up the added resistance from closure type and permeability combo indices. Choose is
    ''' 1-based, so type 2 with permeability 1 returns 0.19. When permeability is unselected but a
    ''' type is selected the If is skipped and the function returns the Single default 0.
    ''' </summary>
    Public Function SelezionaResistenzaTermica_ProspettoC4(TipoChiusura As Integer, PermeabilitaAria As Integer) As Single
        'tapparelle
        If Not (PermeabilitaAria = -1 And Not TipoChiusura = -1) Then
            Dim valore As String
            Select Case TipoChiusura
                Case 0
                    valore = Choose(PermeabilitaAria + 1, "0.09", "0.12", "0.15")
                Case 1
                    valore = Choose(PermeabilitaAria + 1, "0.12", "0.16", "0.22")
                Case 2
                    valore = Choose(PermeabilitaAria + 1, "0.13", "0.19", "0.26")
                Case 3
                    valore = Choose(PermeabilitaAria + 1, "0.14", "0.22", "0.30")
            End Select
            Return LoadNum(valore)

        End If
    End Function
    ''' <summary>
    ''' Runs only when TipoCodiceCorrente is "Trasparente", ignoring case. Finds or creates the
    ''' Trasparenti container in xmlStrutturePRJ, then the Struttura whose guid matches
    ''' GuidTrasparente: an existing one is emptied and refilled so it keeps its place, otherwise a
    ''' new one is appended.
    ''' </summary>
    Private Sub SalvaTrasparente()
        'salva il trasparente in memoria
        If TipoCodiceCorrente = "Trasparente" Then
            Dim xn As Chilkat.Xml
            xn = xmlStrutturePRJ.SearchForTag(Nothing, "Trasparenti")
            If xn Is Nothing Then
                xn = xmlStrutturePRJ.NewChild("Trasparenti", "")
            End If

            Dim x2 As Chilkat.Xml
            x2 = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")

            xn = x2.SearchForAttribute(x2, "Struttura", "guid", GuidTrasparente)
            If Not xn Is Nothing Then
                xn.RemoveAllChildren()
            Else
                xn = x2.NewChild("Struttura", "")
            End If

            Salvaxml(xn)
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")

            'aggiorno la tree view
            RaiseEvent AggiornaElementoTrasparente(xn)

        End If

    End Sub

    ''' <summary>
    ''' Computes transmittance unless origin is 1. The single layout uses ucserr1's value;
    ''' inner/outer combines both editors with CalcoloUwDoppiaFinestra using Rsi, Rse and frame
    ''' distance; outer-glass combines the glasses, then recomputes the window with that glass
    ''' value. The final Uw feeds CalcoloUwInGriglia.
    ''' </summary>
    Private Sub CalcoliKappaFinestre()
        If Not cboOrigineDati.SelectedIndex = 1 Then
            Dim fsh As Single
            fsh = LoadNum(txtfshut.Text)

            Dim Uw1, Uw2, Uw, rsi, rse, dist As Single
            ' Resistances are pushed before computing so ucserr1 uses the current text values,
            ' whatever LostFocus has or has not delivered.
            ucserr1.RSe = LoadNum(txtRse.Text)
            ucserr1.RSi = LoadNum(txtRsi.Text)
            Uw1 = ucserr1.CalcoloTrasmittanzaSerramenti()

            txtRUw1.Text = Format(Uw1, "0.000")

            txtRAg.Text = Format(LoadNum(ucserr1.txtAg.Text), "0.000")
            txtRAf.Text = Format(LoadNum(ucserr1.txtAf.Text), "0.000")
            txtRAp.Text = Format(LoadNum(ucserr1.txtAp.Text), "0.000")
            txtRLg.Text = Format(LoadNum(ucserr1.txtLg.Text), "0.000")
            txtRUg.Text = Format(LoadNum(ucserr1.txtUg.Text), "0.000")
            txtRUf.Text = Format(LoadNum(ucserr1.txtUf.Text), "0.000")
            txtRUp.Text = Format(LoadNum(ucserr1.txtUp.Text), "0.000")
            ' The editor's Ud fills the Pg box, which Salvaxml saves as Kl.
            txtRPg.Text = Format(LoadNum(ucserr1.txtUd.Text), "0.000")

            Uw = Uw1
            Select Case cboTipo.SelectedIndex
                Case 1
                    ucserr2.RSe = LoadNum(txtRse.Text)
                    ucserr2.RSi = LoadNum(txtRsi.Text)
                    Uw2 = ucserr2.CalcoloTrasmittanzaSerramenti()

                    txtRUw2.Text = Format(Uw2, "0.000")

                    txtRAg2.Text = Format(LoadNum(ucserr2.txtAg.Text), "0.000")
                    txtRAf2.Text = Format(LoadNum(ucserr2.txtAf.Text), "0.000")
                    txtRAp2.Text = Format(LoadNum(ucserr2.txtAp.Text), "0.000")
                    txtRLg2.Text = Format(LoadNum(ucserr2.txtLg.Text), "0.000")
                    txtRUg2.Text = Format(LoadNum(ucserr2.txtUg.Text), "0.000")
                    txtRUf2.Text = Format(LoadNum(ucserr2.txtUf.Text), "0.000")
                    txtRUp2.Text = Format(LoadNum(ucserr2.txtUp.Text), "0.000")
                    txtRPg2.Text = Format(LoadNum(ucserr2.txtUd.Text), "0.000")

                    Uw = Uw2

                    rsi = LoadNum(txtRsi.Text)
                    rse = LoadNum(txtRse.Text)
                    dist = LoadNum(txtDistTelai.Text)


                    ' Replaces Uw = Uw2 with the combined value of both elements; Uw2 alone only
                    ' fills txtRUw2.
                    Uw = CalcoloUwDoppiaFinestra(rsi, rse, Uw1, Uw2, dist)
                Case 2

                    rsi = LoadNum(txtRsi.Text)
                    rse = LoadNum(txtRse.Text)
                    ucserr1.RSe = LoadNum(txtRse.Text)
                    ucserr1.RSi = LoadNum(txtRsi.Text)


                    ' ucserr2 in coupled mode yields the outer glass value; the emissivity is
                    ' taken for its last pane, index 0, 1 or 2 for 1, 2 or 3 panes, and RVE stays
                    ' 0 for any other count.
                    Uw2 = ucserr2.CalcoloUgAccoppiata() 'risolvi con le resistenze
                    Dim numVetri = LoadNum(ucserr2.cbonumLastre.Text)
                    Dim RVE As Single
                    If numVetri = 1 Then
                        RVE = ucserr2.RitornaEmissivita(0)
                    ElseIf numVetri = 2 Then
                        RVE = ucserr2.RitornaEmissivita(1)
                    ElseIf numVetri = 3 Then
                        RVE = ucserr2.RitornaEmissivita(2)
                    End If

                    Uw1 = CalcoloVetroAccoppiata(LoadNum(ucserr1.txtUg.Text), Uw2, rsi, rse, LoadNum(txtDistTelai.Text), RVE)

                    ' Copies ucserr1's geometry with Ug replaced by the coupled glass value, so
                    ' CalcUw yields the whole window's Uw.
                    Dim serr As StrutturaCFInput
                    serr.Ag = LoadNum(ucserr1.txtAg.Text)
                    serr.Af = LoadNum(ucserr1.txtAf.Text)
                    serr.Ap = LoadNum(ucserr1.txtAp.Text)
                    serr.Lg = LoadNum(ucserr1.txtLg.Text)
                    serr.Ug = Uw1
                    serr.Up = LoadNum(ucserr1.txtUp.Text)
                    serr.Uf = LoadNum(ucserr1.txtUf.Text)
                    serr.numlastre = LoadNum(ucserr1.cbonumLastre.Text)
                    serr.Ul = LoadNum(ucserr1.txtUd.Text)
                    Uw = CalcUw(Uw1, serr)

                    txtRUw1.Text = Format(Uw, "0.000")
                    txtRAg.Text = Format(LoadNum(ucserr1.txtAg.Text), "0.000")
                    txtRAf.Text = Format(LoadNum(ucserr1.txtAf.Text), "0.000")
                    txtRAp.Text = Format(LoadNum(ucserr1.txtAp.Text), "0.000")
                    txtRLg.Text = Format(LoadNum(ucserr1.txtLg.Text), "0.000")

                    ' Row 0 gets the glass value here but CalcoloUwInGriglia below overwrites it
                    ' with Uw.
                    lstResult(0).Valore = Uw1
                    txtRUf.Text = Format(LoadNum(ucserr1.txtUf.Text), "0.000")
                    txtRUp.Text = Format(LoadNum(ucserr1.txtUp.Text), "0.000")
                    txtRPg.Text = Format(LoadNum(ucserr1.txtUd.Text), "0.000")

            End Select

            ' The verification label and toggle click read lstResult(3), so results must be
            ' written first.
            CalcoloUwInGriglia(Uw)
            ucVerificheTrasparenti.lblT.Text = lstResult(3).Valore.ToString
            ucVerificheTrasparenti.tglTrasmittanzaClick()


        End If

    End Sub

    ''' <summary>
    ''' Fills result rows from Uw: resistance 1/Uw, added resistance from txtDR, and a total that
    ''' mixes Uw with and without the added resistance by fshut. Example: Uw 2.0, DR 0.15, fshut 0.6
    ''' gives Uws = 1/(0.5 + 0.15) ≈ 1.538 and total ≈ 1.538·0.6 + 2.0·0.4 ≈ 1.723.
    ''' </summary>
    Private Sub CalcoloUwInGriglia(Uw As Single)
        Dim Uws As Single
        Dim fshut As Single
        fshut = LoadNum(txtfshut.Text)

        ' For the inner/outer layout, Uw = 0 writes 0 to the resistance row and a non-positive Uw
        ' is copied to the total; in the other branch those rows keep their previous values in the
        ' same cases.
        If cboTipo.SelectedIndex = 1 Then
            'serramento interno / estreno
            If Uw <> 0 Then
                lstResult(1).Valore = 1 / Uw
            Else
                lstResult(1).Valore = Uw
            End If
            lstResult(0).Valore = Uw

            lstResult(2).Valore = LoadNum(txtDR.Text)
            If Uw > 0 Then
                Uws = 1 / (1 / Uw + LoadNum(txtDR.Text))
                lstResult(3).Valore = Uws * fshut + Uw * (1 - fshut)
            Else
                lstResult(3).Valore = Uw
            End If
        Else
            If Uw <> 0 Then lstResult(1).Valore = 1 / Uw ' calcolo Rw
            lstResult(0).Valore = Uw
            lstResult(2).Valore = LoadNum(txtDR.Text)

            If Uw > 0 Then
                Uws = 1 / (1 / Uw + LoadNum(txtDR.Text))
                lstResult(3).Valore = Uws * fshut + Uw * (1 - fshut)
            End If
        End If

        grdResult.ItemsSource = lstResult
    End Sub

    ''' <summary>
    ''' Inverts ValidateField, which returns True when errors were found; True here means the form
    ''' may be applied.
    ''' </summary>
    Public Function ControlloVideata() As Boolean

        Return IIf(ValidateField(), False, True)

    End Function

    ''' <summary>
    ''' Clears messages and highlights, then runs every check without stopping, so all problems are
    ''' reported together; ret only ever turns True. Rsi and Rse must lie between 0 and 1 inclusive;
    ''' editor and moisture validations run only when their sections are active.
    ''' </summary>
    Public Function ValidateField() As Boolean
        ucMsg.CancellaMessaggi()

        Dim ret As Boolean
        txtid.Background = Brushes.White
        txtdescr.Background = Brushes.White

        ' Restores the default combo border before the checks so a fixed error no longer shows.
        cboGiacitura.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboGiacitura.BorderThickness = New Thickness(1)

        txtRsi.Background = Brushes.White
        txtRse.Background = Brushes.White


        If txtid.Text = "" Then
            ret = True
            ucMsg.NuovoMessaggio(0, "Inserire un codice per il componente!")
            txtid.Background = Brushes.Salmon
        End If

        If txtdescr.Text = "" Then
            ret = True
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione per il componente!")
            txtdescr.Background = Brushes.Salmon
        End If

        If cboGiacitura.SelectedIndex = -1 Then
            ret = True
            ucMsg.NuovoMessaggio(0, "Inserire una giacitura per il componente!")
            cboGiacitura.BorderBrush = Brushes.Salmon
            cboGiacitura.BorderThickness = New Thickness(4)
        End If


        If LoadNum(txtRsi.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            ret = True
            txtRsi.Background = Brushes.Salmon
        End If

        If LoadNum(txtRsi.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale interna!")
            ret = True
            txtRsi.Background = Brushes.Salmon
        End If


        If LoadNum(txtRse.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            ret = True
            txtRse.Background = Brushes.Salmon
        End If

        If LoadNum(txtRse.Text) > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la resistenza superficiale esterna!")
            ret = True
            txtRse.Background = Brushes.Salmon
        End If


        Dim r As Boolean
        ' Window editors are validated only when data come from them, and the second editor only
        ' for the two-element layouts.
        If cboOrigineDati.SelectedIndex = 0 Then
            Select Case cboTipo.SelectedIndex
                Case 0
                    r = ucserr1.ValidateField()
                    If r Then ret = r
                Case 1
                    r = ucserr1.ValidateField()
                    If r Then ret = r

                    r = ucserr2.ValidateField()
                    If r Then ret = r

                Case 2

                    r = ucserr1.ValidateField()
                    If r Then ret = r

                    r = ucserr2.ValidateField()
                    If r Then ret = r


            End Select
        End If


        If ucVerificheTrasparenti.tglVIgrometrica.IsChecked Then
            r = vIgroTrasparenti.ValidateField()
            If r Then ret = r
        End If


        Return ret
    End Function

    ''' <summary>
    ''' Writing to the project structure happens only after Applica succeeds.
    ''' </summary>
    Public Sub Salva()

        If Applica() Then SalvaTrasparente()

    End Sub

    ''' <summary>
    ''' Order matters: validation, then the transmittance computation, then the toggle click that
    ''' reads the new total, then the moisture check fed with the resistance row. Returns False
    ''' without computing if validation fails.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim ret As Boolean = False
        If ControlloVideata() Then 'CONTROLLA CHE LE VARIABILI SIANO INSERITE

            'richiamo la routine che mi fa la verifica della trasmittanza
            CalcoliKappaFinestre()

            'effettua il click sulla checbox della vetrificateastirmittanza
            ucVerificheTrasparenti.tglTrasmittanzaClick()


            If ucVerificheTrasparenti.tglVIgrometrica.IsChecked Then
                Dim parete As Collection

                vIgroTrasparenti.CalcolaVerificaTermoigrometrica(0, lstResult(1).Valore, parete)
                ucVerificheTrasparenti.tglVigrometricaClicK()
            End If

            ret = True

        End If
        Return ret
    End Function

    Public Sub Azzera()
        ' GuidTrasparente is not touched, so a save after a reset still targets the same Struttura
        ' node.
        Inizializza()
    End Sub


    ''' <summary>
    ''' Handler for ucVerificheTrasparenti.LeggiTrasmittanza: returns the total row (index 3)
    ''' through T.
    ''' </summary>
    Public Sub LeggiTrasmittanzaTrasparenti(ByRef T As Double)
        T = lstResult(3).Valore
    End Sub

End Class
