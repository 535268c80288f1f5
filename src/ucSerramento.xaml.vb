' Provides the window-element input panel for a thermal-transmittance calculation, covering glass
' area, frame, panels, spacer and a grid of glass layers. It computes the glass value (Ug), frame
' value (Uf) and spacer value (Ul/Ud) either from built-in tables or from typed values, and
' combines them through mAltro.CalcUw. Combo-box SelectionChanged handlers drive visibility,
' enabling and recalculation, so setting SelectedIndex in code also runs them. Inizializza must
' fill the combos before LeggiXML restores them from Chilkat Xml, and CreaXML writes the same
' nodes back. With Option Compare Text, the = comparisons on strings below ignore case.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports C1.WPF.FlexGrid
Imports IXDEZA.Miei_Controlli
Imports IXDEZA.mVariabili
Imports IXDEZA.mFunction
Imports IXDEZA.mFunctionXml
Imports IXDEZA.mGlobalFunctions
Imports IXDEZA.mAltro
Imports IXDEZA.CalcRs
Imports Chilkat
Imports System.Threading.Thread


Public Class ucSerramento
    Inherits System.Windows.Controls.UserControl

    Public tipo As Integer 'serramento interno o esterno (in funzione dei campi di inserimento)
    ''' <summary>
    ''' Read by CalcUf, CalcoloKTelaioDaRes and CalcRs.CalcUg, and public so the host can set them.
    ''' RecuperaRsiRse is raised just before each read, but its ByVal arguments are copies, so only
    ''' writes to these fields change the values used.
    ''' </summary>
    Public RSi, RSe As Single

    ''' <summary>
    ''' Raised immediately before every calculation that reads RSi and RSe, passing their current
    ''' values.
    ''' </summary>
    Public Event RecuperaRsiRse(ByVal RSi As Single, ByVal Rse As Single)
    ''' <summary>
    ''' Sends the emissivity of a glass row to the host: after an edit in column 3 of the grid, and
    ''' for row 0 when the glass data come from the table or are recalculated.
    ''' </summary>
    Public Event RecuperaEmissivita(ByVal emiss As Single)
    ''' <summary>
    ''' False while glass data come from the layer grid, and True when Ug is typed by hand.
    ''' </summary>
    Public Event AbilitaEmissivita(ByVal abilita As Boolean)
    ''' <summary>
    ''' Arguments follow AbilitaTelaioCarrier: (True, False) for a manual frame, (False, True) for a
    ''' tabulated frame of type index 2, and (False, False) for any other tabulated frame.
    ''' </summary>
    Public Event AbilitaTelaio(ByVal chk As Boolean, ByVal ValChk As Boolean)

    ''' <summary>
    ''' Layer rows shown in grdVetri: even indexes are panes and odd indexes are gaps, so 1, 2 or 3
    ''' panes give 1, 3 or 5 rows. Every calculation and the XML code depend on this alternation.
    ''' </summary>
    Private lstVetri As New ObservableCollection(Of cVetro)
    ''' <summary>
    ''' Private copy of the autocomposition data for this control. It is swapped in and out of the
    ''' shared PassaggioInfissi around each use of wndInfissi.
    ''' </summary>
    Private PassaggioDatiAutocomposizione As Infissi
    ''' <summary>
    ''' Set by KeyboardLostFocus when the editor TextBox loses focus, so CellEditEnding uses the
    ''' text captured at that moment instead of the editor's current text.
    ''' </summary>
    Private focusChanged As Boolean
    Private textValue As String

    ''' <summary>
    ''' set iniziale della lingua (solo italiano)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ucSerramento_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The it-IT culture makes Format, ToString("N03") and culture-aware number parsing use a
        ' comma as the decimal separator. This is why grid edits turn "." into ",".
        CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("it-IT")
        CurrentThread.CurrentCulture = CurrentThread.CurrentUICulture
        Me.Language = XmlLanguage.GetLanguage(CurrentThread.CurrentCulture.Name)
        ' Binding runs only after the culture is set, so the grid formats numbers with it.
        popolaGrdVetri()
    End Sub

    Private Sub btnCodice_Click(sender As Object, e As RoutedEventArgs)
        ' The button sits inside a grid row, so its DataContext is that row's cVetro.
        Dim v1 = CType(CType(sender, FrameworkElement).DataContext, cVetro)
        If v1 Is Nothing Then Exit Sub
        ' Only pane rows, named "Vetro n", open the material picker; gap rows are ignored.
        If v1.Nome.StartsWith("Vet") Then
            Dim idx = lstVetri.IndexOf(v1)
            Dim v As New wndMateriali
            v.CercaCosa = "vet"
            v.IsEnabled = True
            ' On confirmation, only the code and conductivity of the chosen material are copied
            ' into the row; emissivity and thickness stay as they were.
            If v.ShowDialog = True Then
                lstVetri(idx).Codice = v.xMat.Codice
                lstVetri(idx).Conduttivita = v.xMat.Conduttivita
                v.Close()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Me.Grdvetri
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub grdVetri_BeginningEdit(sender As Object, e As CellEditEventArgs) Handles grdVetri.BeginningEdit
        ' Pane rows (CodVisible "Visible") cannot edit column 5. Gap rows cannot edit column 3,
        ' which CellEditEnding treats as emissivity.
        If e.Row >= 0 And e.Row < lstVetri.Count Then
            If (lstVetri(e.Row).CodVisible).ToUpper = "VISIBLE" Then
                If e.Column = 5 Then
                    e.Cancel = True
                End If
            Else
                If e.Column = 3 Then
                    e.Cancel = True
                End If
            End If
        End If

    End Sub

    Private Sub grdVetri_CellEditEnding(sender As Object, e As CellEditEventArgs) Handles grdVetri.CellEditEnding
        If TypeOf e.Editor Is Border Then
            Dim tb = TryCast((TryCast(e.Editor, Border)).Child, TextBox)
            ' If focus left the editor, KeyboardLostFocus has already stored its text. That value
            ' is written back with commas and the flag is cleared for the next edit.
            If focusChanged = True Then
                tb.Text = textValue.Replace(".", ",")
                focusChanged = False
            Else
                tb.Text = tb.Text.Replace(".", ",")
            End If
        End If


        ' Column 3 is the emissivity column; the new value of the edited row goes straight to the
        ' host.
        If e.Column = 3 Then
            RaiseEvent RecuperaEmissivita(lstVetri(e.Row).Emissivita)
        End If

    End Sub

    Private Sub grdVetri_PrepareCellForEdit(sender As Object, e As CellEditEventArgs) Handles grdVetri.PrepareCellForEdit
        If TypeOf e.Editor Is Border Then
            Dim tb = TryCast((TryCast(e.Editor, Border)).Child, TextBox)
            ' Clears any stale focus capture before listening to the new editor.
            focusChanged = False
            ' The handler is attached each time an editor is prepared.
            AddHandler tb.LostKeyboardFocus, AddressOf KeyboardLostFocus
        End If


    End Sub

    Private Sub grdVetri_Loaded(sender As Object, e As RoutedEventArgs) Handles grdVetri.Loaded
        ' Header height of 50 leaves room for multi-line column titles.
        grdVetri.ColumnHeaders.Rows(0).Height = 50
    End Sub

    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As Input.TextCompositionEventArgs)
        ' Meant for PreviewTextInput: digits, "." and "," pass and any other character is
        ' swallowed by setting Handled.
        If Char.IsNumber(e.Text, 0) OrElse e.Text = "." Or e.Text = "," Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub btnAutocomposizione_Click(sender As Object, e As RoutedEventArgs) Handles btnAutocomposizione.Click
        Dim w As New wndInfissi
        ' The shared PassaggioInfissi is loaded with this control's data before the dialog opens,
        ' and copied back afterwards even when the dialog is cancelled.
        PassaggioInfissi = PassaggioDatiAutocomposizione
        w.ShowDialog()
        If w.DialogResult = True Then
            txtAg.Text = w.Ag
            txtAf.Text = w.Af
            txtAp.Text = w.Ap
            txtLg.Text = w.Lg
        End If
        PassaggioDatiAutocomposizione = PassaggioInfissi
    End Sub

    Private Sub cboAutocomposizione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAutocomposizione.SelectionChanged

        ' Index 0 is manual entry, so the four size boxes are editable. Index 1 is
        ' autocomposition, where the values come only from the wndInfissi dialog.
        If cboAutocomposizione.SelectedIndex = 0 Then
            btnAutocomposizione.IsEnabled = False
            txtAg.IsEnabled = True
            txtAf.IsEnabled = True
            txtAp.IsEnabled = True
            txtLg.IsEnabled = True
        End If

        If cboAutocomposizione.SelectedIndex = 1 Then
            btnAutocomposizione.IsEnabled = True
            txtAg.IsEnabled = False
            txtAf.IsEnabled = False
            txtAp.IsEnabled = False
            txtLg.IsEnabled = False
        End If
    End Sub

    Private Sub cboOrigineDatiTelaio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTelaio.SelectionChanged

        Select Case cboOrigineDatiTelaio.SelectedIndex
            ' Table mode shows the frame-type row and the hidden row 4, hides the d-coefficient
            ' row and the metal-section grid until cboTipoTelaio chooses them, and disables txtUf
            ' because Uf is computed.
            Case 0
                grdTelaio.RowDefinitions(1).Height = GridLength.Auto
                grdTelaio.RowDefinitions(4).Height = GridLength.Auto
                grdTelaio.RowDefinitions(2).Height = New GridLength(0)
                grdMetalTT.Visibility = Windows.Visibility.Collapsed
                ' With two or more panes and a tabulated spacer, the frame type already picked for
                ' the spacer is copied into cboTipoTelaio. Its handler then copies the type back
                ' to the spacer combo and recomputes Uf.
                If cbonumLastre.SelectedIndex > 0 AndAlso cboOrigineDatiDistanziatore.SelectedIndex = 0 AndAlso cbpTipoTelaioDist.SelectedIndex <> -1 Then cboTipoTelaio.SelectedIndex = cbpTipoTelaioDist.SelectedIndex
                cbpTipoTelaioDist.IsEnabled = False
                txtUf.IsEnabled = False
                btnCalcUf.IsEnabled = True
            ' Manual mode hides the frame-type row and lets the user type Uf and pick the spacer
            ' frame type freely.
            Case 1
                grdTelaio.RowDefinitions(1).Height = New GridLength(0)
                grdTelaio.RowDefinitions(4).Height = GridLength.Auto
                cbpTipoTelaioDist.IsEnabled = True
                txtUf.IsEnabled = True
                btnCalcUf.IsEnabled = False
        End Select
        Me.AbilitaTelaioCarrier()
    End Sub

    ''' <summary>
    ''' Tells the host which frame inputs to enable; see the RecuperaRsiRse-style events above for
    ''' the argument pairs.
    ''' </summary>
    Private Sub AbilitaTelaioCarrier()
        If cboOrigineDatiTelaio.SelectedIndex = 0 Then
            If cboTipoTelaio.SelectedIndex = 2 Then RaiseEvent AbilitaTelaio(False, True) Else RaiseEvent AbilitaTelaio(False, False)
        Else
            RaiseEvent AbilitaTelaio(True, False)
        End If
    End Sub

    Private Sub cboTipoTelaio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoTelaio.SelectionChanged
        ' Indexes 0 and 1 (the wood types) show row 2, whose d value feeds txtd. Index 2 shows the
        ' metal grid including its row 0 for the distance. Index 3 shows the metal grid without
        ' that row. Other types show neither.
        Select Case cboTipoTelaio.SelectedIndex
            Case 0, 1
                grdTelaio.RowDefinitions(2).Height = GridLength.Auto
                grdMetalTT.Visibility = Windows.Visibility.Collapsed
            Case 2
                grdTelaio.RowDefinitions(2).Height = New GridLength(0)
                grdMetalTT.Visibility = Windows.Visibility.Visible
                grdMetalTT.RowDefinitions(0).Height = GridLength.Auto
            Case 3
                grdTelaio.RowDefinitions(2).Height = New GridLength(0)
                grdMetalTT.Visibility = Windows.Visibility.Visible
                grdMetalTT.RowDefinitions(0).Height = New GridLength(0)
            Case Else
                grdTelaio.RowDefinitions(2).Height = New GridLength(0)
                grdMetalTT.Visibility = Windows.Visibility.Collapsed
                grdMetalTT.RowDefinitions(0).Height = New GridLength(0)
        End Select

        Me.AbilitaTelaioCarrier()

        ' Keeps the spacer frame type in step with the frame type.
        cbpTipoTelaioDist.SelectedIndex = cboTipoTelaio.SelectedIndex
        ' CalcUf numbers types from 1, hence the +1. For example, index 0 (hard wood) with d = 50
        ' takes the point (50, 2.39) from the first table.
        txtUf.Text = Format(CalcUf(cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text)), "0.000")
    End Sub

    Private Sub cboOrigineDatiVetro_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiVetro.SelectionChanged
        Select Case cboOrigineDatiVetro.SelectedIndex
            ' Table mode rebuilds the layer rows for the current pane count before reading row 0's
            ' emissivity, so lstVetri(0) exists when the event is raised.
            Case 0
                grdVetri.Visibility = Windows.Visibility.Visible
                Me.CboNumLastreChange()
                txtUg.IsEnabled = False
                btnCalcUg.IsEnabled = True
                RaiseEvent RecuperaEmissivita(lstVetri(0).Emissivita)
                RaiseEvent AbilitaEmissivita(False)

            ' Manual mode hides the grid and keeps lstVetri unchanged, so switching back restores
            ' the earlier rows.
            Case 1
                grdVetri.Visibility = Windows.Visibility.Collapsed
                txtUg.IsEnabled = True
                btnCalcUg.IsEnabled = False
                RaiseEvent AbilitaEmissivita(True)
        End Select
        ' Recalculates only in table mode; in manual mode CalcoloKVetro leaves the typed Ug
        ' untouched.
        Me.CalcoloKVetro()
    End Sub




    Private Sub cboOrigineDatiDistanziatore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiDistanziatore.SelectionChanged
        ' Index 0 shows the tabulated spacer inputs and computes Ud with btnCalcUd; index 1 lets
        ' the user type Ud.
        Select Case cboOrigineDatiDistanziatore.SelectedIndex
            Case 0
                grdDistUNI.Visibility = Windows.Visibility.Visible
                txtUd.IsEnabled = False
                btnCalcUd.IsEnabled = True
            Case 1
                grdDistUNI.Visibility = Windows.Visibility.Collapsed
                txtUd.IsEnabled = True
                btnCalcUd.IsEnabled = False
        End Select

    End Sub

    Private Sub btnCalcUg_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcUg.Click
        ' Recomputes Ug from the grid rows (only in table mode) and, in that mode, sends pane 1's
        ' emissivity to the host again.
        CalcoloKVetro()
        If cboOrigineDatiVetro.SelectedIndex = 0 Then
            RaiseEvent RecuperaEmissivita(lstVetri(0).Emissivita)
        End If
    End Sub


    Private Sub btnCalcUf_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcUf.Click
        ' Same calculation as the frame-type handler, with the Single result assigned to the text
        ' box directly.
        txtUf.Text = CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text))
    End Sub

    Private Sub btnCalcUd_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcUd.Click
        ' A spacer exists only between panes, so a single pane clears Ud. Trattamento is passed
        ' 0-based, where 1 means a coated low-emissivity pane.
        If LoadNum(cbonumLastre.Text) > 1 Then
            txtUd.Text = Format(CalcUl(cbpTipoTelaioDist.SelectedIndex + 1, cboTrattamento.SelectedIndex, LoadNum(cbonumLastre.Text), chkAltaEff.IsChecked), "0.000")
        Else
            txtUd.Text = Nothing
        End If

    End Sub

    Private Sub cbonumLastre_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbonumLastre.SelectionChanged
        Me.CboNumLastreChange()
    End Sub

    Private Sub popolaGrdVetri()

        Dim lView As New ListCollectionView(lstVetri)
        focusChanged = False
        textValue = ""

        ' The grid binds to the collection currently held in lstVetri.
        grdVetri.ItemsSource = lstVetri

        ' VetriCellFactory supplies the cells for grdVetri.
        grdVetri.CellFactory = New VetriCellFactory

    End Sub

    Private Sub KeyboardLostFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        ' Keeps the last text of the TextBox that lost focus, for use in grdVetri_CellEditEnding.
        If TypeOf e.OldFocus Is TextBox Then
            Dim txt = TryCast(e.OldFocus, TextBox)
            textValue = txt.Text
            focusChanged = True
        End If
    End Sub

    Public Sub Inizializza()

        ' Clearing a combo's items drops its selection, so each SelectedIndex set afterwards
        ' raises SelectionChanged and runs the matching handler in the order written here.
        With cboOrigineDatiTelaio
            .Items.Clear()
            .Items.Add("UNI EN ISO 10077-1:2007 Appendice D")
            .Items.Add("Inserimento manuale")
            .SelectedIndex = 1
        End With

        With cboOrigineDatiPannelli
            .Items.Clear()
            .Items.Add("Inserimento manuale")
            .SelectedIndex = 0
        End With

        With cboOrigineDatiVetro
            .Items.Clear()
            .Items.Add("UNI EN ISO 10077-1:2007  paragrafo 5.2")
            .Items.Add("Inserimento manuale")
            ' Selecting table mode runs CboNumLastreChange. cbonumLastre has no selection yet, so
            ' one pane row is created and its emissivity is sent to the host.
            .SelectedIndex = 0
        End With


        With cboOrigineDatiDistanziatore
            .Items.Clear()
            .Items.Add("UNI EN ISO 10077-1:2007  Appendice E")
            .Items.Add("Inserimento manuale")
            ' Setting manual spacer entry disables btnCalcUd and enables txtUd before the spacer
            ' box is hidden below.
            .SelectedIndex = 1
        End With

        With cboTipoTelaio
            .Items.Clear()
            .Items.Add("Legno duro (densità 700 Kg/m³)")
            .Items.Add("Legno tenero (densità 500 Kg/m³)")
            .Items.Add("Telai metallici con taglio termico")
            .Items.Add("Telai metallici senza taglio termico")
            .Items.Add("Poliuretano con anima di metallo")
            .Items.Add("Poliuretano con una camera")
            .Items.Add("PVC - profilo vuoto con due camere")
            .Items.Add("PVC - profilo vuoto con tre camere")
        End With

        With cbpTipoTelaioDist
            .Items.Clear()
            .Items.Add("Legno duro (densità 700 Kg/m³)")
            .Items.Add("Legno tenero (densità 500 Kg/m³)")
            .Items.Add("Telai metallici con taglio termico")
            .Items.Add("Telai metallici senza taglio termico")
            .Items.Add("Poliuretano con anima di metallo")
            .Items.Add("Poliuretano con una camera")
            .Items.Add("PVC - profilo vuoto con due camere")
            .Items.Add("PVC - profilo vuoto con tre camere")
        End With

        With cboTrattamento
            .Items.Clear()
            .Items.Add("Vetro non rivestito")
            .Items.Add("Vetro rivestito a bassa emissività")
        End With

        ' Stays hidden until CboNumLastreChange sees two or more panes.
        GBoxDistanziatore.Visibility = Windows.Visibility.Collapsed

        With cbonumLastre
            .Items.Clear()
            .Items.Add("1")
            .Items.Add("2")
            .Items.Add("3")
        End With

        With cboAutocomposizione
            .Items.Clear()
            .Items.Add("Inserimento manuale")
            .Items.Add("Autocomposizione")
            .SelectedIndex = 0
        End With

        ' Default autocomposition data: one sash, no upper or lower light, and "5;5;5;5" frame
        ' strings for both lights.
        With PassaggioDatiAutocomposizione
            .areaForo = 0
            .hForo = 0
            .hSopraluce = 0
            .hSottoluce = 0
            .lForo = 0
            .numeroAnte = 1

            .numeroSezioni = ""
            .pannello = ""
            .vincolaProporzioni = ""

            .pannelloSopra = False
            .pannelloSotto = False
            .sopraluce = False
            .sottoluce = False

            .sTelaio = ""
            .telaioSopraluce = "5;5;5;5"
            .telaioSottoluce = "5;5;5;5"

        End With

        ' The shared structure is reset as well, so a later dialog opening does not show data from
        ' another control.
        PassaggioInfissi.lForo = 0
        PassaggioInfissi.hForo = 0
        PassaggioInfissi.areaForo = 0
        PassaggioInfissi.numeroAnte = 0

        PassaggioInfissi.numeroSezioni = ""
        PassaggioInfissi.pannello = ""
        PassaggioInfissi.sTelaio = ""
        PassaggioInfissi.vincolaProporzioni = ""

        PassaggioInfissi.sopraluce = False
        PassaggioInfissi.hSopraluce = 0
        PassaggioInfissi.telaioSopraluce = ""
        PassaggioInfissi.telaioBloccatoSopra = True
        PassaggioInfissi.pannelloSopra = False
        PassaggioInfissi.sottoluce = False
        PassaggioInfissi.hSottoluce = 0
        PassaggioInfissi.telaioSottoluce = ""
        PassaggioInfissi.telaioBloccatoSotto = True
        PassaggioInfissi.pannelloSotto = False
    End Sub

    Public Function RitornaEmissivita(ByVal idx As Integer) As Single
        Dim emissivita As Single = 0
        ' idx counts panes from 0, and pane idx sits at row idx*2. For example, idx 1 reads row 2
        ' ("Vetro 2"). An out-of-range idx returns 0.
        If idx > -1 And idx * 2 < lstVetri.Count Then
            If Not lstVetri(idx) Is Nothing Then
                emissivita = lstVetri(idx * 2).Emissivita
            End If
        End If
        Return emissivita
    End Function

    Public Sub Accoppiata(ByVal acc As Boolean)
        If acc Then
            ' Hidden, unlike Collapsed, keeps the layout space of the hidden boxes, so the glass
            ' box does not move.
            Me.GBoxTelaio.Visibility = Windows.Visibility.Hidden
            Me.GBoxPannelli.Visibility = Windows.Visibility.Hidden
            Me.GBoxVetri.Visibility = Windows.Visibility.Visible
            Me.GBoxDistanziatore.Visibility = Windows.Visibility.Hidden
        Else
            Me.GBoxTelaio.Visibility = Windows.Visibility.Visible
            Me.GBoxPannelli.Visibility = Windows.Visibility.Visible
            Me.GBoxVetri.Visibility = Windows.Visibility.Visible
            Me.GBoxDistanziatore.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub CboNumLastreChange()

        Dim idxLastra As Integer = cbonumLastre.SelectedIndex
        ' Row counts for 1, 2 and 3 panes, using the pane/gap alternation of lstVetri.
        Dim lastre() = {1, 3, 5}
        If cbonumLastre.SelectedIndex > 0 Then
            GBoxDistanziatore.Visibility = Windows.Visibility.Visible
        Else
            GBoxDistanziatore.Visibility = Windows.Visibility.Collapsed
        End If


        ' In manual glass mode only the spacer box visibility follows the pane count; the rows are
        ' kept.
        If cboOrigineDatiVetro.SelectedIndex = 1 Then Exit Sub

        ' With no pane count chosen, one pane is assumed.
        If idxLastra = -1 Then idxLastra = 0


        ' Rows are added two at a time from the current count. For example, going from 1 row to 5
        ' runs t = 1 (gap 1 and pane 2) and t = 3 (gap 2 and pane 3).
        If lstVetri.Count < lastre(idxLastra) Then 'aggiungo vetri
            Dim c = lstVetri.Count
            For t = c To lastre(idxLastra) - 1 Step 2
                Select Case t
                    Case 0
                        Dim v1 = New cVetro
                        lstVetri = New ObservableCollection(Of cVetro)
                        v1.Nome = "Vetro 1"
                        v1.CodVisible = "Visible"
                        v1.Conduttivita = 1.0
                        v1.Emissivita = 0.837
                        v1.GasID = -1
                        v1.GasVisible = "Hidden"

                        lstVetri.Add(v1)
                    Case 1
                        Dim v1 = New cVetro
                        v1.Nome = "Intercapedine 1"
                        v1.Conduttivita = 0
                        v1.Emissivita = 0
                        v1.GasID = -1
                        v1.CodVisible = "Hidden"
                        v1.GasVisible = "Visible"
                        lstVetri.Add(v1)

                        v1 = New cVetro
                        v1.Nome = "Vetro 2"
                        v1.CodVisible = "Visible"
                        v1.Conduttivita = 1.0
                        v1.Emissivita = 0.837
                        v1.GasVisible = "Hidden"
                        lstVetri.Add(v1)
                    Case 3
                        Dim v1 = New cVetro
                        v1.Nome = "Intercapedine 2"
                        v1.Conduttivita = 0
                        v1.Emissivita = 0
                        v1.GasID = -1
                        v1.CodVisible = "Hidden"
                        v1.GasVisible = "Visible"
                        lstVetri.Add(v1)

                        v1 = New cVetro
                        v1.Nome = "Vetro 3"
                        v1.CodVisible = "Visible"
                        v1.Conduttivita = 1.0
                        v1.Emissivita = 0.837
                        v1.GasVisible = "Hidden"
                        lstVetri.Add(v1)

                End Select
            Next

        ElseIf lstVetri.Count > lastre(idxLastra) Then 'cancello vetri
            ' Removes from the end. For example, going from 5 rows to 1 removes rows 4, 3, 2 and
            ' 1, keeping pane 1 and its edited values.
            For t = lstVetri.Count - 1 To lastre(idxLastra) Step -1
                lstVetri.RemoveAt(t)
            Next
        End If
        ' Pane-specific layout applies only when tipo is 2. Two panes (3 rows) hide the spacer box
        ' and three panes (5 rows) show it. In manual size mode both also enable txtLg.
        Select Case lastre(idxLastra)
            Case 3
                If tipo <> 2 Then Exit Sub
                Me.GBoxDistanziatore.Visibility = Windows.Visibility.Collapsed
                If cboAutocomposizione.SelectedIndex = 0 Then txtLg.IsEnabled = True

            Case 5

                If tipo = 2 Then
                    Me.GBoxDistanziatore.Visibility = Windows.Visibility.Visible
                    If cboAutocomposizione.SelectedIndex = 0 Then txtLg.IsEnabled = True
                End If

        End Select
    End Sub

    ''' <summary>
    ''' determina la trasmittanza del telaio, inserendo il tipo, le dimensione ed eventualmente il coefficiente d o la distanza
    ''' secondo l'appendice D della UNI EN ISO 10077-1:2007
    ''' </summary>
    ''' <param name="tipo"></param>
    ''' <param name="dlegno"></param>
    ''' <param name="dmetallo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcUf(ByVal tipo As Integer, ByVal dlegno As Integer, ByVal dmetallo As Integer) As Single
        Dim x(9), y(9) As Single, i As Integer, ris As Single
        ' Refreshes RSi and RSe for the metal-frame cases, which use them in CalcoloKTelaioDaRes.
        RaiseEvent RecuperaRsiRse(RSi, RSe)

        ris = 0
        Select Case tipo
            Case 1
                ' x holds the d values and y the matching Uf values for hard wood, six points in
                ' indexes 0 to 5. The argument 5 passed below matches the last filled index.
                For i = 1 To 6
                    x(i - 1) = Choose(i, 30, 50, 100, 150, 160, 170)
                Next
                For i = 1 To 6
                    y(i - 1) = Choose(i, 2.7, 2.39, 1.72, 1.32, 1.26, 1.2)
                Next
                ' dlegno is the value of txtd.
                ris = InterpLineare(x, y, 5, dlegno)
            Case 2
                For i = 1 To 6
                    x(i - 1) = Choose(i, 30, 50, 100, 150, 160, 170)
                Next
                For i = 1 To 6
                    y(i - 1) = Choose(i, 2.32, 2.03, 1.47, 1.1, 1.05, 1.0)
                Next
                ris = InterpLineare(x, y, 5, dlegno)
            ' For a metal frame with a thermal break, the table maps the distance in txtdist
            ' (indexes 0 to 9) to a resistance. That resistance is then combined with the section
            ' areas.
            Case 3
                For i = 1 To 10
                    x(i - 1) = Choose(i, 0, 4, 8, 12, 16, 20, 24, 28, 32, 36)
                Next
                For i = 1 To 10
                    y(i - 1) = Choose(i, 0, 0.06, 0.105, 0.14, 0.17, 0.193, 0.21, 0.22, 0.227, 0.23)
                Next
                ris = InterpLineare(x, y, 9, dmetallo)
                ' Converts the interpolated resistance into a frame transmittance, weighting the
                ' surface resistances by the areas in txtA2, txtA4, txtA7, txtA8 and txtAf.
                ris = CalcoloKTelaioDaRes(ris, LoadNum(txtA2.Text), LoadNum(txtA4.Text), LoadNum(txtA7.Text), LoadNum(txtA8.Text), LoadNum(txtAf.Text))
            Case 4
                ' Without a thermal break the frame adds no resistance of its own, so only the
                ' area-weighted surface resistances remain.
                ris = CalcoloKTelaioDaRes(0, LoadNum(txtA2.Text), LoadNum(txtA4.Text), LoadNum(txtA7.Text), LoadNum(txtA8.Text), LoadNum(txtAf.Text))
            ' Types 5 to 8 use fixed values; any type outside 1 to 8 returns 0.
            Case 5
                ris = 2.8
            Case 6
                ris = 2.6
            Case 7
                ris = 2.2
            Case 8
                ris = 2.0

        End Select
        Return ris
    End Function


    Private Function CalcUl(ByVal TipoTelaio As Integer, ByVal Trattamento As Integer, ByVal nlastre As Integer, ByVal efficienza As Boolean) As Single
        Dim idx As Integer, usi() As Single = {0, 0, 0, 0}
        Dim Ul As Single = 0

        ' Gives 0 for a single pane or for a frame type outside 1 to 8, such as 0 when no spacer
        ' frame type is selected.
        If nlastre > 1 And (TipoTelaio > 0 And TipoTelaio <= 8) Then
            Select Case TipoTelaio
                Case 1 To 2
                    For i = 1 To 4
                        usi(i - 1) = Choose(i, 0.06, 0.08, 0.05, 0.06)
                    Next
                Case 3
                    For i = 1 To 4
                        usi(i - 1) = Choose(i, 0.08, 0.11, 0.06, 0.08)
                    Next
                Case 4
                    For i = 1 To 4
                        usi(i - 1) = Choose(i, 0.02, 0.05, 0.01, 0.04)
                    Next
                Case 5 To 8
                    For i = 1 To 4
                        usi(i - 1) = Choose(i, 0.06, 0.08, 0.05, 0.06)
                    Next
            End Select


            ' Column choice inside usi: 1 = standard uncoated, 2 = standard coated, 3 = high
            ' efficiency uncoated, 4 = high efficiency coated. For example, type 3, coated,
            ' standard picks usi(1) = 0.11.
            idx = 1
            If efficienza Then idx = 3
            If Trattamento = 1 Then idx += 1

            Ul = usi(idx - 1)
        End If
        Return Ul
    End Function

    Private Sub CalcoloKVetro()

        Dim Conduttivita As New List(Of Single)
        Dim Spessore As New List(Of Single)

        Dim SpessoreIntercapedine As New List(Of Single)
        Dim EmissivitaVetri As New List(Of Single)
        Dim TipoGas As New List(Of CalcRs.TipoGas)

        ' Works only in table mode, and the only effect is writing txtUg.
        If cboOrigineDatiVetro.SelectedIndex = 0 Then
            ' CalcRs.CalcUg receives the pane count minus one, so 1 pane gives 0 and 3 panes give
            ' 2.
            Dim numlastre As Integer = LoadNum(cbonumLastre.Text) - 1
            If numlastre > -1 Then

                ' Even rows are panes; their conductivity, thickness and emissivity go in order
                ' from pane 1.
                For t = 0 To lstVetri.Count - 1 Step 2
                    Conduttivita.Add(lstVetri(t).Conduttivita)
                    Spessore.Add(lstVetri(t).Spessore)
                    EmissivitaVetri.Add(lstVetri(t).Emissivita)
                Next

                If numlastre > 0 Then
                    ' Odd rows are gaps, and they exist only with two or more panes.
                    For t = 1 To lstVetri.Count - 1 Step 2
                        SpessoreIntercapedine.Add(lstVetri(t).Spessore)
                        ' GasID is the position in cVetro.GetGas(); it is shifted down by one
                        ' before being used as a CalcRs.TipoGas value.
                        TipoGas.Add(lstVetri(t).GasID - 1)
                    Next
                End If

                RaiseEvent RecuperaRsiRse(RSi, RSe)
                ' "N03" under it-IT writes three decimals with a comma, the same form LoadNum
                ' reads back elsewhere.
                txtUg.Text = CalcRs.CalcUg(RSi, RSe, numlastre, Conduttivita.ToArray(), Spessore.ToArray(), SpessoreIntercapedine.ToArray(), EmissivitaVetri.ToArray(), TipoGas.ToArray()).ToString("N03")
            End If

        End If
    End Sub

    ''' <summary>
    ''' calcolo della trasmittanza del telaio secondo ISO 10077
    ''' </summary>
    ''' <param name="Res">Resistenza del pannello di telaio</param>
    ''' <param name="A2">sezione del meetallo tra intercapedine e muro</param>
    ''' <param name="A4"> sezione di metallo nell'intercapedine</param>
    ''' <param name="A7">sezione della parte esterna di metallo dell'intercapedine</param>
    ''' <param name="A8">sezione metallica esterna al muro</param>
    ''' <param name="Af">sezione del telaio, escluso il metallo all' interno dell' intercapedine</param>
    ''' <returns>trasmittanza telaio</returns>
    ''' <remarks></remarks>
    Private Function CalcoloKTelaioDaRes(ByVal Res As Single, ByVal A2 As Single, ByVal A4 As Single, ByVal A7 As Single, A8 As Single, Af As Single) As Single

        Dim ris As Single
        Dim Rsiw, Rsew As Single

        ' A zero area sum leaves Rsiw at 0 instead of dividing by zero. For example, RSi 0.13, Af
        ' 1 and A2 + A4 = 1 give Rsiw = 0.13 × 1/2 = 0.065.
        If Af + A2 + A4 <> 0 Then
            Rsiw = RSi * (Af / (Af + A2 + A4))
        End If

        ' Rsew works the same way on the outer side with A7 and A8.
        If Af + A7 + A8 <> 0 Then Rsew = RSe * (Af / (Af + A7 + A8))

        ' Uf is the inverse of the total resistance. For example, Rsiw 0.13, Res 0 and Rsew 0.04
        ' give 1/0.17 ≈ 5.88. A zero total returns 0.
        If Rsiw + Res + Rsew <> 0 Then
            ris = 1 / (Rsiw + Res + Rsew)
        Else
            ris = 0
        End If

        Return ris

    End Function

    Public Sub LeggiXML(ByVal xn1 As Xml, ByVal numserr As Integer)
        Dim xi As Xml
        ' Resets every combo first, so each value set below raises its handler from a known state.
        Me.Inizializza()
        ' numserr picks the node: 1 reads "Serramento" and falls back to "Serramento_Interno", 2
        ' reads "Serramento_Interno", and 3 or 4 read "Serramento_Esterno".
        Select Case numserr
            Case 1 'serramento monovetro
                xi = xn1.FindChild("Serramento")
                If xi Is Nothing Then xi = xn1.FindChild("Serramento_Interno")
            Case 2 'serramento interno
                xi = xn1.FindChild("Serramento_Interno")
            Case 3, 4 'serramento esterno
                xi = xn1.FindChild("Serramento_Esterno")
        End Select

        ' XML codes are 1-based and combo indexes 0-based, so 1 gives index 0. The same -1
        ' conversion is used for each Codice read below.
        Me.cboAutocomposizione.SelectedIndex = (XMLValueFromPath(xi, "Origine_Dimensioni|Codice")) - 1

        ' The dialog's leggiXML fills the shared PassaggioInfissi, which is then kept as this
        ' control's autocomposition data.
        If Me.cboAutocomposizione.SelectedIndex = 1 Then
            Dim w As New wndInfissi
            w.leggiXML(xi)
            PassaggioDatiAutocomposizione = PassaggioInfissi
        End If
        txtAg.Text = LoadNum(xi.GetChildContent("Ag"))

        If xi IsNot Nothing Then
            ' Setting the text selects the matching pane count. Its handler builds the layer rows
            ' before the glass nodes are read further down.
            cbonumLastre.Text = LoadNum(xi.GetChildContent("Numero_Lastre"))
        End If

        ' numserr 4 holds only glass area, pane count and glass data; frame, panels, Af, Ap, Lg
        ' and spacer are skipped, mirroring CreaXML.
        If numserr <> 4 Then
            txtAf.Text = LoadNum(xi.GetChildContent("Af"))
            txtAp.Text = LoadNum(xi.GetChildContent("Ap"))
            txtLg.Text = LoadNum(xi.GetChildContent("Lg"))

            ' Setting the frame origin, and then the type, runs their handlers, which recompute
            ' txtUf. The stored Uf read after them overwrites that result.
            cboOrigineDatiTelaio.SelectedIndex = (XMLValueFromPath(xi, "Telaio|Origine_Dei_Dati|Codice")) - 1
            Select Case cboOrigineDatiTelaio.SelectedIndex
                Case 0
                    cboTipoTelaio.SelectedIndex = (XMLValueFromPath(xi, "Telaio|Tipo_Telaio|Codice")) - 1
                    Select Case cboTipoTelaio.SelectedIndex
                        Case 0, 1
                            txtd.Text = LoadNum(XMLValueFromPath(xi, "Telaio|Coefficiente_d"))
                        Case 2, 3
                            If cboTipoTelaio.SelectedIndex = 2 Then txtdist.Text = LoadNum(XMLValueFromPath(xi, "Telaio|Distanza"))
                            txtA2.Text = LoadNum(XMLValueFromPath(xi, "Telaio|A2"))
                            txtA7.Text = LoadNum(XMLValueFromPath(xi, "Telaio|A7"))
                            txtA4.Text = LoadNum(XMLValueFromPath(xi, "Telaio|A4"))
                            txtA8.Text = LoadNum(XMLValueFromPath(xi, "Telaio|A8"))
                    End Select


            End Select
            ' The saved Uf wins over any value recomputed by the handlers above.
            txtUf.Text = LoadNum(XMLValueFromPath(xi, "Telaio|Trasmittanza_Termica"))

            cboOrigineDatiPannelli.SelectedIndex = (XMLValueFromPath(xi, "Pannelli|Origine_Dei_Dati|Codice")) - 1
            txtUp.Text = LoadNum(XMLValueFromPath(xi, "Pannelli|Trasmittanza_Termica"))
        End If

        ' Each row's node name is its Nome with spaces replaced, for example "Vetro 2" becomes
        ' "Vetro_2" and "Intercapedine 1" becomes "Intercapedine_1", matching the names written by
        ' CreaXML.
        cboOrigineDatiVetro.SelectedIndex = (XMLValueFromPath(xi, "Vetro|Origine_Dei_Dati|Codice")) - 1
        Select Case cboOrigineDatiVetro.SelectedIndex
            Case 0
                For t = 0 To lstVetri.Count - 1
                    If lstVetri(t).Nome.StartsWith("Vet") Then
                        lstVetri(t).Codice = XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|Codice")
                        lstVetri(t).Conduttivita = LoadNum(XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|ConduttivitaCalcolo"))
                        lstVetri(t).Emissivita = LoadNum(XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|Emissivita_Superficie_Esterna"))
                        lstVetri(t).Spessore = LoadNum(XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|Spessore"))
                    Else
                        ' The gas is stored by name; its position in cVetro.GetGas() becomes
                        ' GasID. The = comparison ignores case under Option Compare Text, and an
                        ' unknown name leaves -1.
                        Dim temp As String = XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|Tipo_Gas")
                        Dim listagas() = cVetro.GetGas()
                        Dim idxgas As Integer = -1
                        lstVetri(t).Spessore = LoadNum(XMLValueFromPath(xi, "Vetro|" + lstVetri(t).Nome.Replace(" ", "_") + "|Spessore"))
                        For c = 0 To listagas.Count - 1
                            If listagas(c) = temp Then idxgas = c : Exit For
                        Next
                        lstVetri(t).GasID = idxgas
                    End If

                Next

        End Select

        ' The saved Ug is restored last, so it replaces anything computed while rows were being
        ' filled.
        txtUg.Text = LoadNum(XMLValueFromPath(xi, "Vetro|Trasmittanza_Termica"))

        If numserr <> 4 Then
            If LoadNum(cbonumLastre.Text) > 1 Then
                cboOrigineDatiDistanziatore.SelectedIndex = (XMLValueFromPath(xi, "Distanziatore|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiDistanziatore.SelectedIndex
                    Case 0
                        cbpTipoTelaioDist.SelectedIndex = (XMLValueFromPath(xi, "Distanziatore|Tipo_Telaio|Codice")) - 1
                        cboTrattamento.SelectedIndex = (XMLValueFromPath(xi, "Distanziatore|Trattamento|Codice")) - 1
                End Select
                ' Compared as text, so "true" in any case also checks the box.
                chkAltaEff.IsChecked = IIf(XMLValueFromPath(xi, "Distanziatore|Efficienza") = "True", True, False)
                txtUd.Text = LoadNum(XMLValueFromPath(xi, "Distanziatore|Trasmittanza_Termica"))
            End If
        End If

        xi = Nothing
    End Sub

    Public Sub CreaXML(ByVal xn1 As Xml, ByVal numserr As Integer)
        Dim xi As Xml, xTelaio As Xml, icc As Integer
        ' The node names match those read by LeggiXML for the same numserr.
        Select Case numserr
            Case 1 'serramento monovetro
                xi = xn1.NewChild("Serramento", "")
            Case 2 'serramento interno
                xi = xn1.NewChild("Serramento_Interno", "")
            Case 3, 4 'serramento esterno
                xi = xn1.NewChild("Serramento_Esterno", "")
        End Select


        Dim xc As Xml = xi.NewChild("Origine_Dimensioni", "")
        ' Codes are stored 1-based, the inverse of the -1 in LeggiXML.
        xc.NewChild("Codice", cboAutocomposizione.SelectedIndex + 1)
        xc.NewChild("Descrizione", cboAutocomposizione.SelectedValue)

        ' The autocomposition data are placed in the shared PassaggioInfissi so that
        ' wndInfissi.salvaXml writes them under this node.
        If Me.cboAutocomposizione.SelectedIndex = 1 Then
            PassaggioInfissi = PassaggioDatiAutocomposizione
            Dim w As New wndInfissi
            w.salvaXml(xi)
        End If

        xi.NewChild("Ag", ReplaceComma(txtAg.Text))

        If numserr <> 4 Then
            xi.NewChild("Af", ReplaceComma(txtAf.Text))
            xi.NewChild("Ap", ReplaceComma(txtAp.Text))
        End If

        xi.NewChild("Numero_Lastre", ReplaceComma(cbonumLastre.Text))

        If numserr <> 4 Then

            xi.NewChild("Lg", ReplaceComma(txtLg.Text))

            xTelaio = xi.NewChild("Telaio", "")
            Dim xcI As Xml = xTelaio.NewChild("Origine_Dei_Dati", "")
            xcI.NewChild("Codice", cboOrigineDatiTelaio.SelectedIndex + 1)
            xcI.NewChild("Descrizione", cboOrigineDatiTelaio.Text)
            Select Case cboOrigineDatiTelaio.SelectedIndex
                Case 0
                    Dim xcT As Xml = xTelaio.NewChild("Tipo_Telaio", "")
                    xcT.NewChild("Codice", cboTipoTelaio.SelectedIndex + 1)
                    xcT.NewChild("Descrizione", cboTipoTelaio.Text)
                    Select Case cboTipoTelaio.SelectedIndex
                        Case 0, 1
                            xTelaio.NewChild("Coefficiente_d", ReplaceComma(txtd.Text))
                        Case 2, 3
                            If cboTipoTelaio.SelectedIndex = 2 Then xTelaio.NewChild("Distanza", ReplaceComma(txtdist.Text))
                            xTelaio.NewChild("A2", ReplaceComma(txtA2.Text))
                            xTelaio.NewChild("A7", ReplaceComma(txtA7.Text))
                            xTelaio.NewChild("A4", ReplaceComma(txtA4.Text))
                            xTelaio.NewChild("A8", ReplaceComma(txtA8.Text))

                    End Select

            End Select
            ' Uf is passed through LoadNum before ReplaceComma, so the value is stored as a
            ' number, not as the raw typed text.
            xTelaio.NewChild("Trasmittanza_Termica", ReplaceComma(LoadNum(txtUf.Text)))

            xTelaio = xi.NewChild("Pannelli", "")
            xcI = xTelaio.NewChild("Origine_Dei_Dati", "")
            xcI.NewChild("Codice", cboOrigineDatiPannelli.SelectedIndex + 1)
            xcI.NewChild("Descrizione", cboOrigineDatiPannelli.Text)
            xTelaio.NewChild("Trasmittanza_Termica", ReplaceComma(txtUp.Text))
        End If 'numserr <>4
        Dim xV As Xml = xi.NewChild("Vetro", "")
        Dim xVI As Xml
        Dim xVT As Xml
        Dim xInt As Xml
        xVT = xV.NewChild("Origine_Dei_Dati", "")
        xVT.NewChild("Codice", cboOrigineDatiVetro.SelectedIndex + 1)
        xVT.NewChild("Descrizione", cboOrigineDatiVetro.Text)
        ' Layer nodes are written only in table mode; manual mode stores only the typed Ug below.
        Select Case cboOrigineDatiVetro.SelectedIndex
            Case 0
                If LoadNum(cbonumLastre.Text) > 0 Then
                    Dim icv As Integer = 1, iint As Integer = 1
                    For icc = 0 To lstVetri.Count - 1
                        ' Even rows become "Vetro_n" with an empty Tipo_Gas. Odd rows become
                        ' "Intercapedine_n" with only thickness and gas name. Both counters start
                        ' at 1, so names line up with the row names LeggiXML rebuilds.
                        If icc Mod 2 = 0 Then
                            xVI = xV.NewChild("Vetro_" + icv.ToString(), "")
                            xVI.NewChild("Codice", lstVetri(icc).Codice)
                            xVI.NewChild("ConduttivitaCalcolo", ReplaceComma(lstVetri(icc).Conduttivita.ToString))
                            xVI.NewChild("Emissivita_Superficie_Esterna", ReplaceComma(lstVetri(icc).Emissivita.ToString))
                            xVI.NewChild("Spessore", ReplaceComma(lstVetri(icc).Spessore.ToString))
                            xVI.NewChild("Tipo_Gas", "")
                            icv += 1
                        Else
                            xInt = xV.NewChild("Intercapedine_" + iint.ToString(), "")
                            xInt.NewChild("Codice", "")
                            xInt.NewChild("ConduttivitaCalcolo", "")
                            xInt.NewChild("Emissivita_Superficie_Esterna", "")
                            xInt.NewChild("Spessore", ReplaceComma(lstVetri(icc).Spessore.ToString))
                            xInt.NewChild("Tipo_Gas", lstVetri(icc).Gas)
                            iint += 1
                        End If

                    Next

                End If

        End Select

        xV.NewChild("Trasmittanza_Termica", ReplaceComma(txtUg.Text))

        If numserr <> 4 Then
            ' A spacer node is written only for two or more panes and never for numserr 4.
            If LoadNum(cbonumLastre.Text) > 1 Then
                xV = xi.NewChild("Distanziatore", "")
                xVT = xV.NewChild("Origine_Dei_Dati", "")
                xVT.NewChild("Codice", cboOrigineDatiDistanziatore.SelectedIndex + 1)
                xVT.NewChild("Descrizione", cboOrigineDatiDistanziatore.Text)
                Select Case cboOrigineDatiDistanziatore.SelectedIndex
                    Case 0
                        Dim xcDist As Xml = xV.NewChild("Tipo_Telaio", "")
                        xcDist.NewChild("Codice", cbpTipoTelaioDist.SelectedIndex + 1)
                        xcDist.NewChild("Descrizione", cbpTipoTelaioDist.Text)

                        xcDist = xV.NewChild("Trattamento", "")
                        xcDist.NewChild("Codice", cboTrattamento.SelectedIndex + 1)
                        xcDist.NewChild("Descrizione", cboTrattamento.Text)
                End Select
                ' Stored as "True" or "False", the form LeggiXML tests.
                xV.NewChild("Efficienza", IIf(chkAltaEff.IsChecked.Value, "True", "False"))
                xV.NewChild("Trasmittanza_Termica", ReplaceComma(txtUd.Text))
            End If
        End If
    End Sub

    ''' <summary>
    ''' restituisce la trasmittanza del serramento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcoloTrasmittanzaSerramenti() As Single
        ' Order matters: Uf, Ug and Ud text boxes are refreshed first from whichever tables are
        ' active, and only then is every input read back.
        If cboOrigineDatiTelaio.SelectedIndex = 0 Then txtUf.Text = Format(CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text)), "0.000")
        CalcoloKVetro()
        ' For one pane, Ud is cleared so no spacer contribution is passed on.
        If LoadNum(cbonumLastre.Text) > 1 Then
            If cboOrigineDatiDistanziatore.SelectedIndex = 0 Then txtUd.Text = Format(CalcUl(cbpTipoTelaioDist.SelectedIndex + 1, cboTrattamento.SelectedIndex, LoadNum(cbonumLastre.Text), chkAltaEff.IsChecked), "0.000")
        Else
            txtUd.Text = ""
        End If
        ' Each field is read through LoadNum from the text boxes, so manually typed and computed
        ' values are treated the same.
        Dim strutCFInput As New StrutturaCFInput
        With strutCFInput
            .Ag = LoadNum(txtAg.Text)
            .Af = LoadNum(txtAf.Text)
            .Ap = LoadNum(txtAp.Text)
            .Lg = LoadNum(txtLg.Text)
            .Ug = LoadNum(txtUg.Text)
            .Up = LoadNum(txtUp.Text)
            .Uf = LoadNum(txtUf.Text)
            .numlastre = LoadNum(cbonumLastre.Text)
            .Ul = LoadNum(txtUd.Text)
        End With

        ' Format rounds the result to three decimals. The string is turned back into Single under
        ' the current culture, which is the it-IT culture set at load.
        Return Format(mAltro.CalcUw(LoadNum(txtUg.Text), strutCFInput), "0.000")
    End Function

    ''' <summary>
    ''' determina la Uacc, ftrasmittanza della vetrata nel caso di lastre accoppiate da inserire nel cf 3
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcoloUgAccoppiata() As Single
        Dim Conduttivita As New List(Of Single)
        Dim Spessore As New List(Of Single)

        Dim SpessoreIntercapedine As New List(Of Single)
        Dim EmissivitaVetri As New List(Of Single)
        Dim TipoGas As New List(Of CalcRs.TipoGas)

        ' Same collection and call as CalcoloKVetro, but the freshly written Ug is also returned.
        ' In manual mode the typed Ug is returned. If table mode has no pane count, the function
        ' ends without a Return and yields 0.
        If cboOrigineDatiVetro.SelectedIndex = 0 Then
            Dim numlastre As Integer = LoadNum(cbonumLastre.Text) - 1
            If numlastre > -1 Then

                For t = 0 To lstVetri.Count - 1 Step 2
                    Conduttivita.Add(lstVetri(t).Conduttivita)
                    Spessore.Add(lstVetri(t).Spessore)
                    EmissivitaVetri.Add(lstVetri(t).Emissivita)
                Next

                If numlastre > 0 Then
                    For t = 1 To lstVetri.Count - 1 Step 2
                        SpessoreIntercapedine.Add(lstVetri(t).Spessore)
                        TipoGas.Add(lstVetri(t).GasID - 1)
                    Next
                End If

                RaiseEvent RecuperaRsiRse(RSi, RSe)
                txtUg.Text = CalcRs.CalcUg(RSi, RSe, numlastre, Conduttivita.ToArray(), Spessore.ToArray(), SpessoreIntercapedine.ToArray(), EmissivitaVetri.ToArray(), TipoGas.ToArray()).ToString("N03")
                Return LoadNum(txtUg.Text)
            End If
        Else
            Return LoadNum(txtUg.Text)
        End If
    End Function

    Public Function ValidateField() As Boolean
        Dim errvalueUd As Single
        ' True means at least one error. Every check below only sets it and never clears it, so
        ' all problems are reported in one pass.
        ValidateField = False

        ' Highlights from a previous run are reset: white backgrounds, and grey #ACACAC borders of
        ' thickness 1 on the combos.
        txtAg.Background = Brushes.White
        cbonumLastre.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cbonumLastre.BorderThickness = New Thickness(1)

        cboTipoTelaio.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboTipoTelaio.BorderThickness = New Thickness(1)

        txtAf.Background = Brushes.White
        txtd.Background = Brushes.White
        txtdist.Background = Brushes.White
        txtUf.Background = Brushes.White
        txtUg.Background = Brushes.White
        txtUp.Background = Brushes.White
        txtUd.Background = Brushes.White

        cbpTipoTelaioDist.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cbpTipoTelaioDist.BorderThickness = New Thickness(1)

        cboTrattamento.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboTrattamento.BorderThickness = New Thickness(1)


        ' Ag must be above 0 and at most 999999999. With autocomposition the message blames the
        ' dialog instead of the typed value.
        If LoadNum(txtAg.Text) = 0 Then
            If cboAutocomposizione.SelectedIndex = 1 Then
                ucMsg.NuovoMessaggio(0, "Autocomposizione dimensioni non corretta. Non è possibile proseguire.")
                ValidateField = True
                txtAg.Background = Brushes.Salmon
            Else
                ucMsg.NuovoMessaggio(0, "Inserire un valore per l'area del vetro!")
                ValidateField = True
                txtAg.Background = Brushes.Salmon
            End If
        ElseIf LoadNum(txtAg.Text) > 999999999 Then
            If cboAutocomposizione.SelectedIndex = 1 Then
                ucMsg.NuovoMessaggio(0, "Autocomposizione dimensioni non corretta. Non è possibile proseguire.")
                ValidateField = True
                txtAg.Background = Brushes.Salmon
            Else
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'area del vetro!")
                txtAg.Background = Brushes.Salmon
                ValidateField = True

            End If
        End If

        ' Pane count is required in every mode.
        If cbonumLastre.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire il numero di lastre!")
            ValidateField = True
            cbonumLastre.BorderBrush = Brushes.Salmon
            cbonumLastre.BorderThickness = New Thickness(4)
        End If

        ' A tabulated frame with a frame area needs a frame type. Uf is recomputed only while no
        ' error has been found yet.
        If Me.cboOrigineDatiTelaio.SelectedIndex = 0 Then
            If LoadNum(txtAf.Text) > 0 AndAlso cboTipoTelaio.SelectedIndex = -1 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire il materiale del telaio!")
                cboTipoTelaio.BorderBrush = Brushes.Salmon
                cboTipoTelaio.BorderThickness = New Thickness(4)
            End If

            ' Recalculations in this method are skipped once any earlier check failed, so Uf keeps
            ' its last value.
            If ValidateField = False Then txtUf.Text = CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text))
        End If

        If Me.cboOrigineDatiTelaio.SelectedIndex = 0 Then

            ' d and the metal distance above 999 are rejected; for the metal types Uf is
            ' recomputed only if every check so far passed.
            If LoadNum(txtd.Text) > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il coefficiente d del telaio!")
                ValidateField = True
                txtd.Background = Brushes.Salmon
            End If

            If ValidateField = False Then
                If cboTipoTelaio.SelectedIndex = 0 Or cboTipoTelaio.SelectedIndex = 1 Then txtUf.Text = CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text))
            End If
        End If

        If Me.cboOrigineDatiTelaio.SelectedIndex = 0 Then
            errvalueUd = LoadNum(txtdist.Text)
            If errvalueUd > 999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la minima distanza tra sezioni di metallo!")
                ValidateField = True
                txtdist.Background = Brushes.Salmon
            End If

            If ValidateField = False Then
                If cboTipoTelaio.SelectedIndex = 2 Then
                    txtUf.Text = CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text))
                End If
            End If
        End If

        Dim errValue As Single

        ' Frame types 2 and 3 always get Uf recomputed here, even after errors.
        If Me.cboOrigineDatiTelaio.SelectedIndex = 0 AndAlso (cboTipoTelaio.SelectedIndex = 2 Or cboTipoTelaio.SelectedIndex = 3) Then txtUf.Text = CalcUf(Me.cboTipoTelaio.SelectedIndex + 1, LoadNum(txtd.Text), LoadNum(txtdist.Text))


        ' Manual Uf, Ug, Up and Ud follow one pattern: a zero value is an error only when the
        ' matching area or length is positive, and any value above 7 is rejected.
        If Me.cboOrigineDatiTelaio.SelectedIndex = 1 Then
            errValue = LoadNum(txtUf.Text)
            If LoadNum(txtAf.Text) > 0 AndAlso errValue = 0 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la trasmittanza del telaio!")
                txtUf.Background = Brushes.Salmon
            End If
            If errValue > 7 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza del telaio!")
                ValidateField = True
                txtUf.Background = Brushes.Salmon
            End If
        End If

        If cboOrigineDatiVetro.SelectedIndex = 1 Then
            errValue = LoadNum(txtUg.Text)
            If LoadNum(txtAg.Text) > 0 AndAlso errValue = 0 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la trasmittanza del vetro!")
                txtUg.Background = Brushes.Salmon
            End If

            If errValue > 7 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza del vetro!")
                ValidateField = True
                txtUg.Background = Brushes.Salmon
            End If
        End If

        If Me.cboOrigineDatiPannelli.SelectedIndex = 0 Then
            errValue = LoadNum(txtUp.Text)
            If LoadNum(txtAp.Text) > 0 AndAlso errValue = 0 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la trasmittanza dei pannelli!")
                txtUp.Background = Brushes.Salmon
            End If
            If errValue > 7 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza dei pannelli!")
                ValidateField = True
                txtUp.Background = Brushes.Salmon
            End If
        End If

        ' Spacer checks run only for two or more panes.
        If cbonumLastre.SelectedIndex > 0 Then
            If cboOrigineDatiDistanziatore.SelectedIndex = 1 Then
                errValue = LoadNum(txtUd.Text)
                If LoadNum(txtLg.Text) > 0 AndAlso errValue = 0 Then
                    ValidateField = True
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per la trasmittanza del distanziatore!")
                    txtUd.Background = Brushes.Salmon
                End If
                If errValue > 7 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza del distanziatore!")
                    ValidateField = True
                    txtUd.Background = Brushes.Salmon
                End If
            End If

            If cboOrigineDatiDistanziatore.SelectedIndex = 0 AndAlso LoadNum(txtLg.Text) > 0 AndAlso cbpTipoTelaioDist.SelectedIndex = -1 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire il tipo di telaio per determinare la trasmittanza del distanziatore!")
                cbpTipoTelaioDist.BorderBrush = Brushes.Salmon
                cbpTipoTelaioDist.BorderThickness = New Thickness(4)
            End If
        End If

        ' For fewer than two panes, Exit Function returns the flag gathered so far.
        If cboOrigineDatiDistanziatore.SelectedIndex = 0 Then
            If cbonumLastre.SelectedIndex < 1 Then Exit Function
            If LoadNum(txtLg.Text) > 0 AndAlso cboTrattamento.SelectedIndex = -1 Then
                ValidateField = True
                ucMsg.NuovoMessaggio(0, "Inserire il trattamento del telaio per determinare la trasmittanza del distanziatore!")
                cboTrattamento.BorderBrush = Brushes.Salmon
                cboTrattamento.BorderThickness = New Thickness(4)
            End If
        End If
    End Function

    Private Function GetCellElement(ByVal grd As C1FlexGrid, ByVal rng As CellRange) As UIElement
        ' Searches the realized cell elements by their Grid.Row and Grid.Column values; a cell
        ' outside the visible range has no element and gives Nothing.
        For Each element In grd.Cells.Children
            If CInt(element.GetValue(Grid.RowProperty)) = rng.Row AndAlso CInt(element.GetValue(Grid.ColumnProperty)) = rng.Column Then
                Return element
            End If
        Next
        Return Nothing
    End Function

    Public Async Sub prova()

        ' The 200 ms wait gives the grid time to create its cell elements; the caller is not
        ' blocked, as this is an Async Sub.
        Await Task.Delay(200)

        Dim cellrange = grdVetri.ViewRange.Cells
        For Each cr As CellRange In cellrange

            ' For row 1, column 2 (the first gap row when two or more panes exist), the cell's
            ' content is replaced with an empty TextBlock.
            If cr.Row = 1 And cr.Column = 2 Then
                Dim cellElement As Border
                cellElement = TryCast(GetCellElement(grdVetri, cr), Border)

                If Not cellElement Is Nothing Then
                    Dim oTextBlock As New TextBlock
                    oTextBlock.VerticalAlignment = VerticalAlignment.Center
                    oTextBlock.Text = ""
                    cellElement.Child = oTextBlock

                End If
            End If
        Next

    End Sub
End Class
