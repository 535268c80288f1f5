' Edits one glazed building component stored in a Chilkat XML element, as a WPF user control whose
' combo boxes switch groups of fields between table lookups, dialog picks, typed values and values
' copied from an archived structure. On Loaded it fills the combos from global arrays, resets
' every field with Azzera and then reads xmlElemento with CaricaDati, all while bCarica is True so
' that the events raised by those assignments leave bSaved alone. After that, every user edit
' clears bSaved. Saving runs Applica, which validates with ValidateForm and derives the
' obstruction angles, and then writes the element back as new children of xmlElemento. Many
' handlers re-enter one another through SelectionChanged and Checked events, so the order of
' assignments decides which value a field ends up with. Text comparisons here, such as the
' exposure names and the "True"/"False" flags, ignore case because of Option Compare Text.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Xceed.Wpf

Public Class ucTrasmTrasparente

    ''' <summary>
    ''' Element node set by the caller before the control loads. CaricaDati reads its children to
    ''' fill the form, the exposure handler reads its stored exposure code to undo a rejected
    ''' change, and CreaXMLinvolucroTrasparente appends new children to it. When it is Nothing,
    ''' CaricaDati leaves the defaults from Azzera.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' Level as text. "0" makes the exposure combo editable in popolaComboBox, lets Azzera clear
    ''' the exposure and makes CreaXMLinvolucroTrasparente run the exposure congruence check. At any
    ''' other level the exposure stays as loaded.
    ''' </summary>
    Public livello As String
    ''' <summary>
    ''' True when no edit has happened since loading or saving. Every handler sets it False unless
    ''' bCarica is set, and Applica also sets it False. Only Salva and the end of Loaded set it
    ''' True.
    ''' </summary>
    Public bSaved As Boolean = True
    ''' <summary>
    ''' Set only while Loaded fills and reads the form. The SelectionChanged, Checked and
    ''' TextChanged events raised by those programmatic assignments then leave bSaved untouched, and
    ''' the exposure check is skipped.
    ''' </summary>
    Private bCarica As Boolean

    ''' <summary>
    ''' The combos must hold their items before Azzera and CaricaDati set indices on them. The
    ''' structure-code handlers are attached before the data is read, and the form is declared clean
    ''' only after all loading events have run.
    ''' </summary>
    Private Sub ucEsternoTrasparente_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        bCarica = True
        ' popolaComboBox ends by selecting the archive origin, so that origin's handler lays out
        ' the grids while bCarica is already True.
        Call inizializza()

        ' When txtCodiceStruttura raises CaricaComponenti, the component list is refreshed for the
        ' current exposure. When it raises CaricaDati, the archived structure whose code is in the
        ' box is copied into the form.
        AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaCodTrasparente
        AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCodTrasparente

        'Call carica dati della schermata
        Call Azzera()
        ' Azzera runs first, so any field missing from the stored element keeps its default
        ' instead of a value left over from an earlier element.
        Call CaricaDati()

        bCarica = False
        bSaved = True
    End Sub

    ''' <summary>
    ''' Outside loading, the new exposure is passed to ControllaEsposizionePerEsternoOSerra as a
    ''' 1-based code. If that check rejects it, the stored code is put back and the component list
    ''' is not refreshed. During loading the check is skipped, and only the component list and Fr
    ''' follow the exposure.
    ''' </summary>
    Private Sub cboEsposizione_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEsposizione.SelectionChanged

        If bCarica = False Then
            bSaved = False
            If ControllaEsposizionePerEsternoOSerra(xmlElemento, cboEsposizione.SelectedIndex + 1) = False Then
                ' ripristina valore
                Dim bTmp As Integer = XMLValueFromPath(xmlElemento, "Esposizione|Codice")
                ' A stored code of 3 gives index 2. The assignment re-enters this handler, which
                ' runs the check again with the restored code.
                cboEsposizione.SelectedIndex = bTmp - 1
                Exit Sub
            End If
        End If

        Call CaricaCodTrasparente()

    End Sub

    ''' <summary>
    ''' Index 0 takes U from the Ug/Uf lookup, so txtTrasmittanza is locked. Index 1, or no
    ''' selection, means U is typed, so the lookup combos and the structure code are cleared. Index
    ''' 2 takes the values from an archived structure and locks most inputs. In the first two
    ''' branches the grdOscuranti row heights set early are overridden later by the DR-origin rule,
    ''' so the order inside each branch matters.
    ''' </summary>
    Private Sub cmbOrigineTrasmittanza_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbOrigineTrasmittanza.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        Select Case cmbOrigineTrasmittanza.SelectedIndex
            Case 0
                grdDati.RowDefinitions(2).Height = New GridLength(0)
                grdTrasmit.RowDefinitions(0).Height = GridLength.Auto
                grdTrasmit.RowDefinitions(1).Height = GridLength.Auto

                txtTrasmittanza.IsEnabled = False

                txtFormula.IsEnabled = True
                txtSuperficieVetro.IsEnabled = True
                btnCalcSuperficieVetrata.IsEnabled = True
                cboEmissivita.IsEnabled = True

                grdTrasmitTot.RowDefinitions(1).IsEnabled = True
                cmbOrigineGgln.IsEnabled = True
                cmbTipoVetro.IsEnabled = True
                btnProspB5.IsEnabled = True

                If cmbOrigineGgln.SelectedIndex = 1 Then
                    txtggl.IsEnabled = True
                Else
                    txtggl.IsEnabled = False
                End If

                cmbTipoChiusura.IsEnabled = True
                cmbPermeabilita.IsEnabled = True

                grdOscuranti.RowDefinitions(2).Height = GridLength.Auto
                grdOscuranti.RowDefinitions(3).Height = GridLength.Auto
                btnProspB4.IsEnabled = True

                ' txtDR follows cmbOrigineDR only when closures are present: it is editable for
                ' origin 1 and locked for the table origin 0.
                If chkChiusureOscuranti.IsChecked = True Then

                    If cmbOrigineDR.SelectedIndex = 1 Then
                        txtDR.IsEnabled = True
                    Else
                        txtDR.IsEnabled = False
                    End If
                End If

                grdApporti.RowDefinitions(3).Height = GridLength.Auto
                grdDati.RowDefinitions(7).Height = GridLength.Auto

                ' Rows 2 and 3 of grdOscuranti were just shown. They collapse again when DR is
                ' typed (index 1) or has no origin, so this block must stay after the one above.
                Select Case cmbOrigineDR.SelectedIndex
                    Case -1, 1
                        grdOscuranti.RowDefinitions(2).Height = New GridLength(0)
                        grdOscuranti.RowDefinitions(3).Height = New GridLength(0)
                End Select

                txtDescrizione.IsEnabled = True

            Case -1, 1
                ' Clearing Ug and Uf re-enters their handlers when they had a selection, and those
                ' handlers rewrite txtTrasmittanza from the lookup with index -1. The structure
                ' code is also blanked, so that no archived structure stays bound to a typed U.
                cmbUg.SelectedIndex = -1
                cmbUf.SelectedIndex = -1
                txtCodiceStruttura.txtBoxCodice.Text = ""
                grdDati.RowDefinitions(2).Height = New GridLength(0)
                grdTrasmit.RowDefinitions(0).Height = New GridLength(0)
                grdTrasmit.RowDefinitions(1).Height = New GridLength(0)
                txtTrasmittanza.IsEnabled = True

                txtFormula.IsEnabled = True
                txtSuperficieVetro.IsEnabled = True
                btnCalcSuperficieVetrata.IsEnabled = True
                cboEmissivita.IsEnabled = True

                grdTrasmitTot.RowDefinitions(1).IsEnabled = True
                cmbOrigineGgln.IsEnabled = True
                cmbTipoVetro.IsEnabled = True
                btnProspB5.IsEnabled = True

                If cmbOrigineGgln.SelectedIndex = 1 Then
                    txtggl.IsEnabled = True
                Else
                    txtggl.IsEnabled = False
                End If

                grdDati.RowDefinitions(7).Height = GridLength.Auto
                grdApporti.RowDefinitions(3).Height = GridLength.Auto

                cmbTipoChiusura.IsEnabled = True
                cmbPermeabilita.IsEnabled = True

                grdOscuranti.RowDefinitions(2).Height = GridLength.Auto
                grdOscuranti.RowDefinitions(3).Height = GridLength.Auto
                btnProspB4.IsEnabled = True

                If chkChiusureOscuranti.IsChecked = True Then

                    If cmbOrigineDR.SelectedIndex = 1 Then
                        txtDR.IsEnabled = True
                    Else
                        txtDR.IsEnabled = False
                    End If
                End If

                Select Case cmbOrigineDR.SelectedIndex
                    Case -1, 1
                        grdOscuranti.RowDefinitions(2).Height = New GridLength(0)
                        grdOscuranti.RowDefinitions(3).Height = New GridLength(0)
                End Select

                txtDescrizione.IsEnabled = True
            ' Archive mode. AggiornaDatiStruttura fills these fields from the stored structure, so
            ' every input that could compete with it is locked and grdDati row 2 is shown. The
            ' DR-origin handler repeats this lock whenever the DR origin changes while this mode
            ' is active.
            Case 2
                grdTrasmit.RowDefinitions(0).Height = New GridLength(0)
                grdTrasmit.RowDefinitions(1).Height = New GridLength(0)

                txtTrasmittanza.IsEnabled = False


                grdDati.RowDefinitions(2).Height = GridLength.Auto

                txtTrasmittanza.IsEnabled = False
                txtFormula.IsEnabled = False
                txtSuperficieVetro.IsEnabled = False
                btnCalcSuperficieVetrata.IsEnabled = False
                cboEmissivita.IsEnabled = False

                grdApporti.RowDefinitions(3).Height = New GridLength(0)
                cmbOrigineGgln.IsEnabled = False
                cmbTipoVetro.IsEnabled = False
                btnProspB5.IsEnabled = False
                txtggl.IsEnabled = False
                grdDati.RowDefinitions(7).Height = New GridLength(0)

                grdOscuranti.RowDefinitions(2).Height = New GridLength(0)
                grdOscuranti.RowDefinitions(3).Height = New GridLength(0)
                btnProspB4.IsEnabled = False
                txtDR.IsEnabled = False

                txtDescrizione.IsEnabled = False

        End Select

    End Sub

    ''' <summary>
    ''' Ug index 2 selects emissivity item 3 (0, separator, 100). Any other Ug choice, or none,
    ''' selects item 0 (0, separator, 837). U is then looked up from both indices, so a change in
    ''' either combo rewrites txtTrasmittanza.
    ''' </summary>
    Private Sub cmbUg_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbUg.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        If cmbUg.SelectedIndex = 2 Then
            cboEmissivita.SelectedIndex = 3
        Else
            cboEmissivita.SelectedIndex = 0
        End If

        txtTrasmittanza.Text = SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex)

    End Sub

    Private Sub cmbUf_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbUf.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        txtTrasmittanza.Text = SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex)

    End Sub

    ''' <summary>
    ''' ValoreP comes back as fields joined by "?mci?": field 0 is the Uf index, field 1 the Ug
    ''' index and field 2 the U value. Setting the indices re-enters their handlers, which overwrite
    ''' txtTrasmittanza and reset the emissivity, so the dialog's U is written last and wins. For
    ''' example, a U of 1.8 shows with two decimals as 1.80. Cancelling leaves everything unchanged.
    ''' </summary>
    Private Sub btnProspF1F2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspF1F2.Click

        Dim frmNuovo As New frmProspettoNew
        frmNuovo.NomeFile = "11300-1_ProspettoC3.htm"
        frmNuovo.dimensionaFrm()

        Dim bRis As System.Nullable(Of Boolean)
        bRis = frmNuovo.ShowDialog

        If bRis = True Then
            Dim vValori() As String = frmNuovo.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cmbUg.SelectedIndex = LoadNum(vValori(1))
            cmbUf.SelectedIndex = LoadNum(vValori(0))
            txtTrasmittanza.Text = LoadNum(vValori(2)).ToString("N02")
            If bCarica = False Then
                bSaved = False
            End If

        End If
    End Sub

    Private Sub chkChiusureOscuranti_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkChiusureOscuranti.Checked

        If bCarica = False Then
            bSaved = False
        End If

        ' gestChiusureOscuranti also resets the DR origin and clears txtDR, so checking or
        ' unchecking the box discards any earlier DR entry.
        Call gestChiusureOscuranti(True)
    End Sub

    Private Sub chkChiusureOscuranti_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkChiusureOscuranti.Unchecked

        If bCarica = False Then
            bSaved = False
        End If

        Call gestChiusureOscuranti(False)
    End Sub

    Private Sub cmbOrigineDR_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbOrigineDR.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        Select Case cmbOrigineDR.SelectedIndex
            ' Table origin. DR comes from cmbTipoChiusura and cmbPermeabilita through Prospetto C4
            ' or the B4 dialog, so the text box is locked and emptied and their rows are shown.
            Case 0
                txtDR.IsEnabled = False
                txtDR.Text = ""

                grdOscuranti.RowDefinitions(2).Height = GridLength.Auto
                grdOscuranti.RowDefinitions(3).Height = GridLength.Auto
                cmbTipoChiusura.IsEnabled = True
                cmbPermeabilita.IsEnabled = True
                btnProspB4.IsEnabled = True
            ' Typed DR, or no origin. The box opens only when closures are present. Clearing the
            ' two table combos re-enters their handlers when they had a selection, and those
            ' handlers rewrite txtDR from SelezionaResistenzaTermica_ProspettoC4 with index -1.
            Case -1, 1
                If chkChiusureOscuranti.IsChecked = True Then
                    txtDR.IsEnabled = True
                End If

                cmbTipoChiusura.SelectedIndex = -1
                cmbPermeabilita.SelectedIndex = -1

                grdOscuranti.RowDefinitions(2).Height = New GridLength(0)
                grdOscuranti.RowDefinitions(3).Height = New GridLength(0)
        End Select

        ' In archive mode the whole DR group ends up locked whichever branch ran above; branch 0
        ' had re-enabled some of these controls.
        If cmbOrigineTrasmittanza.SelectedIndex = 2 Then
            txtDR.IsEnabled = False
            btnProspB4.IsEnabled = False
            cmbOrigineDR.IsEnabled = False
            cmbTipoChiusura.IsEnabled = False
            cmbPermeabilita.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Recomputes DR from the closure-type and permeability indices whenever either one changes,
    ''' including when it is cleared to -1. Any typed DR is overwritten.
    ''' </summary>
    Private Sub cmbTipoChiusura_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbTipoChiusura.SelectionChanged

        Dim bDr As Single = SelezionaResistenzaTermica_ProspettoC4(cmbTipoChiusura.SelectedIndex, cmbPermeabilita.SelectedIndex)
        txtDR.Text = bDr.ToString("N02")

        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    Private Sub cmbPermeabilita_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbPermeabilita.SelectionChanged

        Dim bDr As Single = SelezionaResistenzaTermica_ProspettoC4(cmbTipoChiusura.SelectedIndex, cmbPermeabilita.SelectedIndex)
        txtDR.Text = bDr.ToString("N02")

        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    ''' <summary>
    ''' Field 0 is DR, field 1 the closure-type index and field 2 the permeability index. The
    ''' indices are set first because their handlers recompute txtDR, and the dialog's own DR is
    ''' then written over that result.
    ''' </summary>
    Private Sub btnProspB4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspB4.Click

        Dim frmNuovo As New frmProspettoNew
        frmNuovo.NomeFile = "11300-1_Prospetto_B4.htm"
        frmNuovo.dimensionaFrm()

        Dim bRis As System.Nullable(Of Boolean)
        bRis = frmNuovo.ShowDialog

        If bRis = True Then
            Dim vValori() As String = frmNuovo.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cmbTipoChiusura.SelectedIndex = LoadNum(vValori(1))
            cmbPermeabilita.SelectedIndex = LoadNum(vValori(2))
            txtDR.Text = LoadNum(vValori(0)).ToString("N02")
            If bCarica = False Then
                bSaved = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Leaving the formula box recomputes the frame area through CalcoloFormula, which keeps
    ''' txtSuperficieSerramento in step with the formula text.
    ''' </summary>
    Private Sub txtFormula_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtFormula.LostFocus

        txtSuperficieSerramento.Text = CalcoloFormula(txtFormula.Text)
        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    ''' <summary>
    ''' The glazed area is set to 80% of the frame area: a formula that gives 1.8 puts 1.44 in
    ''' txtSuperficieVetro. The product is converted with a plain ToString, so it is not rounded to
    ''' two decimals.
    ''' </summary>
    Private Sub btnCalcSuperficieVetrata_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCalcSuperficieVetrata.Click

        txtSuperficieSerramento.Text = CalcoloFormula(txtFormula.Text)
        txtSuperficieVetro.Text = (LoadNum(txtSuperficieSerramento.Text) * 0.8).ToString
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    ''' <summary>
    ''' For this table ValoreP is a single number, not a "?mci?" list, and it is shown with two
    ''' decimals.
    ''' </summary>
    Private Sub btnFr_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFr.Click

        Dim frmNuovo As New frmProspettoNew
        frmNuovo.NomeFile = "11300-1_Prospetto_Fr.htm"
        frmNuovo.dimensionaFrm()

        Dim bRis As System.Nullable(Of Boolean)
        bRis = frmNuovo.ShowDialog

        If bRis = True Then

            txtFr.Text = LoadNum(frmNuovo.ValoreP).ToString("N02")
            If bCarica = False Then
                bSaved = False
            End If

        End If
    End Sub

    Private Sub cboEmissivita_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEmissivita.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    Private Sub cmbOrigineGgln_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbOrigineGgln.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        Select Case cmbOrigineGgln.SelectedIndex
            ' Table origin. ggl comes from cmbTipoVetro or the B5 dialog, so txtggl is locked and
            ' emptied and grdTrasmitTot row 1 is shown. The B5 button and that row are enabled
            ' only outside archive mode.
            Case 0
                txtggl.IsEnabled = False
                txtggl.Text = ""
                grdTrasmitTot.RowDefinitions(1).Height = GridLength.Auto
                If cmbOrigineTrasmittanza.SelectedIndex <> 2 Then
                    btnProspB5.IsEnabled = True
                    grdTrasmitTot.RowDefinitions(1).IsEnabled = True
                End If
            ' Typed ggl, or no origin. The box opens except in archive mode, the table row
            ' collapses and the glass type is cleared. The glass-type handler ignores -1, so
            ' txtggl keeps its text.
            Case -1, 1
                If cmbOrigineTrasmittanza.SelectedIndex <> 2 Then
                    txtggl.IsEnabled = True
                Else
                    txtggl.IsEnabled = False
                End If
                grdTrasmitTot.RowDefinitions(1).Height = New GridLength(0)
                cmbTipoVetro.SelectedIndex = -1
        End Select

    End Sub

    Private Sub cmbTipoVetro_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbTipoVetro.SelectionChanged

        If cmbTipoVetro.SelectedIndex <> -1 Then
            ' Choose(index + 1) maps each glass type to a fixed ggl; for example, index 2 picks
            ' "0.67", which is written back with two decimals. Index -1 leaves txtggl unchanged
            ' and does not mark the form as changed.
            txtggl.Text = LoadNum(Choose(cmbTipoVetro.SelectedIndex + 1, "0.85", "0.75", "0.67", "0.7", "0.5", "0.75")).ToString("N02")

            If bCarica = False Then
                bSaved = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Field 1 is the glass-type index and field 0 is ggl. Setting the index first lets the
    ''' dialog's ggl replace the Choose value that the index writes.
    ''' </summary>
    Private Sub btnProspB5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspB5.Click

        Dim frmNuovo As New frmProspettoNew
        frmNuovo.NomeFile = "11300-1_Prospetto_B5.htm"
        frmNuovo.dimensionaFrm()

        Dim bRis As System.Nullable(Of Boolean)
        bRis = frmNuovo.ShowDialog

        If bRis = True Then
            Dim vValori() As String = frmNuovo.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cmbTipoVetro.SelectedIndex = LoadNum(vValori(1))

            txtggl.Text = LoadNum(vValori(0)).ToString("N02")
            If bCarica = False Then
                bSaved = False
            End If

        End If
    End Sub

    Private Sub chkSchermatureMobili_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkSchermatureMobili.Checked

        If bCarica = False Then
            bSaved = False
        End If

        ' gestSchermatureMobili resets the factor origin and sets Fglsh (blank with shading, 1
        ' without), so toggling the box drops any earlier factor.
        Call gestSchermatureMobili(True)
    End Sub

    Private Sub chkSchermatureMobili_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkSchermatureMobili.Unchecked

        If bCarica = False Then
            bSaved = False
        End If

        Call gestSchermatureMobili(False)
    End Sub

    Private Sub cmbOrigineRiduzioneSchermatPerm_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbOrigineRiduzioneSchermatPerm.SelectionChanged


        If bCarica = False Then
            bSaved = False
        End If

        Select Case cmbOrigineRiduzioneSchermatPerm.SelectedIndex
            ' Table origin. Fglsh comes from the curtain type, transmission and position through
            ' SelezionaFattoreCorrezioneTenda or the B6 dialog, so the text box is locked and
            ' cleared and grdSchermature rows 2 to 4 are shown.
            Case 0
                txtRiduzioneSchermatPerm_Fglsh.IsEnabled = False
                btnProspB6.IsEnabled = True


                txtRiduzioneSchermatPerm_Fglsh.Text = ""
                grdSchermature.RowDefinitions(2).Height = GridLength.Auto
                grdSchermature.RowDefinitions(3).Height = GridLength.Auto
                grdSchermature.RowDefinitions(4).Height = GridLength.Auto

            ' Typed Fglsh. The box opens, the three curtain combos are cleared and their rows are
            ' hidden. With any index at -1, the curtain lookup does nothing, so the typed value is
            ' not overwritten.
            Case 1
                txtRiduzioneSchermatPerm_Fglsh.IsEnabled = True
                cmbTipoTenda.SelectedIndex = -1
                cmbTrasmissione.SelectedIndex = -1
                cmbPosizioneTenda.SelectedIndex = -1
                grdSchermature.RowDefinitions(2).Height = New GridLength(0)
                grdSchermature.RowDefinitions(3).Height = New GridLength(0)
                grdSchermature.RowDefinitions(4).Height = New GridLength(0)
            ' No origin. This matches the typed case except that the box stays locked, so Fglsh
            ' keeps whatever text it already has.
            Case -1
                txtRiduzioneSchermatPerm_Fglsh.IsEnabled = False
                cmbTipoTenda.SelectedIndex = -1
                cmbTrasmissione.SelectedIndex = -1
                cmbPosizioneTenda.SelectedIndex = -1
                grdSchermature.RowDefinitions(2).Height = New GridLength(0)
                grdSchermature.RowDefinitions(3).Height = New GridLength(0)
                grdSchermature.RowDefinitions(4).Height = New GridLength(0)
        End Select


    End Sub

    ''' <summary>
    ''' A new curtain type rebuilds the items of cmbTrasmissione for that type before Fglsh is
    ''' recomputed. Clearing the items drops the transmission selection, so the factor is filled in
    ''' only once a transmission is picked again.
    ''' </summary>
    Private Sub cmbTipoTenda_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbTipoTenda.SelectionChanged

        If bCarica = False Then
            bSaved = False
        End If

        Call SetArrayTrasmissioneTenda(cmbTipoTenda.SelectedIndex)
        Call SelezionaFattoreCorrezioneTenda()

    End Sub

    Private Sub cmbTrasmissione_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbTrasmissione.SelectionChanged

        Call SelezionaFattoreCorrezioneTenda()
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub cmbPosizioneTenda_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbPosizioneTenda.SelectionChanged

        Call SelezionaFattoreCorrezioneTenda()
        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    ''' <summary>
    ''' Field 1 is the curtain type, field 2 the transmission, field 3 the position and field 0
    ''' Fglsh. The type must be set before the transmission, because its handler replaces the
    ''' transmission list. The dialog's Fglsh is written last, over the lookup that the indices
    ''' trigger.
    ''' </summary>
    Private Sub btnProspB6_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnProspB6.Click

        Dim frmNuovo As New frmProspettoNew
        frmNuovo.NomeFile = "11300-1_Prospetto_B6.htm"
        frmNuovo.dimensionaFrm()

        Dim bRis As System.Nullable(Of Boolean)
        bRis = frmNuovo.ShowDialog

        If bRis = True Then
            Dim vValori() As String = frmNuovo.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cmbTipoTenda.SelectedIndex = LoadNum(vValori(1))
            cmbTrasmissione.SelectedIndex = LoadNum(vValori(2))
            cmbPosizioneTenda.SelectedIndex = LoadNum(vValori(3))
            txtRiduzioneSchermatPerm_Fglsh.Text = LoadNum(vValori(0)).ToString("N02")
            If bCarica = False Then
                bSaved = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Filter for a text-input event. Only the first character decides: a digit passes. A "." or
    ''' "," is replaced by separatoreDecimale at the caret, overwriting any selection, and the
    ''' original key is swallowed. Anything else is rejected. Example: typing "," after "12" when
    ''' the separator is "." gives "12.", with the caret after the separator.
    ''' </summary>
    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtNumber As TextBox = sender
            txtNumber.SelectedText = separatoreDecimale
            txtNumber.CaretIndex = txtNumber.SelectionStart + txtNumber.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the same recomputation as leaving txtFormula, on demand.
    ''' </summary>
    Private Sub btnUguale_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnUguale.Click

        txtSuperficieSerramento.Text = CalcoloFormula(txtFormula.Text)

    End Sub

    Private Sub txtDescrizione_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtDescrizione.TextChanged

        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    Private Sub txtNumeroSerramenti_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles txtNumeroSerramenti.ValueChanged

        If bCarica = False Then
            bSaved = False
        End If

    End Sub

    ''' <summary>
    ''' This and the change handlers that follow only mark the form as changed and recompute
    ''' nothing. Derived values such as the obstruction angles are refreshed only when Applica runs
    ''' CalcoloElementoTrasparente.
    ''' </summary>
    Private Sub txtTrasmittanza_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtTrasmittanza.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub chkHT_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHT.Checked
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub chkHT_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHT.Unchecked
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtDR_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtDR.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtSuperficieVetro_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSuperficieVetro.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtFr_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFr.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtggl_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtggl.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtRiduzioneSchermatPerm_Fglsh_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtRiduzioneSchermatPerm_Fglsh.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    ''' <summary>
    ''' The distance, height or depth, and angle boxes for the obstruction and the two overhangs
    ''' feed CalcoloElementoTrasparente, which replaces an angle whenever its distance or depth is
    ''' not zero.
    ''' </summary>
    Private Sub txtOstruzioneDist_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtOstruzioneDist.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtOstruzioneAltezza_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtOstruzioneAltezza.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtOstruzioneAngolo_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtOstruzioneAngolo.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggOrizDist_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggOrizDist.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggOrizProf_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggOrizProf.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggOrizAngolo_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggOrizAngolo.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggVertDist_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggVertDist.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggVertProf_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggVertProf.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    Private Sub txtAggVertAngolo_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAggVertAngolo.TextChanged
        If bCarica = False Then
            bSaved = False
        End If
    End Sub

    ' inizializza dati schermata
    Private Sub inizializza()

        'carica combobox
        Call popolaComboBox()

    End Sub

    ''' <summary>
    ''' Fills each combo from its global array, reading the array at the moment of the call. The
    ''' exposure combo is editable only at level "0". The emissivity items are built from
    ''' separatoreDecimale, and CaricaDati matches against that text and ValidateForm reads it. Ug,
    ''' Uf and the other lookup combos start with no selection.
    ''' </summary>
    Private Sub popolaComboBox()

        With cboEsposizione
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayEsposizioneElemento)
                .Items.Add(garrayEsposizioneElemento(i))
            Next

            If livello = "0" Then
                .IsEnabled = True
            Else
                .IsEnabled = False
            End If
        End With

        With cmbOrigineDR
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayOrigineDR)
                .Items.Add(garrayOrigineDR(i))
            Next
        End With

        With cmbOrigineGgln
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayOrigineTrasmittanzaEnSolare)
                .Items.Add(garrayOrigineTrasmittanzaEnSolare(i))
            Next
        End With

        With cmbOrigineRiduzioneSchermatPerm
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayOrigineRiduzioneSchermatMob)
                .Items.Add(garrayOrigineRiduzioneSchermatMob(i))
            Next
        End With

        With cmbTipoChiusura
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayTipoChiusura)
                .Items.Add(garrayTipoChiusura(i))
            Next
        End With

        With cmbPermeabilita
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayPermeabilitaChiusuraOscurante)
                .Items.Add(garrayPermeabilitaChiusuraOscurante(i))
            Next
        End With

        With cboEmissivita
            .Items.Clear()
            .Items.Add("0" & separatoreDecimale & "837")
            .Items.Add("0" & separatoreDecimale & "400")
            .Items.Add("0" & separatoreDecimale & "200")
            .Items.Add("0" & separatoreDecimale & "100")
            .SelectedIndex = 0
        End With

        With cmbTipoVetro
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayTipoVetro)
                .Items.Add(garrayTipoVetro(i))
            Next
        End With

        With cmbTipoTenda
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayTipoTenda)
                .Items.Add(garrayTipoTenda(i))
            Next
        End With

        With cmbTrasmissione
            .Items.Clear()
            ' SetArrayTrasmissioneTenda replaces this global array whenever the curtain type
            ' changes, so here the list shows whatever the last curtain type left in it.
            For i As Integer = 0 To UBound(garrayTrasmissioneTenda)
                .Items.Add(garrayTrasmissioneTenda(i))
            Next

        End With

        With cmbPosizioneTenda
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayPosizioneTenda)
                .Items.Add(garrayPosizioneTenda(i))
            Next

        End With

        With cmbUg
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayUg)
                .Items.Add(garrayUg(i))
            Next

        End With

        With cmbUf
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayUf)
                .Items.Add(garrayUf(i))
            Next

        End With

        With cmbOrigineTrasmittanza
            .Items.Clear()
            For i As Integer = 0 To UBound(garrayOrigineTrasmittanzaSerramento)
                .Items.Add(garrayOrigineTrasmittanzaSerramento(i))
            Next
            ' Selecting the archive origin runs its handler during loading, so archive mode is the
            ' starting layout and bSaved is left alone.
            .SelectedIndex = 2
        End With

    End Sub

    ''' <summary>
    ''' Shows or collapses grdOscuranti rows 1 to 4 together, then resets the DR origin and text and
    ''' enables them only when closures are present. If the origin had a selection, resetting it
    ''' re-enters the DR-origin handler, which collapses rows 2 and 3 again for index -1. The box
    ''' enabling here runs last, so it wins.
    ''' </summary>
    Private Sub gestChiusureOscuranti(ByVal bPresenti As Boolean)

        If bPresenti = True Then

            grdOscuranti.RowDefinitions(1).Height = GridLength.Auto
            grdOscuranti.RowDefinitions(2).Height = GridLength.Auto
            grdOscuranti.RowDefinitions(3).Height = GridLength.Auto
            grdOscuranti.RowDefinitions(4).Height = GridLength.Auto

        Else

            grdOscuranti.RowDefinitions(1).Height = New GridLength(0)
            grdOscuranti.RowDefinitions(2).Height = New GridLength(0)
            grdOscuranti.RowDefinitions(3).Height = New GridLength(0)
            grdOscuranti.RowDefinitions(4).Height = New GridLength(0)


        End If

        cmbOrigineDR.SelectedIndex = -1
        cmbOrigineDR.IsEnabled = bPresenti
        txtDR.Text = ""
        txtDR.IsEnabled = bPresenti

    End Sub

    ''' <summary>
    ''' Shows or collapses rows 1 and 3 of grdSchermature, resets the factor origin (enabled only
    ''' with shading) and locks the Fglsh box until an origin is chosen. With shading, the factor is
    ''' blanked, so ValidateForm requires a value. Without shading, it becomes 1 with two decimals,
    ''' which passes the check for values above 0 up to 1.
    ''' </summary>
    Private Sub gestSchermatureMobili(ByVal bPresente As Boolean)

        If bPresente = True Then

            grdSchermature.RowDefinitions(1).Height = GridLength.Auto
            grdSchermature.RowDefinitions(3).Height = GridLength.Auto

        Else

            grdSchermature.RowDefinitions(1).Height = New GridLength(0)
            grdSchermature.RowDefinitions(3).Height = New GridLength(0)

        End If

        cmbOrigineRiduzioneSchermatPerm.SelectedIndex = -1
        cmbOrigineRiduzioneSchermatPerm.IsEnabled = bPresente
        txtRiduzioneSchermatPerm_Fglsh.IsEnabled = False
        If bPresente = True Then
            txtRiduzioneSchermatPerm_Fglsh.Text = ""
        Else
            txtRiduzioneSchermatPerm_Fglsh.Text = 1.ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' Copies the archived structure named in the code box for the current exposure. If the code is
    ''' unknown or its placement does not fit the exposure, CaricaDatiStrutturaTR returns before
    ''' touching the form.
    ''' </summary>
    Private Sub CaricaDatiCodTrasparente()

        Call CaricaDatiStrutturaTR(txtCodiceStruttura.txtBoxCodice.Text, cboEsposizione.SelectedValue)

    End Sub

    ''' <summary>
    ''' Called by the exposure handler and by the code box. The exposure text decides Fr and the
    ''' filter passed to CaricaComponentiTrasparenti. "Orizzontale (copertura)" locks Fr at 1 with
    ''' filter 6, "Orizzontale (pavimento)" locks it at 0 with filter 5, and any other exposure
    ''' unlocks Fr with filter 2. The code text is saved before the reload and written back after
    ''' it, so the box keeps its code.
    ''' </summary>
    Private Sub CaricaCodTrasparente()

        If bCarica = False Then
            bSaved = False
        End If

        Dim cod As String
        cod = txtCodiceStruttura.txtBoxCodice.Text
        Select Case cboEsposizione.SelectedValue
            Case "Orizzontale (copertura)"
                txtFr.IsEnabled = False
                btnFr.IsEnabled = False
                txtFr.Text = 1.ToString("N02")
                txtCodiceStruttura.CaricaComponentiTrasparenti(6)

            Case "Orizzontale (pavimento)"
                txtFr.IsEnabled = False
                btnFr.IsEnabled = False
                txtFr.Text = 0.ToString("N02")
                txtCodiceStruttura.CaricaComponentiTrasparenti(5)

            Case Else
                txtFr.IsEnabled = True
                btnFr.IsEnabled = True

                ' Example: the pavimento exposure sets Fr to 0, and switching back to any other
                ' exposure turns that 0 into 0.50. A non-zero Fr is kept.
                If LoadNum(txtFr.Text) = 0 Then
                    txtFr.Text = 0.5.ToString("N02")
                End If

                txtCodiceStruttura.CaricaComponentiTrasparenti(2)

        End Select

        txtCodiceStruttura.txtBoxCodice.Text = cod

    End Sub

    ' carica i dati di xmlElemento, se e' pieno
    Public Sub CaricaDati()
        ' Stored codes are 1-based and become combo indices by subtracting one, so code 1 selects
        ' the first item. CreaXMLinvolucroTrasparente writes SelectedIndex + 1, so the two
        ' conversions undo each other.
        Dim xNode As Chilkat.Xml
        Dim xChildNode As Chilkat.Xml

        ' With no element the defaults from Azzera remain.
        If CBool(xmlElemento Is Nothing) Then Exit Sub

        xNode = xmlElemento.GetChildWithTag("Esposizione")
        If xNode IsNot Nothing Then
            ' The exposure is set first, so CaricaCodTrasparente runs through the exposure handler
            ' before the code and Fr below are read; the stored Fr then replaces the default that
            ' handler may set.
            cboEsposizione.SelectedIndex = LoadNum(xNode.GetChildContent("Codice")) - 1
        End If

        xNode = xmlElemento.GetChildWithTag("Origine_Dei_Dati")
        If xNode IsNot Nothing Then
            ' The origin is matched by its description text, not by the stored code, and selecting
            ' it switches the grid layout before the remaining fields are read.
            cmbOrigineTrasmittanza.SelectedValue = xNode.GetChildContent("Descrizione")
        End If

        ' check
        xNode = XMLPointerToPath(xmlElemento, "Esposizione")
        If xNode IsNot Nothing Then

            txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")
            txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")
            txtNumeroSerramenti.Value = LoadNum(xmlElemento.GetChildContent("Numero_Serramenti"))
            ' A count of 0 is raised to 1, the lowest count ValidateForm accepts.
            If txtNumeroSerramenti.Value = 0 Then
                txtNumeroSerramenti.Value = 1
            End If

            txtFormula.Text = LoadSeparatoreDecimale(xmlElemento.GetChildContent("Formula"))

            txtSuperficieSerramento.Text = LoadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")

            xNode = xmlElemento.GetChildWithTag("Abaco")
            If xNode IsNot Nothing Then
                xChildNode = xNode.GetChildWithTag("Tipo_Vetro")
                If xChildNode IsNot Nothing Then
                    cmbUg.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Tipo_Telaio")
                If xChildNode IsNot Nothing Then
                    cmbUf.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If
            End If

            txtTrasmittanza.Text = LoadNum(xmlElemento.GetChildContent("Trasmittanza_Termica")).ToString("N03")
            ' Any Ht text other than "False", in any letter case, checks the box.
            chkHT.IsChecked = IIf(XMLValueFromPath(xmlElemento, "Ht") = "False", False, True)

            xNode = xmlElemento.GetChildWithTag("Chiusure_Oscuranti")

            If xNode IsNot Nothing Then
                ' Checking the box runs gestChiusureOscuranti, which resets the DR origin and
                ' text, so the origin, closure type, permeability and DR must be read after it. DR
                ' is read last because setting the origin or the two table combos rewrites txtDR.
                If xNode.GetChildContent("Stato") = "True" Then
                    chkChiusureOscuranti.IsChecked = True
                Else
                    chkChiusureOscuranti.IsChecked = False
                End If

                xChildNode = xNode.GetChildWithTag("Origine_Dei_Dati")
                If xChildNode IsNot Nothing Then
                    cmbOrigineDR.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Tipo_Chiusura")
                If xChildNode IsNot Nothing Then
                    cmbTipoChiusura.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Permeabilita_Chiusura")
                If xChildNode IsNot Nothing Then
                    cmbPermeabilita.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                txtDR.Text = LoadNum(xNode.GetChildContent("Resistenza_Termica_Addizionale")).ToString("N02")
            End If

            txtSuperficieVetro.Text = LoadNum(xmlElemento.GetChildContent("Superficie_Vetro")).ToString("N02")

            txtFr.Text = LoadNum(xmlElemento.GetChildContent("Fr")).ToString("N02")
            ' The selection succeeds only when the three-decimal text equals one of the four items
            ' built in popolaComboBox.
            cboEmissivita.SelectedValue = LoadNum(xmlElemento.GetChildContent("Emissivita_Superficie_Esterna")).ToString("N03")

            xNode = xmlElemento.GetChildWithTag("Trasmittanza_Energia_Solare")

            If xNode IsNot Nothing Then
                ' The origin is set before the glass type. Setting cmbTipoVetro writes its table
                ' ggl, and the stored Ggl read afterwards replaces it with three decimals.
                xChildNode = xNode.GetChildWithTag("Origine_Dei_Dati")
                If xChildNode IsNot Nothing Then
                    cmbOrigineGgln.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Tipo_Vetro")
                If xChildNode IsNot Nothing Then
                    cmbTipoVetro.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                txtggl.Text = LoadNum(xNode.GetChildContent("Ggl")).ToString("N03")
            End If

            xNode = xmlElemento.GetChildWithTag("Schermatura_Permanente")

            If xNode IsNot Nothing Then
                ' As with closures, checking the box resets the factor origin through
                ' gestSchermatureMobili. The curtain type must come before the transmission
                ' because it rebuilds the transmission list, and the stored Fglsh is written last,
                ' over any value from the lookup.
                If xNode.GetChildContent("Stato") = "True" Then
                    chkSchermatureMobili.IsChecked = True
                Else
                    chkSchermatureMobili.IsChecked = False
                End If

                xChildNode = xNode.GetChildWithTag("Origine_Dei_Dati")
                If xChildNode IsNot Nothing Then
                    cmbOrigineRiduzioneSchermatPerm.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Tipo_Tenda")
                If xChildNode IsNot Nothing Then
                    cmbTipoTenda.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Trasmissione_Tenda")
                If xChildNode IsNot Nothing Then
                    cmbTrasmissione.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                xChildNode = xNode.GetChildWithTag("Posizione_Tenda")
                If xChildNode IsNot Nothing Then
                    cmbPosizioneTenda.SelectedIndex = LoadNum(xChildNode.GetChildContent("Codice")) - 1
                End If

                txtRiduzioneSchermatPerm_Fglsh.Text = LoadNum(xNode.GetChildContent("Fglsh")).ToString("N03")
            End If

            xNode = xmlElemento.GetChildWithTag("Ostruzioni")
            If xNode IsNot Nothing Then
                txtOstruzioneDist.Text = LoadNum(xNode.GetChildContent("Distanza")).ToString("N03")
                txtOstruzioneAltezza.Text = LoadNum(xNode.GetChildContent("Altezza")).ToString("N03")
                txtOstruzioneAngolo.Text = LoadNum(xNode.GetChildContent("Angolo")).ToString("N02")

            End If

            xNode = xmlElemento.GetChildWithTag("Aggetti")
            If xNode IsNot Nothing Then
                txtAggOrizDist.Text = LoadNum(xNode.GetChildContent("Orizzontale_Distanza")).ToString("N03")
                txtAggOrizProf.Text = LoadNum(xNode.GetChildContent("Orizzontale_Profondita")).ToString("N03")
                txtAggOrizAngolo.Text = LoadNum(xNode.GetChildContent("Orizzontale_Angolo")).ToString("N02")
                txtAggVertDist.Text = LoadNum(xNode.GetChildContent("Verticale_Distanza")).ToString("N03")
                txtAggVertProf.Text = LoadNum(xNode.GetChildContent("Verticale_Profondita")).ToString("N03")
                txtAggVertAngolo.Text = LoadNum(xNode.GetChildContent("Verticale_Angolo")).ToString("N02")
            End If

            xChildNode = Nothing
            xNode = Nothing

        End If


    End Sub

    ''' <summary>
    ''' Returns True only after the code, upper-cased, passes VerificaCodiceEsistente for the
    ''' "Trasparenti" archive, its placement code fits the exposure, and its description and data
    ''' have been copied into the form. Copertura needs GIACITURA_SE, pavimento needs GIACITURA_PE,
    ''' and any other exposure needs GIACITURA_ESTERNA. A failed check returns False with the form
    ''' untouched, and ValidateForm reports that as an invalid structure code.
    ''' </summary>
    Public Function CaricaDatiStrutturaTR(ByVal idStruttura As String, ByVal espo As String) As Boolean

        Dim n0 As Chilkat.Xml

        Dim bRet As Boolean
        Dim indiceStr As Integer
        Dim giaciturastr As Integer

        If VerificaCodiceEsistente(UCase(idStruttura), n0, "Trasparenti") Then
            indiceStr = CInt(LoadNum(XMLValueFromPath(n0, "Tipo_Di_Componente|Codice")))

            giaciturastr = getCodiceGiacitura(idStruttura, "Trasparenti")

            ' The Then branches are empty: a match carries on past the Select, while a mismatch
            ' leaves through Exit Function with bRet still False.
            Select Case espo
                Case "Orizzontale (copertura)"
                    If isGiacitura(TipoGiacitura.GIACITURA_SE, giaciturastr) = True Then
                    Else
                        Exit Function
                    End If

                Case "Orizzontale (pavimento)"
                    If isGiacitura(TipoGiacitura.GIACITURA_PE, giaciturastr) = True Then
                    Else
                        Exit Function
                    End If
                Case Else
                    If isGiacitura(TipoGiacitura.GIACITURA_ESTERNA, giaciturastr) = True Then
                    Else
                        Exit Function
                    End If
            End Select

            txtDescrizione.Text = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)

            Call AggiornaDatiStruttura(n0)

            bRet = True

        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Copies values from an archived structure node into the form. The frame-type code chooses
    ''' which Output subnode supplies Ag, af and ap; any code other than 1, 2 or 3 leaves all three
    ''' at 0. The sum becomes the formula and the frame area, Ag alone becomes the glazed area, and
    ''' DR, emissivity and ggl follow from their own subnodes.
    ''' </summary>
    Public Sub AggiornaDatiStruttura(ByVal xNodeStruttura As Chilkat.Xml)

        Dim indiceTipoV As Integer
        Dim Ag As Single
        Dim af As Single
        Dim ap As Single

        Dim calcParse As New clsParse

        Dim xSubNode As Chilkat.Xml

        indiceTipoV = CInt(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Tipo_Serramento|Codice"))

        Select Case indiceTipoV
            Case 1
                Ag = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento|Ag")))
                af = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento|Af")))
                ap = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento|Ap")))

            Case 2
                Ag = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Esterno|Ag")))
                af = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Esterno|Af")))
                ap = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Esterno|Ap")))

            Case 3
                Ag = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Interno|Ag")))
                af = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Interno|Af")))
                ap = CSng(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Serramento_Interno|Ap")))

        End Select

        ' Example: Ag 1.2, af 0.3 and ap 0 give a formula that sums to 1.5. The Single values are
        ' concatenated using the current culture's number format.
        txtFormula.Text = Ag & "+" & af & "+" & ap
        txtSuperficieSerramento.Text = calcParse.ParseExpression((txtFormula.Text))
        txtTrasmittanza.Text = Format(LoadNum(XMLValueFromPath(xNodeStruttura, "Dati_Componente|Output|Trasmittanza_Termica")), "0.000")

        Dim ridp As Single

        xSubNode = XMLPointerToPath(xNodeStruttura, "Dati_Componente|Resistenza_Termica_Aggiuntiva")

        ridp = LoadNum(XMLValueFromPath(xSubNode, "Resistenza_Termica_Addizionale"))


        ' Checking chkChiusureOscuranti runs gestChiusureOscuranti, which enables the DR origin
        ' and box, and the lines after it lock them again. For the table origin, the DR-origin
        ' handler re-enables the closure combos; they are then locked and set, and their handlers
        ' recompute txtDR before the archived DR overwrites it.
        If XMLValueFromPath(xSubNode, "Tapparelle_Presenti") = "True" Then
            chkChiusureOscuranti.IsChecked = True
            cmbOrigineDR.IsEnabled = False
            txtDR.IsEnabled = False
            cmbOrigineDR.SelectedIndex = LoadNum(XMLValueFromPath(xSubNode, "Origine_Dei_Dati|Codice")) - 1

            If cmbOrigineDR.SelectedIndex = 0 Then
                cmbTipoChiusura.IsEnabled = False
                cmbPermeabilita.IsEnabled = False
                btnProspB4.IsEnabled = False

                cmbTipoChiusura.SelectedIndex = CDbl(XMLValueFromPath(xSubNode, "Tipo_Chiusura|Codice")) - 1
                cmbPermeabilita.SelectedIndex = CDbl(XMLValueFromPath(xSubNode, "Permeabilita_Chiusura|Codice")) - 1

            End If

            txtDR.Text = Format(ridp, "0.00")

        Else
            ' Without closures, the DR origin and value are cleared. If the box was checked,
            ' unchecking it also runs gestChiusureOscuranti(False).
            chkChiusureOscuranti.IsChecked = False
            cmbOrigineDR.SelectedIndex = -1
            txtDR.Text = ""
        End If

        txtSuperficieVetro.Text = Format(Ag, "0.00")

        xSubNode = XMLPointerToPath(xNodeStruttura, "Dati_Componente|Apporti_Solari")

        cboEmissivita.Text = Format(LoadNum(XMLValueFromPath(xSubNode, "Emissivita_Superficie_Esterna")), "0.000")
        cmbOrigineGgln.SelectedIndex = CDbl(XMLValueFromPath(xSubNode, "Origine_Dei_Dati|Codice")) - 1

        ' With the table origin, the glass type is set and its handler writes the table ggl. The
        ' archived Ggl written next wins, and the B5 button stays locked.
        If cmbOrigineGgln.SelectedIndex = 0 Then
            cmbTipoVetro.SelectedIndex = CDbl(XMLValueFromPath(xSubNode, "Tipo_Vetro|Codice")) - 1
            btnProspB5.IsEnabled = False
        End If

        txtggl.Text = Format(LoadNum(XMLValueFromPath(xSubNode, "Ggl")), "0.000")

    End Sub

    ''' <summary>
    ''' Looks up Fglsh only when the curtain type, transmission and position are all chosen. The
    ''' type (0 to 3) and the transmission (0 to 2) pick a pair of values, and the position picks
    ''' the first or second through Choose(index + 1). Example: type 2, transmission 1 and position
    ''' 1 give "0.37", written with two decimals. Type 3 ignores the transmission, and its
    ''' transmission list has a single entry.
    ''' </summary>
    Private Sub SelezionaFattoreCorrezioneTenda()

        Dim Fglsh As String

        If cmbTipoTenda.SelectedIndex <> -1 And cmbTrasmissione.SelectedIndex <> -1 And cmbPosizioneTenda.SelectedIndex <> -1 Then
            Select Case cmbTipoTenda.SelectedIndex
                Case 0
                    Select Case cmbTrasmissione.SelectedIndex
                        Case 0
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.25", "0.1")

                        Case 1
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.3", "0.15")

                        Case 2
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.45", "0.35")

                    End Select
                Case 1
                    Select Case cmbTrasmissione.SelectedIndex
                        Case 0
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.65", "0.55")

                        Case 1
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.80", "0.75")

                        Case 2
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.95", "0.95")

                    End Select
                Case 2
                    Select Case cmbTrasmissione.SelectedIndex
                        Case 0
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.42", "0.17")

                        Case 1
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.57", "0.37")

                        Case 2
                            Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.77", "0.57")

                    End Select
                Case 3
                    Fglsh = Choose(cmbPosizioneTenda.SelectedIndex + 1, "0.2", "0.08")

            End Select


            txtRiduzioneSchermatPerm_Fglsh.Text = LoadNum(Fglsh).ToString("N02")

        End If

    End Sub

    ''' <summary>
    ''' Replaces the global garrayTrasmissioneTenda with the transmission choices for the curtain
    ''' type and refills cmbTrasmissione from it; clearing the items drops the current selection.
    ''' For index -1 or any value outside 0 to 3, the previous array is kept, so the list is rebuilt
    ''' unchanged.
    ''' </summary>
    Private Sub SetArrayTrasmissioneTenda(ByVal IndexTipoTenda As Integer)

        ' array cmbTrasmissioneTenda
        Select Case IndexTipoTenda
            Case 0
                garrayTrasmissioneTenda = {"0,05", "0,1", "0,3"}
            Case 1
                garrayTrasmissioneTenda = {"0,5", "0,7", "0,9"}
            Case 2
                garrayTrasmissioneTenda = {"0,1", "0,3", "0,5"}
            Case 3
                garrayTrasmissioneTenda = {"0,05"}

        End Select

        Dim i As Integer

        With cmbTrasmissione
            .Items.Clear()

            For i = 0 To UBound(garrayTrasmissioneTenda)
                .Items.Add(garrayTrasmissioneTenda(i))
            Next

        End With

    End Sub

    ''' <summary>
    ''' Checks every field and collects all messages instead of stopping at the first. bRet becomes
    ''' True on any error, and the function returns its negation. Ranges: count 1 to 9999, areas
    ''' above 0 up to 9999999, transmittance above 0 up to 7 (checked unless the data comes from the
    ''' archive), resistance above 0 up to 99 (checked only with closures), and emissivity, ggl,
    ''' Fgl+sh and Fr above 0 up to 1. Fr may be 0 when the exposure locks the field.
    ''' </summary>
    Public Function ValidateForm() As Boolean

        Dim valore As Single
        Dim bRet As Boolean

        bRet = False
        ' Messages and highlight colours from an earlier run are cleared first, so each call shows
        ' only the current errors.
        Call ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtNumeroSerramenti.Background = Brushes.White
        txtSuperficieSerramento.Background = Brushes.White
        txtSuperficieVetro.Background = Brushes.White
        txtFormula.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White
        cboEmissivita.BorderBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboEmissivita.BorderThickness = New Thickness(1)
        txtDR.Background = Brushes.White
        txtggl.Background = Brushes.White
        txtRiduzioneSchermatPerm_Fglsh.Background = Brushes.White
        txtFr.Background = Brushes.White
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White


        If Trim(txtDescrizione.Text) = "" Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire una descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bRet = True
        End If

        valore = txtNumeroSerramenti.Value

        If valore <= 0 Or valore > 9999 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per il numero di serramenti!")
            txtNumeroSerramenti.Background = Brushes.Salmon
            bRet = True
        End If

        If Trim(txtFormula.Text) = "" Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "La formula inserita non è valida!")
            txtFormula.Background = Brushes.Salmon
            bRet = True
        Else
            ' The frame area is recomputed from the formula before it is checked. With an empty
            ' formula, the old area stays in place and is still checked below.
            txtSuperficieSerramento.Text = CalcoloFormula(txtFormula.Text)
        End If

        valore = LoadNum(txtSuperficieSerramento.Text)

        If valore <= 0 Or valore > 9999999 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per la superficie serramento!")
            txtSuperficieSerramento.Background = Brushes.Salmon
            bRet = True
        ElseIf valore < LoadNum(txtSuperficieVetro.Text) And LoadNum(txtSuperficieVetro.Text) > 0 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "La superficie del serramento non può essere inferiore della superficie vetrata!")
            txtSuperficieVetro.Background = Brushes.Salmon
            bRet = True
        End If

        If cmbOrigineTrasmittanza.SelectedIndex <> 2 Then
            valore = LoadNum(txtTrasmittanza.Text)
            If valore <= 0 Or valore > 7 Then
                Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per la trasmittanza!")
                txtTrasmittanza.Background = Brushes.Salmon
                bRet = True
            End If
        End If

        ' The combo has no text background to colour, so an error is shown by a thick salmon
        ' border instead; the reset at the top restores the grey 1-pixel border.
        valore = LoadNum(cboEmissivita.Text)
        If valore <= 0 Or valore > 1 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per l'emissività!")
            cboEmissivita.BorderBrush = Brushes.Salmon
            cboEmissivita.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If chkChiusureOscuranti.IsChecked = True Then

            valore = LoadNum(txtDR.Text)
            If valore <= 0 Or valore > 99 Then
                Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per la resistenza termica addizionale!")
                txtDR.Background = Brushes.Salmon
                bRet = True
            End If

        End If

        valore = LoadNum(txtggl.Text)
        If valore <= 0 Or valore > 1 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per la trasmittanza solare!")
            txtggl.Background = Brushes.Salmon
            bRet = True
        End If

        valore = LoadNum(txtSuperficieVetro.Text)
        If valore <= 0 Or valore > 9999999 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per la superficie vetrata!")
            txtSuperficieVetro.Background = Brushes.Salmon
            bRet = True
        ElseIf valore > LoadNum(txtSuperficieSerramento.Text) And LoadNum(txtSuperficieSerramento.Text) > 0 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "La superficie vetrata non può essere maggiore della superficie del serramento!")
            txtSuperficieSerramento.Background = Brushes.Salmon
            bRet = True
        End If

        valore = LoadNum(txtRiduzioneSchermatPerm_Fglsh.Text)
        If valore <= 0 Or valore > 1 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per il fattore di riduzione per schermature mobili!")
            txtRiduzioneSchermatPerm_Fglsh.Background = Brushes.Salmon
            bRet = True
        End If

        valore = LoadNum(txtFr.Text)
        ' Example: the pavimento exposure sets Fr to 0 and locks the box, which passes; a wall
        ' exposure with Fr 0 fails.
        If valore < 0 Or valore > 1 Or (valore = 0 And txtFr.IsEnabled) Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Inserire un valore valido per il fattore di forma tra componente e volta celeste!")
            txtFr.Background = Brushes.Salmon
            bRet = True
        End If

        ' In archive mode the code is checked by reloading the structure, so a valid code also
        ' refreshes the archived values in the form.
        If cmbOrigineTrasmittanza.SelectedIndex = 2 Then
            Dim codComp As String = txtCodiceStruttura.txtBoxCodice.Text
            If CaricaDatiStrutturaTR(codComp, cboEsposizione.SelectedValue) = False Then
                Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "Codice struttura trasparente non valido!")
                txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon
                bRet = True
            End If
        End If

        ' The final check reports a zero frame area as an invalid formula even if an earlier check
        ' already flagged the area, so one problem can produce more than one message.
        If LoadNum(txtSuperficieSerramento.Text) = 0 Then
            Call ucMsg.NuovoMessaggio(livelloMessaggio.ERRORE, "La formula inserita non è valida!")
            txtSuperficieSerramento.Background = Brushes.Salmon
            bRet = True
        End If

        ValidateForm = Not bRet
    End Function

    ''' <summary>
    ''' For the obstruction, the horizontal overhang and the vertical overhang in turn, a non-zero
    ''' distance or height/depth makes CalcolaAngolo derive the angle; otherwise the typed angle is
    ''' kept. Either way the angle is rewritten with two decimals. With movable shading off, Fglsh
    ''' is forced to 1.
    ''' </summary>
    Private Sub CalcoloElementoTrasparente()

        Dim valDist As Single
        Dim valAltezza As Single
        Dim valore As Single


        valDist = LoadNum(txtOstruzioneDist.Text)
        valAltezza = LoadNum(txtOstruzioneAltezza.Text)

        If valDist <> 0 Or valAltezza <> 0 Then
            valore = CalcolaAngolo(valDist, valAltezza)
        Else
            valore = LoadNum(txtOstruzioneAngolo.Text)
        End If

        txtOstruzioneAngolo.Text = valore.ToString("N02")


        valDist = LoadNum(txtAggOrizDist.Text)
        valAltezza = LoadNum(txtAggOrizProf.Text)

        If valDist <> 0 Or valAltezza <> 0 Then
            valore = CalcolaAngolo(valDist, valAltezza)
        Else
            valore = LoadNum(txtAggOrizAngolo.Text)
        End If

        txtAggOrizAngolo.Text = valore.ToString("N02")

        valDist = LoadNum(txtAggVertDist.Text)
        valAltezza = LoadNum(txtAggVertProf.Text)

        If valDist <> 0 Or valAltezza <> 0 Then
            valore = CalcolaAngolo(valDist, valAltezza)
        Else
            valore = LoadNum(txtAggVertAngolo.Text)
        End If

        txtAggVertAngolo.Text = valore.ToString("N02")

        If chkSchermatureMobili.IsChecked = False Then
            txtRiduzioneSchermatPerm_Fglsh.Text = "1"

        End If

        Dim Ff As Single
        Ff = CSng(calcolaFf(LoadNum(txtSuperficieVetro.Text), LoadNum(txtSuperficieSerramento.Text)))
    End Sub

    ''' <summary>
    ''' One minus the glass area over the frame area: glass 1.44 and frame 1.8 give 0.2. A zero
    ''' frame area returns 0 instead of dividing.
    ''' </summary>
    Private Function calcolaFf(ByVal SuperficieVetro As Double, ByVal SuperficieSerramento As Double) As Double

        calcolaFf = 0
        If SuperficieSerramento <> 0 Then
            calcolaFf = 1 - (SuperficieVetro / SuperficieSerramento)
        End If

    End Function


    ''' <summary>
    ''' Five times the emissivity: 0.837 gives 4.185, which CreaXMLinvolucroTrasparente stores as
    ''' "hr".
    ''' </summary>
    Function calcolaHr(ByVal emissivita As Double) As Double

        calcolaHr = 5 * emissivita

    End Function


    ''' <summary>
    ''' Appends the form's state to xmlElemento as new children, in the layout CaricaDati reads
    ''' back. Combo choices are stored as SelectedIndex + 1 together with their text, so an empty
    ''' selection is stored as code 0. The heating and cooling totals multiply a single-unit area by
    ''' the unit count and by 1 or 0, taken from the element's own Riscaldamento and Raffrescamento
    ''' flags; a flag other than "True" zeroes its total.
    ''' </summary>
    Public Sub CreaXMLinvolucroTrasparente()
        Dim xNode As Chilkat.Xml
        Dim xSubNode As Chilkat.Xml

        Dim intRisc As Integer
        Dim intRaff As Integer
        Dim CodEsposizione As Integer

        intRisc = IIf(XMLValueFromPath(xmlElemento, "Riscaldamento") = "True", 1, 0)
        intRaff = IIf(XMLValueFromPath(xmlElemento, "Raffrescamento") = "True", 1, 0)


        xNode = xmlElemento.NewChild("Esposizione", "")
        xNode.NewChild("Codice", cboEsposizione.SelectedIndex + 1)
        xNode.NewChild("Descrizione", cboEsposizione.Text)
        xNode.NewChild("Acronimo", ConvertiEsposizioneDaDescrizione(cboEsposizione.SelectedValue, CodEsposizione))


        xNode = xmlElemento.NewChild("Origine_Dei_Dati", "")
        xNode.NewChild("Codice", cmbOrigineTrasmittanza.SelectedIndex + 1)
        xNode.NewChild("Descrizione", cmbOrigineTrasmittanza.Text)

        xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)

        xmlElemento.NewChild("Descrizione", txtDescrizione.Text)
        xmlElemento.NewChild("Numero_Serramenti", ReplaceComma(txtNumeroSerramenti.Text))

        xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtFormula.Text))

        xmlElemento.NewChild("Unita_Misura", "m²")

        Dim ris As Single

        ' Example: a frame area of 1.8 with 3 units, heating "True" and cooling not "True", stores
        ' 5.4 under Valore/Riscaldamento and 0 under Raffrescamento, while Risultato keeps the
        ' single-unit 1.8.
        ris = LoadNum(txtSuperficieSerramento.Text) * LoadNum(txtNumeroSerramenti.Text)
        xmlElemento.NewChild("Risultato", ReplaceComma(txtSuperficieSerramento.Text))

        xNode = xmlElemento.NewChild("Valore", "")
        xNode.NewChild("Riscaldamento", ReplaceComma(ris * intRisc))
        xNode.NewChild("Raffrescamento", ReplaceComma(ris * intRaff))

        ' Only the table origin writes an Abaco block; for a typed or archived U, only
        ' Trasmittanza_Termica below records the value.
        Select Case cmbOrigineTrasmittanza.SelectedIndex
            Case 0
                xNode = xmlElemento.NewChild("Abaco", "")
                xSubNode = xNode.NewChild("Tipo_Vetro", "")
                xSubNode.NewChild("Codice", cmbUg.SelectedIndex + 1)
                xSubNode.NewChild("Descrizione", cmbUg.Text)
                xSubNode = xNode.NewChild("Tipo_Telaio", "")
                xSubNode.NewChild("Codice", cmbUf.SelectedIndex + 1)
                xSubNode.NewChild("Descrizione", cmbUf.Text)
                xNode.NewChild("Valore", ReplaceComma(Format(txtTrasmittanza.Text, "0.000")))

            Case 1

            Case 2

        End Select

        xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(txtTrasmittanza.Text))
        xmlElemento.NewChild("Ht", IIf(chkHT.IsChecked, "True", "False"))
        xmlElemento.NewChild("Emissivita_Superficie_Esterna", ReplaceComma(cboEmissivita.Text))

        xNode = xmlElemento.NewChild("Chiusure_Oscuranti", "")
        xNode.NewChild("Stato", IIf(chkChiusureOscuranti.IsChecked, "True", "False"))

        ' Closure and curtain details are written only when their boxes are checked; CaricaDati
        ' then finds no detail nodes and leaves those combos as Azzera reset them.
        If chkChiusureOscuranti.IsChecked = True Then

            xSubNode = xNode.NewChild("Origine_Dei_Dati", "")
            xSubNode.NewChild("Codice", cmbOrigineDR.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbOrigineDR.Text)

            xSubNode = xNode.NewChild("Tipo_Chiusura", "")
            xSubNode.NewChild("Codice", cmbTipoChiusura.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbTipoChiusura.Text)

            xSubNode = xNode.NewChild("Permeabilita_Chiusura", "")
            xSubNode.NewChild("Codice", cmbPermeabilita.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbPermeabilita.Text)

            xNode.NewChild("Resistenza_Termica_Addizionale", ReplaceComma(txtDR.Text))
        End If


        xNode = xmlElemento.NewChild("Trasmittanza_Energia_Solare", "")
        xSubNode = xNode.NewChild("Origine_Dei_Dati", "")
        xSubNode.NewChild("Codice", cmbOrigineGgln.SelectedIndex + 1)
        xSubNode.NewChild("Descrizione", cmbOrigineGgln.Text)

        xSubNode = xNode.NewChild("Tipo_Vetro", "")
        xSubNode.NewChild("Codice", cmbTipoVetro.SelectedIndex + 1)
        xSubNode.NewChild("Descrizione", cmbTipoVetro.Text)

        xNode.NewChild("Ggl", ReplaceComma(txtggl.Text))

        xmlElemento.NewChild("Superficie_Vetro", ReplaceComma(txtSuperficieVetro.Text))

        ris = LoadNum(txtSuperficieVetro.Text) * LoadNum(txtNumeroSerramenti.Text)
        xNode = xmlElemento.NewChild("Superficie_Vetro_Totale", "")
        xNode.NewChild("Riscaldamento", ReplaceComma(ris * intRisc))
        xNode.NewChild("Raffrescamento", ReplaceComma(ris * intRaff))

        xNode = xmlElemento.NewChild("Schermatura_Permanente", "")
        xNode.NewChild("Stato", IIf(chkSchermatureMobili.IsChecked, "True", "False"))

        If chkSchermatureMobili.IsChecked = True Then
            xSubNode = xNode.NewChild("Origine_Dei_Dati", "")
            xSubNode.NewChild("Codice", cmbOrigineRiduzioneSchermatPerm.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbOrigineRiduzioneSchermatPerm.Text)

            xSubNode = xNode.NewChild("Tipo_Tenda", "")
            xSubNode.NewChild("Codice", cmbTipoTenda.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbTipoTenda.Text)

            xSubNode = xNode.NewChild("Trasmissione_Tenda", "")
            xSubNode.NewChild("Codice", cmbTrasmissione.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbTrasmissione.Text)

            xSubNode = xNode.NewChild("Posizione_Tenda", "")
            xSubNode.NewChild("Codice", cmbPosizioneTenda.SelectedIndex + 1)
            xSubNode.NewChild("Descrizione", cmbPosizioneTenda.Text)
        End If

        ' Fglsh is written whether or not shading is present, so the 1 set when shading is off is
        ' stored too.
        xNode.NewChild("Fglsh", ReplaceComma(txtRiduzioneSchermatPerm_Fglsh.Text))

        xNode = xmlElemento.NewChild("Schermatura_Mobile", "")
        xNode.NewChild("Stato", IIf(chkSchermatureMobili.IsChecked, "True", "False"))

        xNode = xmlElemento.NewChild("Ostruzioni", "")
        xNode.NewChild("Distanza", ReplaceComma(txtOstruzioneDist.Text))
        xNode.NewChild("Altezza", ReplaceComma(txtOstruzioneAltezza.Text))
        xNode.NewChild("Angolo", ReplaceComma(txtOstruzioneAngolo.Text))

        xNode = xmlElemento.NewChild("Aggetti", "")
        xNode.NewChild("Orizzontale_Distanza", ReplaceComma(txtAggOrizDist.Text))
        xNode.NewChild("Orizzontale_Profondita", ReplaceComma(txtAggOrizProf.Text))
        xNode.NewChild("Orizzontale_Angolo", ReplaceComma(txtAggOrizAngolo.Text))
        xNode.NewChild("Verticale_Distanza", ReplaceComma(txtAggVertDist.Text))
        xNode.NewChild("Verticale_Profondita", ReplaceComma(txtAggVertProf.Text))
        xNode.NewChild("Verticale_Angolo", ReplaceComma(txtAggVertAngolo.Text))

        xmlElemento.NewChild("Fr", ReplaceComma(txtFr.Text))
        ' Rse and Dter are fixed values written with every element.
        xmlElemento.NewChild("Rse", "0.04")

        Dim hr As Single
        hr = CSng(calcolaHr(LoadNum(cboEmissivita.Text)))
        xmlElemento.NewChild("hr", ReplaceComma(hr))
        xmlElemento.NewChild("Dter", "11")

        xNode = Nothing

        ' At level 0, the saved exposure is checked against the element with
        ' ControllaCongruenzaEsposizione after all children have been written.
        If livello = 0 Then
            Call ControllaCongruenzaEsposizione(xmlElemento, 1, cboEsposizione.SelectedIndex + 1)
        End If

    End Sub

    ''' <summary>
    ''' Saves only when Applica accepts the form. SalvaXmlTVW runs with the caller's node, confTmp
    ''' and TipoC before CreaXMLinvolucroTrasparente appends the element's children, and only then
    ''' is bSaved set True. A failed validation returns False and writes nothing.
    ''' </summary>
    Public Function Salva(ByVal xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, ByVal TipoC As String) As Boolean

        Salva = False

        If Applica() Then

            Call SalvaXmlTVW(xn0, confTmp, TipoC)
            CreaXMLinvolucroTrasparente()
            bSaved = True
            Salva = True
        End If
    End Function

    ''' <summary>
    ''' Validates, then derives the angles and Fglsh in CalcoloElementoTrasparente. bSaved becomes
    ''' False, so a form that has been applied but not saved still counts as unsaved.
    ''' </summary>
    Public Function Applica() As Boolean

        Applica = False

        If ValidateForm() Then
            CalcoloElementoTrasparente()
            bSaved = False
            Applica = True
        End If

    End Function

    ''' <summary>
    ''' Puts every field back to its default: exposure cleared only at level 0, one unit, emissivity
    ''' 0.837, Fglsh 1, HT checked and the archive origin. gestChiusureOscuranti and
    ''' gestSchermatureMobili are called explicitly because setting IsChecked to False raises
    ''' Unchecked only when the box was checked, and the layout has to be reset either way.
    ''' </summary>
    Public Sub Azzera()

        txtCodiceStruttura.txtBoxCodice.Text = ""
        If livello = 0 Then
            cboEsposizione.SelectedIndex = -1
        End If
        txtDescrizione.Text = ""
        txtNumeroSerramenti.Value = 1
        txtSuperficieSerramento.Text = ""
        txtFormula.Text = ""
        txtTrasmittanza.Text = ""
        cboEmissivita.Text = Format(0.837, "0.000")

        cmbOrigineDR.SelectedIndex = -1
        txtDR.Text = ""

        cmbOrigineGgln.SelectedIndex = -1
        txtggl.Text = ""

        txtSuperficieVetro.Text = ""

        cmbOrigineRiduzioneSchermatPerm.SelectedIndex = -1
        txtRiduzioneSchermatPerm_Fglsh.Text = "1"
        txtFr.Text = ""

        cmbTipoChiusura.SelectedIndex = -1
        cmbPermeabilita.SelectedIndex = -1
        cmbTipoVetro.SelectedIndex = -1
        cmbTipoTenda.SelectedIndex = -1
        cmbTrasmissione.SelectedIndex = -1
        cmbPosizioneTenda.SelectedIndex = -1

        ' Selecting origin 2 puts the form back in the archive-mode layout, whatever mode was
        ' active before.
        cmbOrigineTrasmittanza.SelectedIndex = 2

        cmbUg.SelectedIndex = -1
        cmbUf.SelectedIndex = -1

        chkChiusureOscuranti.IsChecked = False
        gestChiusureOscuranti(False)
        chkSchermatureMobili.IsChecked = False
        gestSchermatureMobili(False)

        chkHT.IsChecked = True

        txtOstruzioneDist.Text = ""
        txtOstruzioneAltezza.Text = ""
        txtOstruzioneAngolo.Text = ""

        txtAggOrizDist.Text = ""
        txtAggOrizProf.Text = ""
        txtAggOrizAngolo.Text = ""

        txtAggVertDist.Text = ""
        txtAggVertProf.Text = ""
        txtAggVertAngolo.Text = ""

    End Sub


End Class
