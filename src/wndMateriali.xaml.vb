' A WPF dialog for choosing a material from one of two grids (base and user lists) or defining a
' new one, handing the result back through codiceMat and DialogResult. On load the lists from
' mAltro are wrapped in observable collections, bound to the grids and filtered once by Cerca.
' Selecting a row rebuilds xmat as a new CMat with that row's values, and OK turns xmat into the
' "Codice-Descrizione" string. The new-material panel checks required fields and builds xmat from
' the text boxes. AbilitaCta and AbilitaCza keep the two conductivity checkboxes mutually
' exclusive. Option Compare Text makes string = and <> comparisons here case-insensitive.
Option Compare Text

Imports System
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Partial Public Class wndMateriali

    ''' <summary>
    ''' CercaCosa and strEnabled are read only on load and on tab change, where they seed the filter
    ''' and set whether the search box and new button are usable; codiceMat receives the chosen
    ''' material as Codice-Descrizione.
    ''' </summary>
    Public codiceMat As Object, CercaCosa As String
    Public strEnabled As Boolean

    ''' <summary>
    ''' xmat holds the current choice; Nothing means no choice, and then OK does nothing. xmatTmp
    ''' only refers to the row most recently selected.
    ''' </summary>
    Public xmat As New CMat
    Public xmatTmp As New CMat
    ''' <summary>
    ''' Pink marks whichever conductivity text box is editable, white the one that is disabled.
    ''' </summary>
    Dim sfondoRosa As System.Windows.Media.SolidColorBrush = New System.Windows.Media.BrushConverter().ConvertFrom("#FFFFF0F5")
    Dim sfondoBianco As System.Windows.Media.SolidColorBrush = New System.Windows.Media.BrushConverter().ConvertFrom("#FFFFFFFF")

    Private lstMatBase As New ObservableCollection(Of CMat) 'creo una observableCollection, poiche' si aggiorna il grid in automatico
    Private lstMatUtente As New ObservableCollection(Of CMat) 'creo una observableCollection, poiche' si aggiorna il grid in automatico

    '*************************************************************************************************
    'subroutine che carica le maschere
    '*************************************************************************************************
    Private Sub wndMateriali_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        panCerca.Visibility = Windows.Visibility.Visible
        panNuovo.Visibility = Windows.Visibility.Collapsed

        ' The collections must be rebuilt before Cerca runs below, because Cerca uses them as the
        ' source of its filtered view.
        lstMatBase = New ObservableCollection(Of CMat)(mAltro.mat2)
        lstMatUtente = New ObservableCollection(Of CMat)(mAltro.matUte)

        grdBase.ItemsSource = lstMatBase
        grdUtente.ItemsSource = lstMatUtente

        ' Index 0 filters the base grid; any other index filters the user grid.
        Cerca(CercaCosa, strEnabled, tabGrid.SelectedIndex)

    End Sub


    '*************************************************************************************************
    'sub che in OK effettua la scelta del materiale
    '*************************************************************************************************
    Private Sub butOk_Click(sender As Object, e As RoutedEventArgs) Handles butOk.Click

        ' Either exit leaves the dialog open, so OK only closes once a row with a non-empty code
        ' is selected.
        If xmat Is Nothing Then Exit Sub
        If xmat.Codice = "" Then Exit Sub

        ' For example, Codice "M01" and Descrizione "Mattone" give "M01-Mattone".
        codiceMat = xmat.Codice & "-" & xmat.Descrizione

        DialogResult = True

    End Sub


    '*************************************************************************************************
    'sub che chiude la maschera
    '*************************************************************************************************
    Private Sub butChiudi_Click(sender As Object, e As RoutedEventArgs) Handles butChiudi.Click

        DialogResult = False

    End Sub

    ''' <summary>
    ''' Clearing the search text can trigger TextChanged, which filters with an always-enabled
    ''' setting; the Cerca call below runs last, so the search box and new button end up following
    ''' strEnabled.
    ''' </summary>
    Private Sub tabGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabGrid.SelectionChanged

        xmat = Nothing
        grdBase.SelectedItem = Nothing
        grdUtente.SelectedItem = Nothing
        txtBoxSearch.Text = ""
        Cerca(CercaCosa, strEnabled, tabGrid.SelectedIndex)


    End Sub


    Private Sub btnnew_Click(sender As Object, e As RoutedEventArgs) Handles btnnew.Click

        panCerca.Visibility = Windows.Visibility.Collapsed
        panNuovo.Visibility = Windows.Visibility.Visible

    End Sub


    Private Sub btnindietro_Click(sender As Object, e As RoutedEventArgs) Handles btnindietro.Click

        panNuovo.Visibility = Windows.Visibility.Collapsed
        panCerca.Visibility = Windows.Visibility.Visible

    End Sub


    Private Sub txtBoxSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearch.TextChanged

        Dim Cosa As String = txtBoxSearch.Text.ToLower()

        ' Passing True keeps the search box and new button enabled while the user types.
        Cerca(Cosa, True, tabGrid.SelectedIndex) 'in questo caso le descrizioni dei materiali sono sempre abilitate al cambiamento

    End Sub



    ''' <summary>
    ''' Checked and Unchecked on each box both go to the same helper, which sets the state of both
    ''' boxes.
    ''' </summary>
    Private Sub chkCta_Checked(sender As Object, e As RoutedEventArgs) Handles chkCta.Checked

        AbilitaCta()

    End Sub

    Private Sub chkCza_Checked(sender As Object, e As RoutedEventArgs) Handles chkCza.Checked

        AbilitaCza()

    End Sub

    Private Sub chkCza_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCza.Unchecked
        AbilitaCza()
    End Sub

    Private Sub chkCta_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCta.Unchecked
        AbilitaCta()
    End Sub

    ''' <summary>
    ''' A field counts as missing when it is empty or when LoadNum reads it as 0. Description and
    ''' mass are always required, conductivity only with chkCta, and conductance and thickness only
    ''' with chkCza.
    ''' </summary>
    Private Sub btngo_Click(sender As Object, e As RoutedEventArgs) Handles btngo.Click

        Dim obblig As Boolean = False

        If txtDescrizione.Text = "" Then obblig = True

        If chkCta.IsChecked = True Then
            If LoadNum(txtCondta.Text) = 0 Then obblig = True
        End If

        If chkCza.IsChecked = True Then
            If LoadNum(txtCondza.Text) = 0 Then obblig = True
            If LoadNum(txtSpessore.Text) = 0 Then obblig = True
        End If

        If LoadNum(txtMassa.Text) = 0 Then obblig = True

        If obblig = True Then
            MsgBox("Inserire tutti i dati obbligatori!")
            Exit Sub
        End If

        ' Categoria and PermeabilitaVapore are not set here, and Retino is always empty. If
        ' lblCodice is empty, xmat is still replaced but the dialog stays open.
        xmat = New CMat

        Dim xcodice As String = lblCodice.Text
        Dim xdescr As String = txtDescrizione.Text
        Dim xcts As Double = LoadNum(txtcts.Text)
        Dim xcondza As Double = LoadNum(txtCondza.Text)
        Dim xcondta As Double = LoadNum(txtCondta.Text)
        Dim xint As Boolean = chkInt.IsChecked
        Dim xiso As Boolean = chkIso.IsChecked
        Dim xmassa As Double = LoadNum(txtMassa.Text)
        Dim xmu As Double = LoadNum(txtmu.Text)
        Dim xret As String = ""
        Dim xspess As Double = LoadNum(txtSpessore.Text)


        xmat.Codice = xcodice

        xmat.CapacitaTS = xcts
        xmat.Conduttanza = xcondza
        xmat.Conduttivita = xcondta
        xmat.Descrizione = xdescr
        xmat.Intonaco = xint
        xmat.Isolante = xiso
        xmat.MassaVolumica = xmassa
        xmat.ResistenzaVapore = xmu
        xmat.Retino = xret
        xmat.Spessore = xspess

        ' For example, a thickness of 0.02 gives Enabled False and a thickness of 0 gives True;
        ' the grid handlers apply the same rule.
        If xmat.Spessore > 0 Then
            xmat.Enabled = False
        Else
            xmat.Enabled = True
        End If

        If xmat.Codice = "" Then Exit Sub

        codiceMat = xmat.Codice & "-" & xmat.Descrizione

        DialogResult = True


    End Sub


    Private Sub grdBase_Loaded(sender As Object, e As RoutedEventArgs) Handles grdBase.Loaded
        ' Gives the header row of the base grid a fixed height of 65.
        grdBase.ColumnHeaders.Rows(0).Height = 65
    End Sub


    ''' <summary>
    ''' A cleared selection sets xmat to Nothing, so OK does nothing until another row is picked.
    ''' </summary>
    Private Sub grdBase_SelectedItemChanged(sender As Object, e As EventArgs) Handles grdBase.SelectedItemChanged

        If grdBase.SelectedItem Is Nothing Then
            xmat = Nothing
            Exit Sub
        End If

        xmatTmp = grdBase.SelectedItem

        Dim xcodice As String = xmatTmp.Codice
        Dim xdescr As String = xmatTmp.Descrizione
        Dim xcts As Double = xmatTmp.CapacitaTS
        Dim xcondza As Double = xmatTmp.Conduttanza
        Dim xcat As String = xmatTmp.Categoria
        Dim xcondta As Double = xmatTmp.Conduttivita
        Dim xint As Boolean = xmatTmp.Intonaco
        Dim xiso As Boolean = xmatTmp.Isolante
        Dim xmassa As Double = xmatTmp.MassaVolumica
        Dim xmuvap As Double = xmatTmp.PermeabilitaVapore
        Dim xmu As Double = xmatTmp.ResistenzaVapore
        Dim xret As String = xmatTmp.Retino
        Dim xspess As Double = xmatTmp.Spessore

        ' When the row has no vapour resistance, it is derived from the permeability with
        ' CalcoloResVapDry. Only the copy in xmat gets the derived value; the grid row keeps 0.
        If xmu = 0 Then
            xmu = CalcoloResVapDry(xmuvap)
        End If

        xmat = New CMat

        xmat.Codice = xcodice
        xmat.CapacitaTS = xcts
        xmat.Conduttanza = xcondza
        xmat.Conduttivita = xcondta
        xmat.Descrizione = xdescr
        xmat.Categoria = xcat
        xmat.Intonaco = xint
        xmat.Isolante = xiso
        xmat.MassaVolumica = xmassa
        xmat.PermeabilitaVapore = xmuvap
        xmat.ResistenzaVapore = xmu
        ' Only the base grid upper-cases Retino; the user grid handler copies it unchanged.
        xmat.Retino = UCase(xret)
        xmat.Spessore = xspess

        If xmat.Spessore > 0 Then
            xmat.Enabled = False
        Else
            xmat.Enabled = True
        End If

    End Sub


    Private Sub grdUtente_Loaded(sender As Object, e As RoutedEventArgs) Handles grdUtente.Loaded
        grdUtente.ColumnHeaders.Rows(0).Height = 65
    End Sub


    Private Sub grdUtente_SelectedItemChanged(sender As Object, e As EventArgs) Handles grdUtente.SelectedItemChanged

        If grdUtente.SelectedItem Is Nothing Then
            xmat = Nothing
            Exit Sub
        End If

        xmatTmp = grdUtente.SelectedItem

        Dim xcodice As String = xmatTmp.Codice
        Dim xdescr As String = xmatTmp.Descrizione
        Dim xcat As String = xmatTmp.Categoria
        Dim xcts As Double = xmatTmp.CapacitaTS
        Dim xcondza As Double = xmatTmp.Conduttanza
        Dim xcondta As Double = xmatTmp.Conduttivita
        Dim xint As Boolean = xmatTmp.Intonaco
        Dim xiso As Boolean = xmatTmp.Isolante
        Dim xmassa As Double = xmatTmp.MassaVolumica
        Dim xmuvap As Double = xmatTmp.PermeabilitaVapore
        Dim xmu As Double = xmatTmp.ResistenzaVapore
        Dim xret As String = xmatTmp.Retino
        Dim xspess As Double = xmatTmp.Spessore

        If xmu = 0 Then
            xmu = CalcoloResVapDry(xmuvap)
        End If

        xmat = New CMat

        xmat.Codice = xcodice
        xmat.CapacitaTS = xcts
        xmat.Conduttanza = xcondza
        xmat.Categoria = xcat
        xmat.Conduttivita = xcondta
        xmat.Descrizione = xdescr
        xmat.Intonaco = xint
        xmat.Isolante = xiso
        xmat.MassaVolumica = xmassa
        xmat.PermeabilitaVapore = xmuvap
        xmat.ResistenzaVapore = xmu
        xmat.Retino = xret
        xmat.Spessore = xspess

        If xmat.Spessore > 0 Then
            xmat.Enabled = False
        Else
            xmat.Enabled = True
        End If

    End Sub

    '*************************************************************************************************
    'sub che effettua la ricerca nei grid
    '*************************************************************************************************
    Sub Cerca(ByVal strcerca As String, ByVal strenabled As Boolean, ByVal tipoGrd As Integer)

        Dim Cosa As String = LCase(strcerca)

        ' Each call builds a new view and filter, replacing whatever the active grid showed
        ' before. An empty search string matches every row, because Contains("") is always true.
        Dim cvs As New CollectionViewSource 'creo un cvs

        'DESCRIZIONE 
        If Cosa Is Nothing Then Exit Sub

        If tipoGrd = 0 Then
            cvs.Source = lstMatBase
        Else
            cvs.Source = lstMatUtente
        End If

        Dim dataView1 As ICollectionView = cvs.View

        If rdCod.IsChecked = True Then
            ' For example, with Cosa "mat", a code or description such as "Mattone" matches,
            ' because it is lower-cased before the comparison.
            dataView1.Filter = Function(item) CType(item, CMat).Codice.ToLower.Contains(Cosa) 'cerco in base al codice del materiale
        Else
            dataView1.Filter = Function(item) CType(item, CMat).Descrizione.ToLower.Contains(Cosa) 'cerco in base alla descrizione del materiale
        End If

        ' Only the active grid gets the new view; the other grid keeps its previous source.
        ' Clearing a selected row here also clears xmat through the grid's SelectedItemChanged
        ' handler.
        If tipoGrd = 0 Then
            grdBase.ItemsSource = dataView1 'lo carico al posto del datacontext
            grdBase.SelectedItem = Nothing
            grdBase.SelectedIndex = -1
        Else
            grdUtente.ItemsSource = dataView1 'lo carico al posto del datacontext
            grdUtente.SelectedItem = Nothing
            grdUtente.SelectedIndex = -1
        End If

        txtBoxSearch.IsEnabled = strenabled
        ' Hidden, unlike Collapsed, keeps the button's space in the layout.
        btnnew.Visibility = IIf(strenabled, Windows.Visibility.Visible, Windows.Visibility.Hidden)

    End Sub

    ''' <summary>
    ''' Setting chkCza here fires its handler, which calls AbilitaCza. That call sets chkCta to the
    ''' value it already has, so no further event fires and the calls stop after one round. Exactly
    ''' one box stays checked, and only its text box is editable.
    ''' </summary>
    Private Sub AbilitaCta()

        If chkCta.IsChecked = True Then
            chkCza.IsChecked = False
            txtCondta.Background = sfondoRosa
            txtCondza.Background = sfondoBianco
            txtCondza.IsEnabled = False
            txtCondta.IsEnabled = True
        Else
            chkCza.IsChecked = True
            txtCondza.Background = sfondoRosa
            txtCondza.IsEnabled = True
            txtCondta.Background = sfondoBianco
            txtCondta.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' This mirrors AbilitaCta with the two roles swapped; the same one-round recursion applies.
    ''' </summary>
    Private Sub AbilitaCza()

        If chkCza.IsChecked = True Then
            chkCta.IsChecked = False
            txtCondza.Background = sfondoRosa
            txtCondza.IsEnabled = True
            txtCondta.Background = sfondoBianco
            txtCondta.IsEnabled = False
        Else
            chkCta.IsChecked = True
            txtCondta.Background = sfondoRosa
            txtCondza.Background = sfondoBianco
            txtCondza.IsEnabled = False
            txtCondta.IsEnabled = True
        End If

    End Sub

    Private Sub wndMateriali_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' Escape closes the dialog the same way as the close button, with no material chosen.
        If e.Key = Key.Escape Then DialogResult = False
    End Sub

End Class
