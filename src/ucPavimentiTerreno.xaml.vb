' A WPF user control that edits one ground floor element for one of four floor types, chosen by
' the index of cboTipoPavimento. AzzeraVideata fills the combos and clears the fields, and
' LeggiPavimento loads a saved XML node. ValidateField checks the inputs and colours bad boxes,
' Salva writes a node back, and Applica copies the numbers into a StrutturaPavInput. Component and
' material codes are looked up in the shared xmlStrutturePRJ, xmlMateriali and xmlMaterialiUtente
' documents through handlers on the code boxes' CaricaComponenti and CaricaDati events. Layout
' follows the combo indices: a grid row is hidden with a zero height and shown with Auto. Option
' Compare Text makes the = and Select Case string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports MahApps.Metro.Controls
Imports MahApps.Metro
Imports MahApps.Metro.Controls.Dialogs

''' <summary>
''' Logica di interazione per ucPavimentiTerreno.xaml
''' </summary>
Public Class ucPavimentiTerreno

    ''' <summary>
    ''' Backing field for Attivo. The Loaded handler reads it to enable or disable grdDatiPav, and
    ''' LeggiPavimento reads it to decide whether to reset the screen and fill the type, area and
    ''' perimeter. The setter only stores the value. Changing Attivo after the control has loaded
    ''' leaves grdDatiPav as it was until Loaded fires again.
    ''' </summary>
    Private m_attivo As Boolean
    Public Property Attivo() As Boolean
        Get
            Return m_attivo
        End Get
        Set(ByVal value As Boolean)
            ' The comparison only skips a redundant store; neither branch has any side effect.
            If m_attivo <> value Then
                m_attivo = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' True only while LeggiPavimento is filling the screen. chkMuroPav_Unchecked tests it so that
    ''' unchecking the thermal bridge box during a load does not wipe the origin, code and value
    ''' fields the loader is about to set itself.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' Becomes True after the Loaded handlers are attached. Nothing in this file sets it back to
    ''' False.
    ''' </summary>
    Private bGestoriLoaded As Boolean
    ''' <summary>
    ''' Guards the AddHandler block in AzzeraVideata. That method runs on every reset and on every
    ''' LeggiPavimento while the control is active, so without this flag each call would add another
    ''' copy of every handler. Each code box event would then run the same lookup and post the same
    ''' message several times.
    ''' </summary>
    Private bGestoriAzzera As Boolean

    ''' <summary>
    ''' These handlers come on top of those added in AzzeraVideata. One CaricaDati event from a code
    ''' box runs both the CaricaDatiCod... routine here and the CaricaDati... routine there, and
    ''' each normalises and looks up the code. Loaded fires again whenever the control re-enters the
    ''' visual tree, but these handlers are added only the first time.
    ''' </summary>
    Private Sub ucPavimentiTerreno_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'gestione attivazione
        If m_attivo Then
            grdDatiPav.IsEnabled = True
        Else
            grdDatiPav.IsEnabled = False
        End If

        ' set up event handlers
        If Not bGestoriLoaded Then
            ' A CaricaComponenti event from one of these boxes runs several handlers: the
            ' CaricaXPavimenti call attached here, the CaricaXPontitermici call attached in
            ' AzzeraVideata and, for txtCodicePavimento, the empty
            ' txtCodicePavimento_CaricaComponenti wired by its Handles clause.
            AddHandler txtCodicePavimento.CaricaComponenti, AddressOf CaricaComponentiCodPavimento
            AddHandler txtCodicePavimentoTerr.CaricaComponenti, AddressOf CaricaComponentiCodPavimentoTerr
            AddHandler txtCodiceMuroVe.CaricaComponenti, AddressOf CaricaComponentiCodMuroVE
            AddHandler txtCodicePT.CaricaComponenti, AddressOf CaricaComponentiCodPT

            AddHandler txtCodicePavimento.CaricaDati, AddressOf CaricaDatiCodPavimento
            AddHandler txtCodicePavimentoTerr.CaricaDati, AddressOf CaricaDatiCodPavimentoTerr
            AddHandler txtCodiceMuroVe.CaricaDati, AddressOf CaricaDatiCodMuroVE
            AddHandler txtCodicePT.CaricaDati, AddressOf CaricaDatiCodPT
            bGestoriLoaded = True
        End If

    End Sub

    ''' <summary>
    ''' A type change, whether by the user, AggiornaTipoPavimento or LeggiPavimento, relays the
    ''' whole screen through SistemaVideata. SistemaVideata also recomputes the rows of grdParVe.
    ''' </summary>
    Private Sub cboTipoPavimento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoPavimento.SelectionChanged

        Call SistemaVideata()

    End Sub

    Private Sub cboOrigineDatiOR_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiOR.SelectionChanged

        ' The indices follow the order of the items added in AzzeraVideata: 0 is "Da progetto" and
        ' 1 is "Inserimento manuale". With project data, row 1 of grdStrutturaOR (the code row) is
        ' shown and the derived values are locked because the lookup fills them. With manual
        ' entry, the row is collapsed and the values become editable. An index of -1, left when
        ' AzzeraVideata clears the items, matches no Case and leaves the layout unchanged.
        Select Case cboOrigineDatiOR.SelectedIndex
            Case 0
                grdStrutturaOR.RowDefinitions(1).Height = GridLength.Auto
                txtRsiOR.IsEnabled = False
                txtRseOR.IsEnabled = False
                txtCapTermicaOR.IsEnabled = False
                txtResPavimento.IsEnabled = False
            Case 1
                grdStrutturaOR.RowDefinitions(1).Height = New GridLength(0)
                txtRsiOR.IsEnabled = True
                txtRseOR.IsEnabled = True
                txtCapTermicaOR.IsEnabled = True
                txtResPavimento.IsEnabled = True
        End Select

    End Sub

    Private Sub cboOrigineDatiORTerr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiORTerr.SelectionChanged

        ' Applies the same project or manual switch as the horizontal component to the second
        ' horizontal block. Row 1 of grdStrutturaORTerr and the Rsi, Rse and resistance boxes
        ' follow the chosen origin.
        Select Case cboOrigineDatiORTerr.SelectedIndex
            Case 0
                txtResPavimentoTerr.IsEnabled = False
                grdStrutturaORTerr.RowDefinitions(1).Height = GridLength.Auto
                txtRsiTerr.IsEnabled = False
                txtRseTerr.IsEnabled = False
                txtResPavimentoTerr.IsEnabled = False
            Case 1
                txtResPavimentoTerr.IsEnabled = True
                grdStrutturaORTerr.RowDefinitions(1).Height = New GridLength(0)
                txtRsiTerr.IsEnabled = True
                txtRseTerr.IsEnabled = True
                txtResPavimentoTerr.IsEnabled = True
        End Select

    End Sub

    Private Sub cboOrigineDatiPT_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiPT.SelectionChanged

        ' The origin switch takes effect only while the thermal bridge box is checked. IsChecked
        ' is a nullable Boolean, and VB treats Nothing as False in an If, so an indeterminate box
        ' also ignores the change. When the box is checked later, chkMuroPav_Checked shows rows 1
        ' to 3 at Auto whatever the origin is, and it leaves txtKPt's enabled state as it was.
        If chkMuroPav.IsChecked Then
            Select Case cboOrigineDatiPT.SelectedIndex
                Case 0
                    txtKPt.IsEnabled = False
                    grdPT.RowDefinitions(2).Height = GridLength.Auto
                Case 1
                    txtKPt.IsEnabled = True
                    grdPT.RowDefinitions(2).Height = New GridLength(0)
            End Select
        End If
    End Sub

    Private Sub cboOrigineDatiVE_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiVE.SelectionChanged
        ' Index 0 means project data: rows 1 and 2 are shown, and the values read from the
        ' component are locked. Index 1 hides the code row and unlocks them. Rows 4 and 5 are
        ' enabled only when the floor type is not 0.
        Select Case cboOrigineDatiVE.SelectedIndex
            Case 0
                txtSpessoreMuroVE.IsEnabled = False

                grdParVe.RowDefinitions(1).Height = GridLength.Auto
                grdParVe.RowDefinitions(2).Height = GridLength.Auto
                If cboTipoPavimento.SelectedIndex = 0 Then
                    grdParVe.RowDefinitions(3).Height = New GridLength(0)
                    grdParVe.RowDefinitions(4).IsEnabled = False
                    grdParVe.RowDefinitions(5).IsEnabled = False
                Else
                    grdParVe.RowDefinitions(3).Height = GridLength.Auto
                    grdParVe.RowDefinitions(4).IsEnabled = True
                    grdParVe.RowDefinitions(5).IsEnabled = True
                End If

                txtRsiVE.IsEnabled = False
                txtRseVE.IsEnabled = False
                txtResParete.IsEnabled = False
                txtCapTermicaVE.IsEnabled = False
                txtSpessoreMuroVE.IsEnabled = False
            Case 1
                txtSpessoreMuroVE.IsEnabled = True
                txtResParete.IsEnabled = True
                grdParVe.RowDefinitions(1).Height = New GridLength(0)
                grdParVe.RowDefinitions(2).Height = GridLength.Auto

                grdParVe.RowDefinitions(3).Height = New GridLength(0)
                grdParVe.RowDefinitions(4).IsEnabled = True
                grdParVe.RowDefinitions(5).IsEnabled = True
                txtRsiVE.IsEnabled = True
                txtRseVE.IsEnabled = True
                txtResParete.IsEnabled = True
                txtCapTermicaVE.IsEnabled = True
                txtSpessoreMuroVE.IsEnabled = True
        End Select
        ' Runs last on purpose. CrnMuroVEVisibile rewrites the heights of rows 3 to 11 from the
        ' floor type alone, so any row 3 height set above is overwritten whenever a floor type is
        ' selected. Only the heights of rows 1 and 2 and the IsEnabled flags of rows 4 and 5
        ' survive from this handler.
        Call CrnMuroVEVisibile()
    End Sub

    ''' <summary>
    ''' Shows the three rows of grdPT that hold the origin combo, the code and the linear
    ''' transmittance.
    ''' </summary>
    Private Sub chkMuroPav_Checked(sender As Object, e As RoutedEventArgs) Handles chkMuroPav.Checked

        grdPT.RowDefinitions(1).Height = GridLength.Auto
        grdPT.RowDefinitions(2).Height = GridLength.Auto
        grdPT.RowDefinitions(3).Height = GridLength.Auto

    End Sub

    ''' <summary>
    ''' Collapses the same three rows. Outside a load it also sets the origin back to project,
    ''' empties the code and clears txtKPt. Applica reads txtKPt whatever the box state, so clearing
    ''' it keeps an old value from reaching the calculation. Setting the origin index here fires
    ''' cboOrigineDatiPT_SelectionChanged, but that handler does nothing because the box is already
    ''' unchecked.
    ''' </summary>
    Private Sub chkMuroPav_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkMuroPav.Unchecked

        grdPT.RowDefinitions(1).Height = New GridLength(0)
        grdPT.RowDefinitions(2).Height = New GridLength(0)
        grdPT.RowDefinitions(3).Height = New GridLength(0)
        If Not bCarica Then
            cboOrigineDatiPT.SelectedIndex = 0
            txtCodicePT.txtBoxCodice.Text = ""
            txtKPt.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' The four edge insulation handlers only switch their panels between Visible and Collapsed,
    ''' and the fields inside keep their text. For floor type 0, Salva writes the width, code,
    ''' conductivity and thickness beside Isolante_Presente whether or not the box is checked.
    ''' </summary>
    Private Sub chkIsoOr_Checked(sender As Object, e As RoutedEventArgs) Handles chkIsoOr.Checked
        grdISOOR.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub chkIsoOr_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkIsoOr.Unchecked
        grdISOOR.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub chkIsoVE_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkIsoVE.Unchecked
        grdISOVE.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub chkIsoVE_Checked(sender As Object, e As RoutedEventArgs) Handles chkIsoVE.Checked
        grdISOVE.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Opens frmProspettoNew modally on a table page and waits for a result. Only a result of True
    ''' is used; False and Nothing, the value returned when the dialog closes without a result,
    ''' leave the fields untouched. ValoreP must split on the delimiter into at least three parts.
    ''' Field 0 is not used, and fields 1 and 2 become Rsi and Rse. The "N02" format gives two
    ''' decimals with the culture's group separator, so 0.125 shows as 0.13.
    ''' </summary>
    Private Sub btnRsiOR_Click(sender As Object, e As RoutedEventArgs) Handles btnRsiOR.Click


        Dim frmProsp As New frmProspettoNew
        Dim resp As Boolean?
        Dim vParam() As String

        frmProsp.NomeFile = "6946_Tabella_1.htm"
        frmProsp.dimensionaFrm()

        resp = frmProsp.ShowDialog
        If resp = True Then
            vParam = frmProsp.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtRsiOR.Text = LoadNum(vParam(1)).ToString("N02")
            txtRseOR.Text = LoadNum(vParam(2)).ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' Uses the same table page and parsing as btnRsiOR_Click, and writes the pair into the Rsi and
    ''' Rse boxes of the second horizontal block.
    ''' </summary>
    Private Sub btnRsiTerr_Click(sender As Object, e As RoutedEventArgs) Handles btnRsiTerr.Click


        Dim frmProsp As New frmProspettoNew
        Dim resp As Boolean?
        Dim vParam() As String

        frmProsp.NomeFile = "6946_Tabella_1.htm"
        frmProsp.dimensionaFrm()

        resp = frmProsp.ShowDialog
        If resp = True Then
            vParam = frmProsp.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtRsiTerr.Text = LoadNum(vParam(1)).ToString("N02")
            txtRseTerr.Text = LoadNum(vParam(2)).ToString("N02")
        End If


    End Sub

    ''' <summary>
    ''' Uses the same table page and parsing again, this time for the Rsi and Rse boxes of the
    ''' vertical wall.
    ''' </summary>
    Private Sub btnRsiVE_Click(sender As Object, e As RoutedEventArgs) Handles btnRsiVE.Click

        Dim frmProsp As New frmProspettoNew
        Dim resp As Boolean?
        Dim vParam() As String

        frmProsp.NomeFile = "6946_Tabella_1.htm"
        frmProsp.dimensionaFrm()

        resp = frmProsp.ShowDialog
        If resp = True Then
            vParam = frmProsp.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtRsiVE.Text = LoadNum(vParam(1)).ToString("N02")
            txtRseVE.Text = LoadNum(vParam(2)).ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' Uses a different table page, whose ValoreP is taken as a single number rather than split
    ''' into fields. The number is shown with two decimals in txtCoeffVento, which ValidateField
    ''' requires for floor type 1.
    ''' </summary>
    Private Sub btnVento_Click(sender As Object, e As RoutedEventArgs) Handles btnVento.Click

        Dim frmProsp As New frmProspettoNew
        Dim resp As Boolean?

        frmProsp.NomeFile = "13370_Tabella2.htm"
        frmProsp.dimensionaFrm()

        resp = frmProsp.ShowDialog
        If resp = True Then
            txtCoeffVento.Text = LoadNum(frmProsp.ValoreP).ToString("N02")
        End If

    End Sub

    ''' <summary>
    ''' Empty handler, wired by its Handles clause. It runs together with the two listing handlers
    ''' attached with AddHandler.
    ''' </summary>
    Private Sub txtCodicePavimento_CaricaComponenti() Handles txtCodicePavimento.CaricaComponenti

    End Sub

#Region "textbox changed"

    ''' <summary>
    ''' Every TextChanged handler in this region has an empty body. Typing triggers no
    ''' recalculation; the values are read only when ValidateField, Salva or Applica runs.
    ''' </summary>
    Private Sub txtAreaPav_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAreaPav.TextChanged

    End Sub

    Private Sub txtPerimetroPav_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPerimetroPav.TextChanged

    End Sub

    Private Sub txtRsiOR_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRsiOR.TextChanged

    End Sub

    Private Sub txtRseOR_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRseOR.TextChanged

    End Sub

    Private Sub txtCapTermicaOR_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCapTermicaOR.TextChanged

    End Sub

    Private Sub txtResPavimento_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResPavimento.TextChanged

    End Sub

    Private Sub txtRsiTerr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRsiTerr.TextChanged

    End Sub

    Private Sub txtRseTerr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRseTerr.TextChanged

    End Sub

    Private Sub txtResPavimentoTerr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResPavimentoTerr.TextChanged

    End Sub

    Private Sub txtSpessoreIsoVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSpessoreIsoVE.TextChanged

    End Sub

    Private Sub txtSpessoreMuroVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSpessoreMuroVE.TextChanged

    End Sub

    Private Sub txtResParete_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResParete.TextChanged

    End Sub

    Private Sub txtRsiVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRsiVE.TextChanged

    End Sub

    Private Sub txtRseVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRseVE.TextChanged

    End Sub

    Private Sub txtCapTermicaVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCapTermicaVE.TextChanged

    End Sub

    Private Sub txtHPav_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHPav.TextChanged

    End Sub

    Private Sub txtAreaAperture_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAreaAperture.TextChanged

    End Sub

    Private Sub txtCoeffVento_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCoeffVento.TextChanged

    End Sub

    Private Sub txtZ_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtZ.TextChanged

    End Sub

    Private Sub txtLunghezzaVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLunghezzaVE.TextChanged

    End Sub

    Private Sub txtKPt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtKPt.TextChanged

    End Sub

    Private Sub txtLarghezzaIsoOr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLarghezzaIsoOr.TextChanged

    End Sub

    Private Sub txtConduttivitaIsoOR_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtConduttivitaIsoOR.TextChanged

    End Sub

    Private Sub txtSpessoreIsoOr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSpessoreIsoOr.TextChanged

    End Sub

    Private Sub txtLarghezzaIsoVe_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLarghezzaIsoVe.TextChanged

    End Sub

    Private Sub txtConduttivitaIsoVE_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtConduttivitaIsoVE.TextChanged

    End Sub


#End Region


    ''' <summary>
    ''' Its TextCompositionEventArgs make it fit a text-input preview event; setting Handled to True
    ''' drops the typed text from the box. The check looks only at the first character of e.Text.
    ''' Char.IsNumber also accepts non-ASCII numeric characters, and a minus sign is rejected, so
    ''' negative values cannot be typed.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As Windows.Input.TextCompositionEventArgs)

        Dim txt As TextBox

        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            ' The typed "." or "," is entered as separatoreDecimale at the caret: with
            ' separatoreDecimale = ",", typing "." after "1" gives "1,".
            If e.Text = "." Or e.Text = "," Then
                txt = DirectCast(sender, TextBox)
                txt.SelectedText = separatoreDecimale
                ' Assigning SelectedText leaves the inserted separator selected. Moving the caret
                ' to the end of the selection keeps the next keystroke from replacing the
                ' separator.
                txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
                e.Handled = True
            Else
                ' Letters, signs and any other non-numeric input are swallowed.
                e.Handled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills txtKPt from a project structure whose id matches the code box text. Unlike the other
    ''' lookups, the code is not trimmed or upper-cased first, and the search covers the whole of
    ''' xmlStrutturePRJ. The component description must equal Ponte_Termico. CaricaDatiPT, which
    ''' runs on the same CaricaDati event, looks under Ponti_Termici for the description Ponte
    ''' termico instead, so a given node satisfies at most one of the two tests.
    ''' </summary>
    Private Sub CaricaDatiCodPT()

        Dim xnP As Chilkat.Xml
        Dim sCodice As String

        If txtCodicePT.txtBoxCodice.Text = "" Then Exit Sub

        sCodice = txtCodicePT.txtBoxCodice.Text

        xnP = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", sCodice)
        If Not xnP Is Nothing Then

            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Ponte_Termico" Then

                txtKPt.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Trasmittanza_Termica"))

            End If
        End If

    End Sub

    ''' <summary>
    ''' Normalises the wall code and writes it back to the box, then finds the structure anywhere in
    ''' xmlStrutturePRJ. It fills the values only for an opaque component whose Giacitura code,
    ''' fetched by getCodiceGiacitura, passes the vertical orientation test. Rsi, Rse, the material
    ''' resistance and the internal specific heat capacity are copied; ControllaMuroVe on the same
    ''' event also sets the wall thickness.
    ''' </summary>
    Private Sub CaricaDatiCodMuroVE()

        Dim xnP As Chilkat.Xml
        Dim trasmittanza As Single
        Dim rse As Single
        Dim rsi As Single

        txtCodiceMuroVe.txtBoxCodice.Text = UCase(Trim(txtCodiceMuroVe.txtBoxCodice.Text))

        If txtCodiceMuroVe.txtBoxCodice.Text = "" Then Exit Sub

        xnP = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", txtCodiceMuroVe.txtBoxCodice.Text)
        If Not xnP Is Nothing Then
            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then
                If isGiacitura(IXDEZA.mAltro.TipoGiacitura.GIACITURA_VERTICALE, getCodiceGiacitura(txtCodiceMuroVe.txtBoxCodice.Text)) Then   'OK è opaco imposta mcomponente

                    txtRsiVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi"))
                    txtRseVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse"))
                    txtResParete.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali"))

                    ' When the stored material resistance is zero, it is derived from the total
                    ' transmittance: R = 1/U − Rsi − Rse. For example, U = 0.5 with Rsi = 0.13 and
                    ' Rse = 0.04 gives 2 − 0.17 = 1.83. The result is not limited, so U = 10 with
                    ' the same surfaces gives −0.07. A zero U leaves the field at zero.
                    If LoadNum(txtResParete.Text) = 0 Then
                        trasmittanza = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                        rsi = LoadNum(txtRsiVE.Text)
                        rse = LoadNum(txtRseVE.Text)

                        If trasmittanza <> 0 Then
                            txtResParete.Text = Math.Round((1 / trasmittanza - rsi - rse), 3)
                        End If
                    End If

                    txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal"))

                End If
            End If

        Else
            If txtCodiceMuroVe.txtBoxCodice.Text <> "" Then

            End If
        End If

    End Sub

    ''' <summary>
    ''' Does the same normalising and lookup for the second horizontal block, with the horizontal
    ''' orientation test. This block has no heat capacity field, so only Rsi, Rse and the resistance
    ''' are filled.
    ''' </summary>
    Private Sub CaricaDatiCodPavimentoTerr()

        Dim xnP As Chilkat.Xml
        Dim trasmittanza As Single
        Dim rse As Single
        Dim rsi As Single

        txtCodicePavimentoTerr.txtBoxCodice.Text = UCase(Trim(txtCodicePavimentoTerr.txtBoxCodice.Text))

        If txtCodicePavimentoTerr.txtBoxCodice.Text = "" Then Exit Sub

        xnP = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", txtCodicePavimentoTerr.txtBoxCodice.Text)

        If Not xnP Is Nothing Then

            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then

                If isGiacitura(IXDEZA.mAltro.TipoGiacitura.GIACITURA_ORIZZONTALE, getCodiceGiacitura(txtCodicePavimentoTerr.txtBoxCodice.Text)) Then   'OK è opaco imposta mcomponente

                    txtRsiTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi"))
                    txtRseTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse"))
                    txtResPavimentoTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali"))

                    If LoadNum(txtResPavimentoTerr.Text) = 0 Then
                        trasmittanza = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                        rsi = LoadNum(txtRsiTerr.Text)
                        rse = LoadNum(txtRseTerr.Text)

                        If trasmittanza <> 0 Then
                            ' Format with "0.000" always keeps three decimals in the text, so the
                            ' same inputs that give 1.83 elsewhere show here as 1.830.
                            txtResPavimentoTerr.Text = Format((1 / trasmittanza - rsi - rse), "0.000")
                        End If
                    End If

                End If
            End If

        Else
            If txtCodicePavimentoTerr.txtBoxCodice.Text <> "" Then

            End If

        End If

    End Sub

    ''' <summary>
    ''' Does the same lookup for the main horizontal component. All four values are written with
    ''' "N03": three decimals plus a group separator, so 1234.5 becomes 1,234.500 under an English
    ''' culture.
    ''' </summary>
    Private Sub CaricaDatiCodPavimento()

        Dim xnP As Chilkat.Xml

        txtCodicePavimento.txtBoxCodice.Text = UCase(Trim(txtCodicePavimento.txtBoxCodice.Text))


        If txtCodicePavimento.txtBoxCodice.Text = "" Then Exit Sub


        xnP = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", txtCodicePavimento.txtBoxCodice.Text)
        If Not xnP Is Nothing Then

            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then
                If isGiacitura(IXDEZA.mAltro.TipoGiacitura.GIACITURA_ORIZZONTALE, getCodiceGiacitura(txtCodicePavimento.txtBoxCodice.Text)) Then   'OK è opaco imposta mcomponente

                    txtRsiOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi")).ToString("N03")
                    txtRseOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse")).ToString("N03")
                    txtResPavimento.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali")).ToString("N03")

                    ' The rsi and rse used in the derivation are re-read from the boxes, so they
                    ' are the values already rounded to three decimals by the N03 format.
                    If LoadNum(txtResPavimento.Text) = 0 Then
                        Dim trasmittanza As Single = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                        Dim rsi As Single = LoadNum(txtRsiOR.Text)
                        Dim rse As Single = LoadNum(txtRseOR.Text)

                        If trasmittanza <> 0 Then
                            txtResPavimento.Text = Math.Round((1 / trasmittanza - rsi - rse), 3)
                        End If
                    End If

                    txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal")).ToString("N03")

                End If
            End If
        Else
            If txtCodicePavimento.txtBoxCodice.Text <> "" Then

            End If
        End If

    End Sub

    ''' <summary>
    ''' Has no access modifier, so it is Public in this class. It returns the numeric Giacitura code
    ''' of an opaque structure when VerificaCodiceEsistente accepts the upper-cased code among
    ''' Opachi. Otherwise it returns the Integer default 0, and that 0 is what the orientation
    ''' checks then receive.
    ''' </summary>
    Function getCodiceGiacitura(ByVal codiceStruttura As String) As Integer
        Dim xn As Chilkat.Xml
        If VerificaCodiceEsistente(UCase(codiceStruttura), xn, "Opachi") Then
            getCodiceGiacitura = LoadNum(XMLValueFromPath(xn, "Dati_Componente|Giacitura|Codice"))
        End If
    End Function


    ''' <summary>
    ''' The four CaricaComponentiCod routines ask their code box to list components through
    ''' CaricaXPavimenti. The two horizontal boxes pass identical arguments, the wall box differs
    ''' only in the last one, and the thermal bridge box passes a different type string with 0.
    ''' Their partners attached in AzzeraVideata pass the same arguments to CaricaXPontitermici, so
    ''' one event runs both listings.
    ''' </summary>
    Private Sub CaricaComponentiCodPavimento()

        txtCodicePavimento.CaricaXPavimenti(1, "Opaco", "", 3)

    End Sub

    Private Sub CaricaComponentiCodMuroVE()
        txtCodiceMuroVe.CaricaXPavimenti(1, "Opaco", "", 4)
    End Sub

    Private Sub CaricaComponentiCodPavimentoTerr()
        txtCodicePavimentoTerr.CaricaXPavimenti(1, "Opaco", "", 3)
    End Sub

    Private Sub CaricaComponentiCodPT()
        txtCodicePT.CaricaXPavimenti(1, "Ponte termico", "", 0)
    End Sub

    ''' <summary>
    ''' Entry points for the hosting code. Setting the type index raises SelectionChanged and
    ''' therefore relays the screen; area and perimeter are written as text without any check until
    ''' ValidateField runs.
    ''' </summary>
    Public Sub AggiornaTipoPavimento(idx As Integer)
        cboTipoPavimento.SelectedIndex = idx
    End Sub
    Public Sub AggiornaArea(val As String)
        txtAreaPav.Text = val
    End Sub
    Public Sub AggiornaPerimetro(val As String)
        txtPerimetroPav.Text = val
    End Sub

    ''' <summary>
    ''' Sets rows 3 to 11 of grdParVe from the floor type alone. Type 0 hides all of them. Type 1
    ''' shows 3 to 10 and hides 11. Type 2 shows 3 to 6, 10 and 11. Type 3 shows 3 to 7, 10 and 11.
    ''' Row 11 therefore appears only for types 2 and 3. With no type selected, nothing is changed.
    ''' </summary>
    Private Sub CrnMuroVEVisibile()

        Select Case cboTipoPavimento.SelectedIndex
            Case 0
                grdParVe.RowDefinitions(3).Height = New GridLength(0)
                grdParVe.RowDefinitions(4).Height = New GridLength(0)
                grdParVe.RowDefinitions(5).Height = New GridLength(0)
                grdParVe.RowDefinitions(6).Height = New GridLength(0)
                grdParVe.RowDefinitions(7).Height = New GridLength(0)
                grdParVe.RowDefinitions(8).Height = New GridLength(0)
                grdParVe.RowDefinitions(9).Height = New GridLength(0)
                grdParVe.RowDefinitions(10).Height = New GridLength(0)
                grdParVe.RowDefinitions(11).Height = New GridLength(0)
            Case 1
                grdParVe.RowDefinitions(3).Height = GridLength.Auto
                grdParVe.RowDefinitions(4).Height = GridLength.Auto
                grdParVe.RowDefinitions(5).Height = GridLength.Auto
                grdParVe.RowDefinitions(6).Height = GridLength.Auto
                grdParVe.RowDefinitions(7).Height = GridLength.Auto
                grdParVe.RowDefinitions(8).Height = GridLength.Auto
                grdParVe.RowDefinitions(9).Height = GridLength.Auto
                grdParVe.RowDefinitions(10).Height = GridLength.Auto
                grdParVe.RowDefinitions(11).Height = New GridLength(0)
            Case 2
                grdParVe.RowDefinitions(3).Height = GridLength.Auto
                grdParVe.RowDefinitions(4).Height = GridLength.Auto
                grdParVe.RowDefinitions(5).Height = GridLength.Auto
                grdParVe.RowDefinitions(6).Height = GridLength.Auto
                grdParVe.RowDefinitions(7).Height = New GridLength(0)
                grdParVe.RowDefinitions(8).Height = New GridLength(0)
                grdParVe.RowDefinitions(9).Height = New GridLength(0)
                grdParVe.RowDefinitions(10).Height = GridLength.Auto
                grdParVe.RowDefinitions(11).Height = GridLength.Auto
            Case 3
                grdParVe.RowDefinitions(3).Height = GridLength.Auto
                grdParVe.RowDefinitions(4).Height = GridLength.Auto
                grdParVe.RowDefinitions(5).Height = GridLength.Auto
                grdParVe.RowDefinitions(6).Height = GridLength.Auto
                grdParVe.RowDefinitions(7).Height = GridLength.Auto
                grdParVe.RowDefinitions(8).Height = New GridLength(0)
                grdParVe.RowDefinitions(9).Height = New GridLength(0)
                grdParVe.RowDefinitions(10).Height = GridLength.Auto
                grdParVe.RowDefinitions(11).Height = GridLength.Auto
        End Select

    End Sub


    ''' <summary>
    ''' Resets the screen to empty project-origin entries. Callers include Azzera and LeggiPavimento
    ''' when the control is active.
    ''' </summary>
    Public Sub AzzeraVideata()

        ' The type combo is filled only the first time, so a reset keeps both its items and its
        ' current selection. The type itself is not reset here.
        With cboTipoPavimento
            If .Items.Count = 0 Then
                .Items.Add("Su terreno(UNI EN ISO 13370:2007 par. 9.1)")
                .Items.Add("Su spazio aerato (UNI EN ISO 13370:2007 par. 9.2)")
                .Items.Add("Piano interrato (UNI EN ISO 13370:2007 par. 9.3)")
                .Items.Add("Su piano interrato non riscaldato (UNI EN ISO 13370:2007 par. 9.4)")
            End If
        End With


        ' The four origin combos are cleared and refilled on every call, which drops each
        ' selection to -1. The SelectedIndex assignments at the end of this method then reselect
        ' index 0 and relay their sections.
        With cboOrigineDatiOR
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineDatiORTerr
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineDatiPT
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        With cboOrigineDatiVE
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        ' Adds the second set of handlers described on the Loaded handler, plus the material
        ' handlers of the two insulation code boxes, which only this block wires. The flag stops
        ' repeated resets from adding duplicates.
        If Not bGestoriAzzera Then
            AddHandler txtCodiceMuroVe.CaricaComponenti, AddressOf CaricaComponentiMuroVe
            AddHandler txtCodicePavimento.CaricaComponenti, AddressOf CaricaComponentiPavimento
            AddHandler txtCodicePavimentoTerr.CaricaComponenti, AddressOf CaricaComponentiPavimentoTerr
            AddHandler txtCodicePT.CaricaComponenti, AddressOf CaricaComponentiPT

            AddHandler txtcodIsoOR.CaricaComponenti, AddressOf CaricaComponentiIsoOR
            AddHandler txtcodIsoVE.CaricaComponenti, AddressOf CaricaComponentiIsoVE


            ' set up event handlers
            AddHandler txtCodiceMuroVe.CaricaDati, AddressOf CaricaDatiMuroVe
            AddHandler txtCodicePavimento.CaricaDati, AddressOf CaricaDatiPavimento
            AddHandler txtCodicePavimentoTerr.CaricaDati, AddressOf CaricaDatiPavimentoTerr
            AddHandler txtCodicePT.CaricaDati, AddressOf CaricaDatiPT

            AddHandler txtcodIsoOR.CaricaDati, AddressOf CaricaDatiIsoOR
            AddHandler txtcodIsoVE.CaricaDati, AddressOf CaricaDatiIsoVE
            bGestoriAzzera = True
        End If

        Dim immTmp As String
        immTmp = mVariabili.PercorsoImmagini & "\Pavimenti\PavAerato.gif"

        immTmp = mVariabili.PercorsoImmagini & "\Pavimenti\ISOBordoOR.gif"
        ' The image paths are built from mVariabili.PercorsoImmagini and parsed as absolute URIs,
        ' so that setting must hold a rooted path; a relative one makes the Uri constructor throw
        ' UriFormatException.
        imgIsoBordoOR.Source = New BitmapImage(New Uri(immTmp, UriKind.Absolute))

        immTmp = mVariabili.PercorsoImmagini & "\Pavimenti\ISOBordoVE.gif"
        imgIsoBordoVE.Source = New BitmapImage(New Uri(immTmp, UriKind.Absolute))

        ' Every text box and code box is cleared. The three check boxes, chkIsoOr, chkIsoVE and
        ' chkMuroPav, are left in their current state, and so are their panels and rows.
        txtLarghezzaIsoOr.Text = ""
        txtConduttivitaIsoOR.Text = ""
        txtSpessoreIsoOr.Text = ""
        txtcodIsoOR.txtBoxCodice.Text = ""

        txtLarghezzaIsoVe.Text = ""
        txtConduttivitaIsoVE.Text = ""
        txtSpessoreIsoVE.Text = ""
        txtcodIsoVE.txtBoxCodice.Text = ""

        txtResPavimentoTerr.Text = ""
        txtCodicePavimentoTerr.txtBoxCodice.Text = ""
        txtRsiTerr.Text = ""
        txtRseTerr.Text = ""

        txtRsiVE.Text = ""
        txtRseVE.Text = ""
        txtCapTermicaVE.Text = ""
        txtResParete.Text = ""
        txtSpessoreMuroVE.Text = ""
        txtCodiceMuroVE.txtBoxCodice.Text = ""

        txtHPav.Text = ""
        txtAreaAperture.Text = ""
        txtCoeffVento.Text = ""
        txtZ.Text = ""

        txtKPt.Text = ""
        txtCodicePT.txtBoxCodice.Text = ""


        txtResPavimento.Text = ""
        txtRsiOR.Text = ""
        txtRseOR.Text = ""
        txtCapTermicaOR.Text = ""

        txtCodicePavimento.txtBoxCodice.Text = ""
        txtAreaPav.Text = ""
        txtPerimetroPav.Text = ""
        txtLunghezzaVE.Text = ""

        ' Selecting project origin after the refill runs each origin handler with index 0.
        ' cboOrigineDatiPT relays its rows only if chkMuroPav is still checked.
        cboOrigineDatiORTerr.SelectedIndex = 0
        cboOrigineDatiVE.SelectedIndex = 0
        cboOrigineDatiOR.SelectedIndex = 0
        cboOrigineDatiPT.SelectedIndex = 0

        txtResParete.Text = ""
        txtResPavimento.Text = ""
        txtResPavimentoTerr.Text = ""

    End Sub
    ''' <summary>
    ''' The type index sets the horizontal group header, shows the edge insulation panel only for
    ''' type 0, and shows the second horizontal group only for type 1. Type 3 collapses that group,
    ''' but Salva, Applica and CaricaDatiPavimentoTerr still use its fields for type 3. The call at
    ''' the end then recomputes the wall rows.
    ''' </summary>
    Private Sub SistemaVideata()

        Select Case cboTipoPavimento.SelectedIndex
            Case 0
                gboxStrutturaOR.Header = "Dati del componente orizzontale (pavimento su terreno)"
                panIso.Visibility = Windows.Visibility.Visible
                gboxStrutturaORTerr.Visibility = Windows.Visibility.Collapsed
            Case 1
                gboxStrutturaOR.Header = "Dati del componente orizzontale (solaio)"
                panIso.Visibility = Windows.Visibility.Collapsed
                gboxStrutturaORTerr.Visibility = Windows.Visibility.Visible
            Case 2
                gboxStrutturaOR.Header = "Dati del componente orizzontale (pavimento su terreno)"
                panIso.Visibility = Windows.Visibility.Collapsed
                gboxStrutturaORTerr.Visibility = Windows.Visibility.Collapsed
            Case 3
                gboxStrutturaOR.Header = "Dati del componente orizzontale (solaio)"
                panIso.Visibility = Windows.Visibility.Collapsed
                gboxStrutturaORTerr.Visibility = Windows.Visibility.Collapsed
        End Select

        Call CrnMuroVEVisibile()

    End Sub

    ''' <summary>
    ''' Fills the screen from a saved node built in the shape Salva writes. Each branch first
    ''' selects the stored origin, which relays that section, and then writes the values. A Nothing
    ''' node returns before bCarica is raised.
    ''' </summary>
    Public Sub LeggiPavimento(xTmp As Chilkat.Xml)

        Dim T As Integer

        If xTmp Is Nothing Then Exit Sub
        bCarica = True


        ' Codes are stored 1-based and combo indices are 0-based: Codice 2 gives T = 1, the
        ' aerated-space branch. A stored code outside 1 to 4 makes T match no Case, so only the
        ' relayout at the end runs.
        T = LoadNum(XMLValueFromPath(xTmp, "Tipo_Pavimento|Codice")) - 1
        ' Only an active control is reset and has its type, area and perimeter set. An inactive
        ' one keeps whatever it held and still receives the branch fields chosen by T.
        If m_attivo Then
            Call AzzeraVideata()

            cboTipoPavimento.SelectedIndex = T

            txtAreaPav.Text = LoadNum(xTmp.GetChildContent("Area"))
            txtPerimetroPav.Text = LoadNum(xTmp.GetChildContent("Perimetro"))

        End If

        Select Case T
            Case 0

                ' The origin code is also 1-based. Assigning the index fires the origin handler
                ' before any value is written. Only project origin restores the code box; the
                ' numeric values are restored for both origins.
                cboOrigineDatiOR.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiOR.SelectedIndex
                    Case 0
                        txtCodicePavimento.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_OR|Codice")
                    Case 1

                End Select
                txtRsiOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rsi")).ToString("N03")
                txtRseOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rse")).ToString("N03")
                txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Capacita_Termica")).ToString("N03")
                txtResPavimento.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Resistenza")).ToString("N03")

                cboOrigineDatiVE.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiVE.SelectedIndex
                    Case 0
                        txtCodiceMuroVe.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_VE|Codice")

                    Case 1

                End Select
                txtSpessoreMuroVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Spessore"))
                txtRsiVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rsi"))
                txtRseVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rse"))
                txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Capacita_Termica"))

                ' Only the text "True" checks the box, matched case-insensitively because of
                ' Option Compare Text, so "true" counts too. Any other text, including a missing
                ' value, leaves it unchecked.
                chkMuroPav.IsChecked = IIf(XMLValueFromPath(xTmp, "Ponte_Termico|Ponte_Termico_Presente") = "True", True, False)

                If chkMuroPav.IsChecked Then
                    cboOrigineDatiPT.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Origine_Dei_Dati|Codice")) - 1
                    Select Case cboOrigineDatiPT.SelectedIndex
                        Case 0
                            txtCodicePT.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Ponte_Termico|Codice")
                        Case 1

                    End Select
                    txtKPt.Text = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Trasmittanza_Termica"))
                End If

                chkIsoOr.IsChecked = IIf(XMLValueFromPath(xTmp, "Isolamento_OR|Isolante_Presente") = "True", True, False)

                If chkIsoOr.IsChecked Then
                    txtLarghezzaIsoOr.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_OR|Larghezza"))

                    txtcodIsoOR.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Isolamento_OR|Codice")
                    ' An empty insulation code means the conductivity was typed by hand, so the
                    ' box is unlocked. With a code, the conductivity comes from the material
                    ' library and the box stays locked.
                    If txtcodIsoOR.txtBoxCodice.Text = "" Then
                        txtConduttivitaIsoOR.IsEnabled = True
                    Else
                        txtConduttivitaIsoOR.IsEnabled = False
                    End If
                    txtConduttivitaIsoOR.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_OR|ConduttivitaCalcolo"))
                    txtSpessoreIsoOr.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_OR|Spessore"))

                End If

                chkIsoVE.IsChecked = IIf(XMLValueFromPath(xTmp, "Isolamento_VE|Isolante_Presente") = "True", True, False)

                If chkIsoVE.IsChecked Then
                    txtLarghezzaIsoVe.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_VE|Larghezza"))
                    txtcodIsoVE.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Isolamento_VE|Codice")
                    If txtcodIsoVE.txtBoxCodice.Text = "" Then
                        txtConduttivitaIsoVE.IsEnabled = True
                    Else
                        txtConduttivitaIsoVE.IsEnabled = False
                    End If
                    txtConduttivitaIsoVE.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_VE|ConduttivitaCalcolo"))
                    txtSpessoreIsoVE.Text = LoadNum(XMLValueFromPath(xTmp, "Isolamento_VE|Spessore"))
                End If

            ' Type 1 also restores the wall height, ventilation openings, wind coefficient and the
            ' second horizontal block with its depth, matching the children Salva writes for this
            ' type.
            Case 1
                'SU_SPAZIO_AERATO
                cboOrigineDatiOR.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiOR.SelectedIndex
                    Case 0
                        txtCodicePavimento.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_OR|Codice")
                    Case 1

                End Select
                txtRsiOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rsi")).ToString("N03")
                txtRseOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rse")).ToString("N03")
                txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Capacita_Termica")).ToString("N03")
                txtResPavimento.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Resistenza")).ToString("N03")

                cboOrigineDatiVE.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiVE.SelectedIndex
                    Case 0
                        txtCodiceMuroVe.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_VE|Codice")

                    Case 1

                End Select
                txtSpessoreMuroVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Spessore"))
                txtResParete.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Resistenza"))
                txtRsiVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rsi"))
                txtRseVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rse"))
                txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Capacita_Termica"))
                txtHPav.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Altezza_Pareti"))
                txtAreaAperture.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Area_Aperture"))

                txtCoeffVento.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Coefficiente_Vento"))

                cboOrigineDatiORTerr.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiORTerr.SelectedIndex
                    Case 0
                        txtCodicePavimentoTerr.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_Terr|Codice")
                    Case 1

                End Select

                txtRsiTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Rsi"))
                txtRseTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Rse"))
                txtResPavimentoTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Resistenza"))

                txtZ.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Profondita"))

                chkMuroPav.IsChecked = IIf(XMLValueFromPath(xTmp, "Ponte_Termico|Ponte_Termico_Presente") = "True", True, False)

                If chkMuroPav.IsChecked Then
                    cboOrigineDatiPT.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Origine_Dei_Dati|Codice")) - 1
                    Select Case cboOrigineDatiPT.SelectedIndex
                        Case 0
                            txtCodicePT.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Ponte_Termico|Codice")
                        Case 1

                    End Select
                    txtKPt.Text = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Trasmittanza_Termica"))
                End If

            ' Type 2 takes the depth and the perimeter length from Struttura_VE, because no
            ' Struttura_Terr section is written for this type.
            Case 2
                cboOrigineDatiOR.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiOR.SelectedIndex
                    Case 0
                        txtCodicePavimento.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_OR|Codice")
                    Case 1
                End Select
                txtRsiOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rsi")).ToString("N03")
                txtRseOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rse")).ToString("N03")
                txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Capacita_Termica")).ToString("N03")
                txtResPavimento.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Resistenza")).ToString("N03")

                cboOrigineDatiVE.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiVE.SelectedIndex
                    Case 0
                        txtCodiceMuroVe.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_VE|Codice")
                    Case 1
                End Select
                txtSpessoreMuroVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Spessore"))
                txtResParete.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Resistenza"))
                txtRsiVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rsi"))
                txtRseVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rse"))
                txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Capacita_Termica"))
                txtZ.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Profondita"))
                txtLunghezzaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Perimetro_VE"))

                chkMuroPav.IsChecked = IIf(XMLValueFromPath(xTmp, "Ponte_Termico|Ponte_Termico_Presente") = "True", True, False)

                If chkMuroPav.IsChecked Then
                    cboOrigineDatiPT.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Origine_Dei_Dati|Codice")) - 1
                    Select Case cboOrigineDatiPT.SelectedIndex
                        Case 0
                            txtCodicePT.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Ponte_Termico|Codice")
                            ' For project origin, this branch fills txtKPt through ValidateField,
                            ' which calls CaricaDatiPT among all its checks. Because ValidateField
                            ' runs in full, a load of this type can colour fields and post
                            ' messages. The stored transmittance is read from the node only for
                            ' manual origin.
                            ValidateField()
                        Case 1
                            txtKPt.Text = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Trasmittanza_Termica"))
                    End Select
                End If

            ' Type 3 restores the same vertical fields as type 2 plus the height under Altezza,
            ' and the second horizontal block, which here has no depth child.
            Case 3
                cboOrigineDatiOR.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiOR.SelectedIndex
                    Case 0
                        txtCodicePavimento.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_OR|Codice")
                    Case 1

                End Select
                txtRsiOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rsi")).ToString("N03")
                txtRseOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Rse")).ToString("N03")
                txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Capacita_Termica")).ToString("N03")
                txtResPavimento.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_OR|Resistenza")).ToString("N03")

                cboOrigineDatiVE.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiVE.SelectedIndex
                    Case 0
                        txtCodiceMuroVe.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_VE|Codice")

                    Case 1


                End Select
                txtSpessoreMuroVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Spessore"))
                txtResParete.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Resistenza"))
                txtRsiVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rsi"))
                txtRseVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Rse"))
                txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Capacita_Termica"))
                txtHPav.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Altezza"))
                txtZ.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Profondita"))
                txtLunghezzaVE.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_VE|Perimetro_VE"))


                cboOrigineDatiORTerr.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Origine_Dei_Dati|Codice")) - 1
                Select Case cboOrigineDatiORTerr.SelectedIndex
                    Case 0
                        txtCodicePavimentoTerr.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Struttura_Terr|Codice")
                    Case 1
                End Select

                txtRsiTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Rsi"))
                txtRseTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Rse"))
                txtResPavimentoTerr.Text = LoadNum(XMLValueFromPath(xTmp, "Struttura_Terr|Resistenza"))

                chkMuroPav.IsChecked = IIf(XMLValueFromPath(xTmp, "Ponte_Termico|Ponte_Termico_Presente") = "True", True, False)

                If chkMuroPav.IsChecked Then
                    cboOrigineDatiPT.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Origine_Dei_Dati|Codice")) - 1
                    Select Case cboOrigineDatiPT.SelectedIndex
                        Case 0
                            txtCodicePT.txtBoxCodice.Text = XMLValueFromPath(xTmp, "Ponte_Termico|Codice")
                        Case 1

                    End Select
                    txtKPt.Text = LoadNum(XMLValueFromPath(xTmp, "Ponte_Termico|Trasmittanza_Termica"))
                End If
        End Select


        ' Needed even though setting the type index already relays the screen. SelectionChanged
        ' does not fire when the loaded type equals the current one, and an inactive control never
        ' sets the index at all.
        Call SistemaVideata()    'ho cambiato il tipo di pavimento

        ' If an exception escapes the loading code above, this line is skipped and bCarica stays
        ' True, so later unchecks of chkMuroPav would no longer clear their fields.
        bCarica = False

    End Sub

    ''' <summary>
    ''' Looks the material up first in xmlMateriali and then in xmlMaterialiUtente, and the first
    ''' library that has the id decides the result. It returns True and sets conduttivita only when
    ''' the material's Isolante child converts to True. An empty code returns the default False
    ''' without a message or a change to conduttivita.
    ''' </summary>
    Private Function ControllaCodiceIsolante(ByRef conduttivita As Single, ByVal s As String) As Boolean
        Dim xnP As Chilkat.Xml

        If s = "" Then Exit Function

        xnP = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", s)

        If Not xnP Is Nothing Then
            ' CBool accepts "True", "False" and numeric text. Any other content throws
            ' InvalidCastException.
            If CBool(xnP.GetChildContent("Isolante")) Then
                ' Passing through Format rounds the value to three decimals before it is converted
                ' back to Single, so 0.0354 is returned as 0.035.
                conduttivita = Format(LoadNum(xnP.GetChildContent("ConduttivitaCalcolo")), "0.000")

                ControllaCodiceIsolante = True
                Exit Function
            Else
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Il materiale inserito non è un isolante!")
                conduttivita = 0

                ControllaCodiceIsolante = False
                Exit Function
            End If

        End If
        ' Reached only when the main library has no material with this id. A miss in the user
        ' library as well posts a warning, leaves conduttivita as it was and returns False.
        xnP = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", s)
        If xnP Is Nothing Then
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un codice materiale valido!")
        ElseIf CBool(xnP.GetChildContent("Isolante")) Then
            conduttivita = Format(LoadNum(xnP.GetChildContent("ConduttivitaCalcolo")), "0.000")

            ControllaCodiceIsolante = True
            Exit Function
        Else
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Il materiale inserito non è un isolante!")
            conduttivita = 0

            ControllaCodiceIsolante = False
            Exit Function
        End If


    End Function


    ''' <summary>
    ''' The insulation code boxes list materials instead of structures. The thermal bridge and
    ''' horizontal boxes in the routines below use CaricaXPontitermici with the same arguments as
    ''' their CaricaXPavimenti partners.
    ''' </summary>
    Private Sub CaricaComponentiIsoOR()
        txtcodIsoOR.VisualizzaMateriali(1)
    End Sub

    Private Sub CaricaComponentiIsoVE()
        txtcodIsoVE.VisualizzaMateriali(1)
    End Sub

    Private Sub CaricaComponentiPT()
        txtCodicePT.CaricaXPontitermici(1, "Ponte termico", "", 0)
    End Sub

    Private Sub CaricaComponentiPavimento()
        txtCodicePavimento.CaricaXPontitermici(1, "Opaco", "", 3)
    End Sub

    Private Sub CaricaComponentiPavimentoTerr()
        txtCodicePavimentoTerr.CaricaXPontitermici(1, "Opaco", "", 3)
    End Sub

    ''' <summary>
    ''' The True or False returned by ControllaMuroVe is dropped here. Its warning message is the
    ''' only feedback when the code is typed.
    ''' </summary>
    Private Sub CaricaDatiMuroVe()
        ControllaMuroVe()
    End Sub

    ''' <summary>
    ''' This acts only for floor type 0 with the box checked. An empty code re-enables the manual
    ''' conductivity box. Any code locks the box and fills it when ControllaCodiceIsolante accepts
    ''' the material. It returns True when a code is given and ControllaCodiceIsolante rejects it.
    ''' </summary>
    Private Function CaricaDatiIsoOR() As Boolean
        If cboTipoPavimento.SelectedIndex = 0 Then
            Dim conduttivita As Single
            If chkIsoOr.IsChecked Then
                txtcodIsoOR.txtBoxCodice.Text = UCase(Trim(txtcodIsoOR.txtBoxCodice.Text))
                Select Case txtcodIsoOR.txtBoxCodice.Text
                    Case ""
                        txtConduttivitaIsoOR.IsEnabled = True

                    Case Else
                        txtConduttivitaIsoOR.IsEnabled = False
                        If ControllaCodiceIsolante(conduttivita, txtcodIsoOR.txtBoxCodice.Text) Then
                            txtConduttivitaIsoOR.Text = conduttivita
                        Else
                            CaricaDatiIsoOR = True
                        End If
                End Select
            End If
        End If
    End Function

    ''' <summary>
    ''' Same steps as CaricaDatiIsoOR, applied to the vertical edge insulation code and
    ''' conductivity.
    ''' </summary>
    Private Function CaricaDatiIsoVE() As Boolean
        If cboTipoPavimento.SelectedIndex = 0 Then
            Dim conduttivita As Single
            If chkIsoVE.IsChecked Then
                txtcodIsoVE.txtBoxCodice.Text = UCase(Trim(txtcodIsoVE.txtBoxCodice.Text))
                Select Case txtcodIsoVE.txtBoxCodice.Text
                    Case ""
                        txtConduttivitaIsoVE.IsEnabled = True
                    Case Else
                        txtConduttivitaIsoVE.IsEnabled = False
                        If ControllaCodiceIsolante(conduttivita, txtcodIsoVE.txtBoxCodice.Text) Then
                            txtConduttivitaIsoVE.Text = conduttivita
                        Else
                            CaricaDatiIsoVE = True
                        End If
                End Select
            End If

        End If
    End Function

    Private Sub CaricaComponentiMuroVe()
        txtCodiceMuroVe.CaricaXPontitermici(1, "Opaco", "", 4)
    End Sub


    ''' <summary>
    ''' Returns True when the thermal bridge code is unusable. It returns False without any check
    ''' when the box is unchecked or the origin is manual. The test IsChecked = False is Nothing for
    ''' an indeterminate box, and If treats Nothing as not true, so such a box is checked like a
    ''' ticked one. The code must exist under Ponti_Termici with the description Ponte termico; then
    ''' txtKPt receives its transmittance.
    ''' </summary>
    Private Function CaricaDatiPT() As Boolean

        Dim bError As Boolean
        Dim sCodice As String


        bError = False

        If chkMuroPav.IsChecked = False Then Exit Function


        If cboOrigineDatiPT.SelectedIndex = 1 Then
            Exit Function
        End If

        txtCodicePT.txtBoxCodice.Text = UCase(Trim(txtCodicePT.txtBoxCodice.Text))

        sCodice = txtCodicePT.txtBoxCodice.Text

        Select Case sCodice
            Case ""
                ' An empty code counts as an error here and posts the mandatory-data notice.
                ' ValidateField skips this call for an empty code because it reports that case
                ' itself.
                bError = True

                Call Avviso(MSG_TXT.MSG_DATO_OBBLIGATORIO)
                GoTo Exit_Function
            Case Else



        End Select

        Dim xnP As Chilkat.Xml
        Dim xmlPT As Chilkat.Xml

        xmlPT = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
        xnP = xmlPT.SearchForAttribute(xmlPT, "Struttura", "id", sCodice)
        If xnP Is Nothing Then
            'il codice non esiste
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Codice componente ponte termico non valido!")
            bError = True
            GoTo Exit_Function
        Else
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'A Questo Punto il codice esiste:Verifica che sia del tipo corretto
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Ponte termico" Then  'OK è pt lineico

                txtKPt.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Trasmittanza_Termica"))

            Else
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Codice componente ponte termico non valido!")
                bError = True
                GoTo Exit_Function
            End If
        End If


Exit_Function:
        CaricaDatiPT = bError

    End Function

    ''' <summary>
    ''' Returns True when the main horizontal code is unusable. Manual origin and an empty code both
    ''' return False: the empty case is reported by ValidateField, not here. The search covers all
    ''' of xmlStrutturePRJ. The node must be opaque and pass the code box's own isGiacitura check,
    ''' and then it fills Rsi, Rse, the resistance and the heat capacity with N03 text.
    ''' </summary>
    Private Function CaricaDatiPavimento() As Boolean

        Dim bError As Boolean
        Dim xnP As Chilkat.Xml


        bError = False

        If cboOrigineDatiOR.SelectedIndex = 1 Then
            Exit Function
        End If

        txtCodicePavimento.txtBoxCodice.Text = UCase(Trim(txtCodicePavimento.txtBoxCodice.Text))


        Select Case txtCodicePavimento.txtBoxCodice.Text
            Case ""
                CaricaDatiPavimento = bError
                Exit Function
            Case Else

        End Select

        xnP = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", txtCodicePavimento.txtBoxCodice.Text)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'A Questo Punto il codice esiste:Verifica che sia giacitura orizzontale
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Not xnP Is Nothing Then
            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then

                If txtCodicePavimento.isGiacitura(3, getCodiceGiacitura(txtCodicePavimento.txtBoxCodice.Text)) = False Then
                    ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                    bError = True
                    GoTo Exit_Function
                End If

                Dim trasmittanza As Single
                Dim rse As Single
                Dim rsi As Single

                txtRsiOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi")).ToString("N03")
                txtRseOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse")).ToString("N03")
                txtResPavimento.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali")).ToString("N03")

                Dim resp As Double = LoadNum(txtResPavimento.Text)
                ' A zero stored resistance is derived as 1/U − Rsi − Rse, rounded to three
                ' decimals; U = 0.4, Rsi = 0.17 and Rse = 0.04 give 2.5 − 0.21 = 2.29. A zero U
                ' keeps the zero.
                If resp = 0 Then
                    trasmittanza = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                    rsi = LoadNum(txtRsiOR.Text)
                    rse = LoadNum(txtRseOR.Text)

                    If trasmittanza <> 0 Then
                        txtResPavimento.Text = Math.Round((1 / trasmittanza - rsi - rse), 3)
                    End If
                End If

                txtCapTermicaOR.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal")).ToString("N03")

            Else
                ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                bError = True
                GoTo Exit_Function


            End If


        Else
            If txtCodicePavimento.txtBoxCodice.Text <> "" Then
                ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                bError = True
                GoTo Exit_Function
            End If

        End If


Exit_Function:
        CaricaDatiPavimento = bError
    End Function

    ''' <summary>
    ''' Acts only for floor types 1 and 3 and returns False for every other type. Manual origin also
    ''' returns False. Unlike the main horizontal check, an empty code is an error here. The search
    ''' is limited to the Opachi section, and the same opaque and orientation tests apply before
    ''' Rsi, Rse and the resistance are filled, with the same derivation when the stored resistance
    ''' is zero.
    ''' </summary>
    Private Function CaricaDatiPavimentoTerr() As Boolean

        Dim bError As Boolean

        bError = False

        Select Case cboTipoPavimento.SelectedIndex
            Case 1, 3
            Case Else
                CaricaDatiPavimentoTerr = bError
                Exit Function
        End Select

        If cboOrigineDatiORTerr.SelectedIndex = 1 Then
            Exit Function
        End If


        txtCodicePavimentoTerr.txtBoxCodice.Text = UCase(Trim(txtCodicePavimentoTerr.txtBoxCodice.Text))

        Dim sCodice As String = txtCodicePavimentoTerr.txtBoxCodice.Text

        Select Case sCodice
            Case ""
                Call Avviso(MSG_TXT.MSG_DATO_OBBLIGATORIO)
                bError = True
                GoTo Exit_Function
            Case Else

        End Select

        Dim xmlOp As Chilkat.Xml
        xmlOp = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Opachi")

        Dim xnP As Chilkat.Xml
        xnP = xmlOp.SearchForAttribute(xmlOp, "Struttura", "id", sCodice)

        'A Questo Punto il codice esiste:Verifica che sia Opaco

        If Not xnP Is Nothing Then
            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then

                If txtCodicePavimentoTerr.isGiacitura(3, getCodiceGiacitura(sCodice)) = False Then
                    ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                    bError = True
                    GoTo Exit_Function
                End If


                Dim trasmittanza As Single
                Dim rse As Single
                Dim rsi As Single

                txtRsiTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi"))
                txtRseTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse"))
                txtResPavimentoTerr.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali"))

                If LoadNum(txtResPavimentoTerr.Text) = 0 Then
                    trasmittanza = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                    rsi = LoadNum(txtRsiTerr.Text)
                    rse = LoadNum(txtRseTerr.Text)

                    If trasmittanza <> 0 Then
                        txtResPavimentoTerr.Text = Math.Round((1 / trasmittanza - rsi - rse), 3)
                    End If
                End If

            Else
                ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                bError = True
                GoTo Exit_Function
            End If
        Else
            ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
            bError = True
            GoTo Exit_Function
        End If

Exit_Function:

        CaricaDatiPavimentoTerr = bError

    End Function

    ''' <summary>
    ''' Checks the wall code for any floor type when the origin is project. An empty code is an
    ''' error. The search is limited to Opachi, and the node must be opaque and pass isGiacitura
    ''' with 4. It fills Rsi, Rse, the resistance (derived from U when zero), the heat capacity and
    ''' the thickness. The function returns True on any failure.
    ''' </summary>
    Private Function ControllaMuroVe() As Boolean

        Dim bError As Boolean

        bError = False
        If cboOrigineDatiVE.SelectedIndex = 1 Then
            Exit Function
        End If

        txtCodiceMuroVe.txtBoxCodice.Text = UCase(Trim(txtCodiceMuroVe.txtBoxCodice.Text))

        Dim sCodice As String = txtCodiceMuroVe.txtBoxCodice.Text

        Select Case sCodice
            Case ""
                bError = True
                Call Avviso(MSG_TXT.MSG_DATO_OBBLIGATORIO)
                GoTo Exit_Function
            Case Else

        End Select

        Dim xmlOp As Chilkat.Xml
        xmlOp = mFunctionXml.XMLPointerToPath(xmlStrutturePRJ, "Opachi")

        Dim xnP As Chilkat.Xml
        xnP = xmlOp.SearchForAttribute(xmlOp, "Struttura", "id", txtCodiceMuroVe.txtBoxCodice.Text)

        'A Questo Punto il codice esiste:Verifica che sia Opaco

        If Not xnP Is Nothing Then
            If XMLValueFromPath(xnP, "Tipo_Di_Componente|Descrizione") = "Opaco" Then

                If txtCodiceMuroVe.isGiacitura(4, getCodiceGiacitura(sCodice)) = False Then
                    ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                    bError = True
                    GoTo Exit_Function
                End If


                Dim trasmittanza As Single
                Dim rse As Single
                Dim rsi As Single

                txtRsiVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rsi"))
                txtRseVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Rse"))
                txtResParete.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Resistenza_Materiali"))

                If LoadNum(txtResParete.Text) = 0 Then
                    trasmittanza = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Trasmittanza_Termica"))
                    rsi = LoadNum(txtRsiVE.Text)
                    rse = LoadNum(txtRseVE.Text)

                    If trasmittanza <> 0 Then
                        txtResParete.Text = Math.Round((1 / trasmittanza - rsi - rse), 3)
                    End If
                End If

                ' The thickness is rounded to five decimals, so a stored 0.3000001 shows as 0.3.
                txtSpessoreMuroVE.Text = Math.Round(LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Spessore")), 5)
                txtCapTermicaVE.Text = LoadNum(XMLValueFromPath(xnP, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal"))

            Else
                ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                bError = True
                GoTo Exit_Function


            End If


        Else
            If txtCodiceMuroVe.txtBoxCodice.Text = "" Then
                bError = False
                GoTo Exit_Function

            Else
                ucMsg.NuovoMessaggio(IXDEZA.MessaggioIcona.AVVISO, "Codice componente non valido!")
                bError = True
                GoTo Exit_Function
            End If

        End If


Exit_Function:
        ControllaMuroVe = bError
    End Function




    ''' <summary>
    ''' Returns True when at least one input is invalid, so False means the element can be saved. It
    ''' does not stop at the first problem: each bad box turns Salmon and gets its own message. It
    ''' also refreshes project data by calling the CaricaDati lookups, which rewrite the derived
    ''' fields. The general limits are that zero counts as missing and anything above 1e9 is
    ''' invalid; negative numbers pass both tests.
    ''' </summary>
    Public Function ValidateField() As Boolean

        Dim hasError As Boolean
        Dim resp As Single

        '    VALIDAZIONI TXTBOX INIZIO
        '    per tutti
        txtAreaPav.Background = Brushes.White
        txtPerimetroPav.Background = Brushes.White
        txtLunghezzaVE.Background = Brushes.White

        txtCodicePavimento.txtBoxCodice.Background = Brushes.White
        txtRsiOR.Background = Brushes.White
        txtRseOR.Background = Brushes.White
        txtResPavimento.Background = Brushes.White

        txtCodiceMuroVe.txtBoxCodice.Background = Brushes.White
        txtRsiVE.Background = Brushes.White
        txtRseVE.Background = Brushes.White
        txtSpessoreMuroVE.Background = Brushes.White
        txtResParete.Background = Brushes.White

        txtHPav.Background = Brushes.White
        txtAreaAperture.Background = Brushes.White
        txtCoeffVento.Background = Brushes.White
        txtZ.Background = Brushes.White

        txtCodicePT.txtBoxCodice.Background = Brushes.White
        txtKPt.Background = Brushes.White

        txtLarghezzaIsoOr.Background = Brushes.White
        txtcodIsoOR.Background = Brushes.White
        txtConduttivitaIsoOR.Background = Brushes.White
        txtSpessoreIsoOr.Background = Brushes.White

        txtLarghezzaIsoVe.Background = Brushes.White
        txtConduttivitaIsoVE.Background = Brushes.White
        txtSpessoreIsoVE.Background = Brushes.White

        txtCodicePavimentoTerr.txtBoxCodice.Background = Brushes.White
        txtRsiTerr.Background = Brushes.White
        txtRseTerr.Background = Brushes.White
        txtResPavimentoTerr.Background = Brushes.White

        '    VALIDAZIONI TXTBOX FINE

        'area
        resp = LoadNum(txtAreaPav.Text)

        ' The area and perimeter are mandatory for every floor type; for example, 0 is flagged as
        ' missing and 2e9 as out of range.
        If resp = 0 Then
            'obbligatorio
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per l'area!")
            txtAreaPav.Background = Brushes.Salmon
            hasError = True

        ElseIf resp > 1000000000.0F Then
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per l'area!")
            txtAreaPav.Background = Brushes.Salmon
            hasError = True
        End If

        'perimetro
        resp = LoadNum(txtPerimetroPav.Text)

        If resp = 0 Then
            'obbligatorio
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per il perimetro disperdente!")
            txtPerimetroPav.Background = Brushes.Salmon
            hasError = True
        ElseIf resp > 1000000000.0F Then
            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per il perimetro disperdente!")
            txtPerimetroPav.Background = Brushes.Salmon
            hasError = True
        End If

        ' The length of the vertical base is required only for the two basement types, 2 and 3.
        Select Case cboTipoPavimento.SelectedIndex
            Case 2, 3  'piano interrato, su piano interrato non riscaldato
                'lunghezza_base_dispendente
                resp = LoadNum(txtLunghezzaVE.Text)

                If resp = 0 Then
                    'obbligatorio
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la lunghezza della base disperdente!")
                    txtLunghezzaVE.Background = Brushes.Salmon
                    hasError = True
                ElseIf resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la lunghezza della base disperdente!")
                    txtLunghezzaVE.Background = Brushes.Salmon
                    hasError = True
                End If

        End Select

        'OR codice

        Dim codice As String = txtCodicePavimento.txtBoxCodice.Text

        ' Project origin with an empty code is reported here. CaricaDatiPavimento, called next,
        ' returns without error for an empty code, so the case is reported once.
        If cboOrigineDatiOR.SelectedIndex = 0 Then
            If codice = "" Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire il codice del componente orizzontale!")
                txtCodicePavimento.txtBoxCodice.Background = Brushes.Salmon
                hasError = True
            End If
        End If

        'carica dati, poi il check di validazione rileverà se ok o no
        If CaricaDatiPavimento() Then hasError = True

        'OR rsi
        resp = LoadNum(txtRsiOR.Text)
        ' The surface resistances are checked only when typed by hand. Zero is accepted as blank,
        ' and anything above 1 is rejected, so 1.2 is flagged while 0.17 passes.
        If cboOrigineDatiOR.SelectedIndex = 1 Then
            If resp <> 0 Then
                If resp > 1 Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superficiale interna del componente orizzontale!")
                    txtRsiOR.Background = Brushes.Salmon
                    hasError = True
                End If
            End If
        End If

        'OR rse
        resp = LoadNum(txtRseOR.Text)
        If cboOrigineDatiOR.SelectedIndex = 1 Then
            If resp <> 0 Then
                If resp > 1 Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superficiale esterna del componente orizzontale!")
                    txtRseOR.Background = Brushes.Salmon
                    hasError = True
                End If
            End If
        End If

        'ResPav
        resp = LoadNum(txtResPavimento.Text)
        ' With manual entry, the horizontal resistance must be non-zero and at most 1e9.
        If cboOrigineDatiOR.SelectedIndex = 1 Then
            If resp = 0 Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la resistenza del componente orizzontale!")
                txtResPavimento.Background = Brushes.Salmon
                hasError = True
            ElseIf resp > 1000000000.0F Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza del componente orizzontale!")
                txtResPavimento.Background = Brushes.Salmon
                hasError = True
            End If
        End If


        'da qui obbligatorio

        codice = txtCodiceMuroVe.txtBoxCodice.Text

        ' For project origin, an empty wall code is reported here. Otherwise ControllaMuroVe
        ' validates the code and refreshes the wall values. With manual origin the lookup is not
        ' called.
        If cboOrigineDatiVE.SelectedIndex = 0 Then
            If codice = "" Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire il codice del componente verticale!")
                txtCodiceMuroVe.txtBoxCodice.Background = Brushes.Salmon
                hasError = True
            Else
                If ControllaMuroVe() Then hasError = True
            End If
        End If

        ' The wall's surface resistances are range-checked only for types 1 to 3 with manual
        ' entry, using the same 0-or-at-most-1 rule as the horizontal component.
        If cboTipoPavimento.SelectedIndex <> 0 Then
            If cboOrigineDatiVE.SelectedIndex = 1 Then

                'VE rsi
                resp = LoadNum(txtRsiVE.Text)

                If resp <> 0 Then
                    If resp > 1 Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superficiale interna del componente verticale!")
                        txtRsiVE.Background = Brushes.Salmon
                        hasError = True
                    End If
                End If

                'VE rse
                resp = LoadNum(txtRseVE.Text)

                If cboOrigineDatiVE.SelectedIndex = 0 Then Exit Function
                If resp <> 0 Then
                    If resp > 1 Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superficiale esterna del componente verticale!")
                        txtRseVE.Background = Brushes.Salmon
                        hasError = True
                    End If
                End If

            End If
        End If

        'VE spessore
        resp = LoadNum(txtSpessoreMuroVE.Text)
        ' The wall thickness is mandatory with manual entry for every floor type, since Applica
        ' passes it as w in all four branches.
        If cboOrigineDatiVE.SelectedIndex = 1 Then
            If resp = 0 Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per lo spessore del componente verticale!")
                txtSpessoreMuroVE.Background = Brushes.Salmon
                hasError = True
            ElseIf resp > 1000000000.0F Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per lo spessore del componente verticale!")
                txtSpessoreMuroVE.Background = Brushes.Salmon
                hasError = True
            End If
        End If

        'VE res
        If cboTipoPavimento.SelectedIndex <> 0 Then
            ' The wall resistance is required only for types 1 to 3. For type 0, Salva writes no
            ' Resistenza under Struttura_VE and Applica does not read txtResParete.
            resp = LoadNum(txtResParete.Text)

            If cboOrigineDatiVE.SelectedIndex = 1 Then
                If resp = 0 Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la resistenza del componente verticale!")
                    txtResParete.Background = Brushes.Salmon
                    hasError = True
                ElseIf resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza del componente verticale!")
                    txtResParete.Background = Brushes.Salmon
                    hasError = True

                End If
            End If
        End If

        ' The height field is mandatory for types 1 and 3 only, the two types whose Applica
        ' branches set H.
        Select Case cboTipoPavimento.SelectedIndex
            Case 1, 3   'spazio aerato, su piano interrato non riscaldato
                'altezza_pavimento_sotto_terreno
                resp = LoadNum(txtHPav.Text)

                If resp = 0 Then
                    'obbligatorio
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per l'altezza del pavimento sotto il livello del terreno!")
                    txtHPav.Background = Brushes.Salmon
                    hasError = True
                ElseIf resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per l'altezza del pavimento sotto il livello del terreno!")
                    txtHPav.Background = Brushes.Salmon
                    hasError = True
                End If

        End Select

        ' The ventilation opening area and the wind coefficient apply only to the aerated type and
        ' are both mandatory there.
        Select Case cboTipoPavimento.SelectedIndex
            Case 1 'spazio aerato
                'area delle aperture di ventilazione per unità di perimetro
                resp = LoadNum(txtAreaAperture.Text)

                If resp = 0 Then
                    'obbligatorio
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per l'area delle aperture di ventilazione per unità di perimetro!")
                    txtAreaAperture.Background = Brushes.Salmon
                    hasError = True
                ElseIf resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per l'area delle aperture di ventilazione per unità di perimetro!")
                    txtAreaAperture.Background = Brushes.Salmon
                    hasError = True
                End If

                'coefficente_protezione_vento
                resp = LoadNum(txtCoeffVento.Text)

                If resp = 0 Then
                    'obbligatorio
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per il coefficiente di protezione dal vento!")
                    txtCoeffVento.Background = Brushes.Salmon
                    hasError = True
                ElseIf resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per il coefficiente di protezione dal vento!")
                    txtCoeffVento.Background = Brushes.Salmon
                    hasError = True
                End If

        End Select


        'profondita_componente_sotto_livello_terreno_esterno
        If cboTipoPavimento.SelectedIndex <> 0 Then
            ' The depth is mandatory for every type except 0.
            resp = LoadNum(txtZ.Text)

            If resp = 0 Then
                'obbligatorio
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la profondità del componente al di sotto del livello del terreno esterno!")
                txtZ.Background = Brushes.Salmon
                hasError = True
            ElseIf resp > 1000000000.0F Then
                ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la profondità del componente al di sotto del livello del terreno esterno!")
                txtZ.Background = Brushes.Salmon
                hasError = True
            End If
        End If


        codice = txtCodicePT.txtBoxCodice.Text

        ' For project origin, an empty thermal bridge code is reported here and any other code
        ' goes to CaricaDatiPT. Manual origin only has an upper limit, so a transmittance of 0 is
        ' accepted.
        If chkMuroPav.IsChecked Then
            If cboOrigineDatiPT.SelectedIndex = 0 Then
                If codice = "" Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire il codice del ponte termico muro/pavimento!")
                    txtCodicePT.txtBoxCodice.Background = Brushes.Salmon
                    hasError = True
                Else
                    If CaricaDatiPT() Then hasError = True
                End If
            End If

            'ponte_termico_muro_pavimento_trasmittanza_lineica
            If cboOrigineDatiPT.SelectedIndex = 1 Then

                resp = LoadNum(txtKPt.Text)

                If resp > 1000000000.0F Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la trasmittanza lineica del ponte temrico perimetrale muro/pavimento!")
                    txtKPt.Background = Brushes.Salmon
                    hasError = True
                End If
            End If
        End If


        ' Edge insulation is checked only for floor type 0 with its box ticked. The width and
        ' thickness are mandatory. A code is checked against the material libraries by
        ' CaricaDatiIsoOR, and without one the hand-typed conductivity must lie above 0 and at
        ' most 1.
        Select Case cboTipoPavimento.SelectedIndex
            Case 0  'su terreno

                If chkIsoOr.IsChecked Then

                    'larghezza isolamento di bordo orizzontale
                    resp = LoadNum(txtLarghezzaIsoOr.Text)

                    If resp = 0 Then
                        'obbligatorio
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la larghezza dell'isolamento di bordo orizzontale!")
                        txtLarghezzaIsoOr.Background = Brushes.Salmon
                        hasError = True
                    ElseIf resp > 1000000000.0F Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la larghezza dell'isolamento di bordo orizzontale!")
                        txtLarghezzaIsoOr.Background = Brushes.Salmon
                        hasError = True
                    End If

                    codice = txtcodIsoOR.txtBoxCodice.Text

                    If codice <> "" Then
                        If CaricaDatiIsoOR() Then hasError = True
                    End If

                    If codice = "" Then
                        'conduttività
                        resp = LoadNum(txtConduttivitaIsoOR.Text)

                        If resp = 0 Then
                            'obbligatorio
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la conduttività termica dell'isolante (isolamento di bordo orizzontale)!")
                            txtConduttivitaIsoOR.Background = Brushes.Salmon
                            hasError = True
                        ElseIf resp > 1 Then
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la conduttività termica dell'isolante (isolamento di bordo orizzontale)!")
                            txtConduttivitaIsoOR.Background = Brushes.Salmon
                            hasError = True
                        End If
                    End If

                    'spessore dello strato perimetrale dell'isolante
                    resp = LoadNum(txtSpessoreIsoOr.Text)

                    If resp = 0 Then
                        'obbligatorio
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per lo spessore dello strato perimetrale dell'isolante (isolamento di bordo orizzontale)!")
                        txtSpessoreIsoOr.Background = Brushes.Salmon
                        hasError = True
                    ElseIf resp > 1000000000.0F Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per lo spessore dello strato perimetrale dell'isolante (isolamento di bordo orizzontale)!")
                        txtSpessoreIsoOr.Background = Brushes.Salmon
                        hasError = True
                    End If
                End If
        End Select

        Select Case cboTipoPavimento.SelectedIndex
            Case 0  'su terreno
                ' The width is read before the check box is tested, but it is judged only when the
                ' vertical insulation box is ticked. The rules then match the horizontal edge
                ' insulation.
                resp = LoadNum(txtLarghezzaIsoVe.Text)

                If chkIsoVE.IsChecked Then
                    'larghezza isolamento di bordo verticale
                    If resp = 0 Then
                        'obbligatorio
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la larghezza dell'isolamento di bordo verticale!")
                        txtLarghezzaIsoVe.Background = Brushes.Salmon
                        hasError = True
                    ElseIf resp > 1000000000.0F Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la larghezza dell'isolamento di bordo verticale!")
                        txtLarghezzaIsoVe.Background = Brushes.Salmon
                        hasError = True
                    End If

                    'conduttività termica
                    'verifico su database che il code corrisponda ad un materiale isolante
                    codice = txtcodIsoVE.txtBoxCodice.Text

                    If codice <> "" Then
                        If CaricaDatiIsoVE() Then hasError = True
                    End If

                    If codice = "" Then
                        'conduttività
                        resp = LoadNum(txtConduttivitaIsoVE.Text)

                        If resp = 0 Then
                            'obbligatorio
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per la conduttività termica dell'isolante (isolamento di bordo verticale)!")
                            txtConduttivitaIsoVE.Background = Brushes.Salmon
                            hasError = True
                        ElseIf resp > 1 Then
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la conduttività termica dell'isolante (isolamento di bordo verticale)!")
                            txtConduttivitaIsoVE.Background = Brushes.Salmon
                            hasError = True
                        End If
                    End If


                    'spessore dello strato perimetrale dell'isolante
                    resp = LoadNum(txtSpessoreIsoVE.Text)

                    If resp = 0 Then
                        'obbligatorio
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore per lo spessore dello strato perimetrale dell'isolante (isolamento di bordo verticale)!")
                        txtSpessoreIsoVE.Background = Brushes.Salmon
                        hasError = True
                    ElseIf resp > 1000000000.0F Then
                        ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per lo spessore dello strato perimetrale dell'isolante (isolamento di bordo verticale)!")
                        txtSpessoreIsoVE.Background = Brushes.Salmon
                        hasError = True
                    End If
                End If
        End Select

        ' For the aerated type, the second horizontal block needs a code when its origin is
        ' project. Otherwise CaricaDatiPavimentoTerr runs, and it returns False at once for manual
        ' origin. With manual entry, Rsi and Rse use the 0-or-at-most-1 rule and the resistance
        ' only has the 1e9 ceiling.
        Select Case cboTipoPavimento.SelectedIndex
            Case 1 'spazio aerato
                codice = txtCodicePavimentoTerr.txtBoxCodice.Text

                If codice = "" And cboOrigineDatiORTerr.SelectedIndex = 0 Then
                    ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire il codice del componente orizzontale contro terra!")
                    txtCodicePavimentoTerr.txtBoxCodice.Background = Brushes.Salmon
                    hasError = True
                Else
                    If CaricaDatiPavimentoTerr() Then hasError = True
                End If

                If cboOrigineDatiORTerr.SelectedIndex = 1 Then
                    'rsi
                    resp = LoadNum(txtRsiTerr.Text)
                    If resp <> 0 Then
                        If resp > 1 Then
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superificiale interna del componente orizzontale contro terra!")
                            txtRsiTerr.Background = Brushes.Salmon
                            hasError = True
                        End If
                    End If
                End If
                If cboOrigineDatiORTerr.SelectedIndex = 1 Then
                    'rse
                    resp = LoadNum(txtRseTerr.Text)

                    If resp <> 0 Then
                        If resp > 1 Then
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza superificiale esterna del componente orizzontale contro terra!")
                            txtRseTerr.Background = Brushes.Salmon
                            hasError = True
                        End If
                    End If

                    resp = LoadNum(txtResPavimentoTerr.Text)

                    'ResPav
                    If resp <> 0 Then
                        If resp > 1000000000.0F Then
                            ucMsg.NuovoMessaggio(MessaggioIcona.AVVISO, "Inserire un valore valido per la resistenza del componente orizzontale contro terra!")
                            txtResPavimentoTerr.Background = Brushes.Salmon
                            hasError = True
                        End If
                    End If
                End If
        End Select

        ' Type 3 uses the same second horizontal block, but no check of that block is made for it
        ' here.
        ValidateField = hasError

    End Function

    ''' <summary>
    ''' Appends the children for the selected floor type to xn. NewChild adds new elements, so xn is
    ''' expected to be fresh or else sections appear twice. This method writes no Tipo_Pavimento
    ''' child, although LeggiPavimento reads one. Origin codes are stored as index + 1, the reverse
    ''' of the − 1 in LeggiPavimento. Numeric text passes through ReplaceComma.
    ''' </summary>
    Public Sub Salva(ByRef xn As Chilkat.Xml)

        Dim xCur As Chilkat.Xml

        Select Case cboTipoPavimento.SelectedIndex
            Case 0  'su terreno
                xCur = xn.NewChild("Struttura_OR", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiOR.SelectedIndex + 1)
                    ' With string items and no SelectedValuePath, SelectedValue is the selected
                    ' string itself, so it gives the same description as the .Text used in the
                    ' type 2 branch.
                    xTmp.NewChild("Descrizione", cboOrigineDatiOR.SelectedValue)
                    .NewChild("Codice", txtCodicePavimento.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiOR.Text))
                    .NewChild("Rse", ReplaceComma(txtRseOR.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaOR.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimento.Text))
                End With

                xCur = xn.NewChild("Struttura_VE", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiVE.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiVE.SelectedValue)
                    .NewChild("Codice", txtCodiceMuroVe.txtBoxCodice.Text)
                    .NewChild("Spessore", ReplaceComma(txtSpessoreMuroVE.Text))
                    .NewChild("Rsi", ReplaceComma(txtRsiVE.Text))
                    .NewChild("Rse", ReplaceComma(txtRseVE.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaVE.Text))
                End With

                ' The presence flag is always written. The origin, code and transmittance children
                ' are written only when the box is ticked, which matches LeggiPavimento reading
                ' them only when the flag is True.
                xCur = xn.NewChild("Ponte_Termico", "")
                With xCur
                    .NewChild("Ponte_Termico_Presente", IIf(chkMuroPav.IsChecked, "True", "False"))
                    If chkMuroPav.IsChecked Then
                        Dim xTmp As Chilkat.Xml
                        xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                        xTmp.NewChild("Codice", cboOrigineDatiPT.SelectedIndex + 1)
                        xTmp.NewChild("Descrizione", cboOrigineDatiPT.SelectedValue)

                        .NewChild("Codice", txtCodicePT.txtBoxCodice.Text)
                        .NewChild("Trasmittanza_Termica", ReplaceComma(txtKPt.Text))
                    End If
                End With

                ' The two insulation sections are written in full even when their boxes are
                ' unticked; LeggiPavimento ignores the values unless Isolante_Presente is True.
                xCur = xn.NewChild("Isolamento_OR", "")
                With xCur
                    .NewChild("Isolante_Presente", IIf(chkIsoOr.IsChecked, "True", "False"))
                    .NewChild("Larghezza", ReplaceComma(txtLarghezzaIsoOr.Text))

                    .NewChild("Codice", txtcodIsoOR.txtBoxCodice.Text)
                    .NewChild("ConduttivitaCalcolo", ReplaceComma(txtConduttivitaIsoOR.Text))
                    .NewChild("Spessore", ReplaceComma(txtSpessoreIsoOr.Text))
                End With

                xCur = xn.NewChild("Isolamento_VE", "")
                With xCur
                    .NewChild("Isolante_Presente", IIf(chkIsoVE.IsChecked, "True", "False"))
                    .NewChild("Larghezza", ReplaceComma(txtLarghezzaIsoVe.Text))
                    .NewChild("Codice", txtcodIsoVE.txtBoxCodice.Text)
                    .NewChild("ConduttivitaCalcolo", ReplaceComma(txtConduttivitaIsoVE.Text))
                    .NewChild("Spessore", ReplaceComma(txtSpessoreIsoVE.Text))
                End With

            ' The aerated type adds the wall resistance, height, openings and wind coefficient
            ' under Struttura_VE, and a Struttura_Terr section that carries the depth.
            Case 1 'su spazio aerato
                xCur = xn.NewChild("Struttura_OR", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiOR.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiOR.SelectedValue)
                    .NewChild("Codice", txtCodicePavimento.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiOR.Text))
                    .NewChild("Rse", ReplaceComma(txtRseOR.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaOR.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimento.Text))
                End With

                xCur = xn.NewChild("Struttura_VE", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiVE.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiVE.SelectedValue)
                    .NewChild("Codice", txtCodiceMuroVe.txtBoxCodice.Text)
                    .NewChild("Spessore", ReplaceComma(txtSpessoreMuroVE.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResParete.Text))
                    .NewChild("Rsi", ReplaceComma(txtRsiVE.Text))
                    .NewChild("Rse", ReplaceComma(txtRseVE.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaVE.Text))
                    .NewChild("Altezza_Pareti", ReplaceComma(txtHPav.Text))
                    .NewChild("Area_Aperture", ReplaceComma(txtAreaAperture.Text))
                    .NewChild("Coefficiente_Vento", ReplaceComma(txtCoeffVento.Text))

                End With

                xCur = xn.NewChild("Struttura_Terr", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiORTerr.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiORTerr.SelectedValue)
                    .NewChild("Codice", txtCodicePavimentoTerr.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiTerr.Text))
                    .NewChild("Rse", ReplaceComma(txtRseTerr.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimentoTerr.Text))
                    .NewChild("Profondita", ReplaceComma(txtZ.Text))
                End With

                xCur = xn.NewChild("Ponte_Termico", "")
                With xCur
                    .NewChild("Ponte_Termico_Presente", IIf(chkMuroPav.IsChecked, "True", "False"))
                    If chkMuroPav.IsChecked Then
                        Dim xTmp As Chilkat.Xml
                        xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                        xTmp.NewChild("Codice", cboOrigineDatiPT.SelectedIndex + 1)
                        xTmp.NewChild("Descrizione", cboOrigineDatiPT.SelectedValue)
                        .NewChild("Codice", txtCodicePT.txtBoxCodice.Text)
                        .NewChild("Trasmittanza_Termica", ReplaceComma(txtKPt.Text))
                    End If
                End With

            ' The interior basement type keeps the depth and perimeter length under Struttura_VE
            ' and writes no Struttura_Terr.
            Case 2 'interrato
                xCur = xn.NewChild("Struttura_OR", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiOR.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiOR.Text)
                    .NewChild("Codice", txtCodicePavimento.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiOR.Text))
                    .NewChild("Rse", ReplaceComma(txtRseOR.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaOR.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimento.Text))
                End With

                xCur = xn.NewChild("Struttura_VE", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiVE.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiVE.Text)
                    .NewChild("Codice", txtCodiceMuroVe.txtBoxCodice.Text)
                    .NewChild("Spessore", ReplaceComma(txtSpessoreMuroVE.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResParete.Text))
                    .NewChild("Rsi", ReplaceComma(txtRsiVE.Text))
                    .NewChild("Rse", ReplaceComma(txtRseVE.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaVE.Text))
                    .NewChild("Profondita", ReplaceComma(txtZ.Text))
                    .NewChild("Perimetro_VE", ReplaceComma(txtLunghezzaVE.Text))
                End With

                xCur = xn.NewChild("Ponte_Termico", "")
                With xCur
                    .NewChild("Ponte_Termico_Presente", IIf(chkMuroPav.IsChecked, "True", "False"))
                    If chkMuroPav.IsChecked Then
                        Dim xTmp As Chilkat.Xml
                        xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                        xTmp.NewChild("Codice", cboOrigineDatiPT.SelectedIndex + 1)
                        xTmp.NewChild("Descrizione", cboOrigineDatiPT.Text)
                        .NewChild("Codice", txtCodicePT.txtBoxCodice.Text)
                        .NewChild("Trasmittanza_Termica", ReplaceComma(txtKPt.Text))
                    End If
                End With
            ' The unheated basement type stores the height as Altezza, not Altezza_Pareti, and its
            ' Struttura_Terr carries no depth; the depth goes under Struttura_VE.
            Case 3 'su solaio piano interrato non risc
                xCur = xn.NewChild("Struttura_OR", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiOR.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiOR.SelectedValue)
                    .NewChild("Codice", txtCodicePavimento.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiOR.Text))
                    .NewChild("Rse", ReplaceComma(txtRseOR.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaOR.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimento.Text))
                End With

                xCur = xn.NewChild("Struttura_VE", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiVE.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiVE.SelectedValue)
                    .NewChild("Codice", txtCodiceMuroVe.txtBoxCodice.Text)
                    .NewChild("Spessore", ReplaceComma(txtSpessoreMuroVE.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResParete.Text))
                    .NewChild("Rsi", ReplaceComma(txtRsiVE.Text))
                    .NewChild("Rse", ReplaceComma(txtRseVE.Text))
                    .NewChild("Capacita_Termica", ReplaceComma(txtCapTermicaVE.Text))
                    .NewChild("Altezza", ReplaceComma(txtHPav.Text))
                    .NewChild("Profondita", ReplaceComma(txtZ.Text))
                    .NewChild("Perimetro_VE", ReplaceComma(txtLunghezzaVE.Text))
                End With

                xCur = xn.NewChild("Struttura_Terr", "")
                With xCur
                    Dim xTmp As Chilkat.Xml
                    xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                    xTmp.NewChild("Codice", cboOrigineDatiORTerr.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboOrigineDatiORTerr.SelectedValue)
                    .NewChild("Codice", txtCodicePavimentoTerr.txtBoxCodice.Text)
                    .NewChild("Rsi", ReplaceComma(txtRsiTerr.Text))
                    .NewChild("Rse", ReplaceComma(txtRseTerr.Text))
                    .NewChild("Resistenza", ReplaceComma(txtResPavimentoTerr.Text))

                End With

                xCur = xn.NewChild("Ponte_Termico", "")
                With xCur
                    .NewChild("Ponte_Termico_Presente", IIf(chkMuroPav.IsChecked, "True", "False"))
                    If chkMuroPav.IsChecked Then
                        Dim xTmp As Chilkat.Xml
                        xTmp = xCur.NewChild("Origine_Dei_Dati", "")
                        xTmp.NewChild("Codice", cboOrigineDatiPT.SelectedIndex + 1)
                        xTmp.NewChild("Descrizione", cboOrigineDatiPT.SelectedValue)
                        .NewChild("Codice", txtCodicePT.txtBoxCodice.Text)
                        .NewChild("Trasmittanza_Termica", ReplaceComma(txtKPt.Text))
                    End If
                End With

        End Select

        ' Drops only this local reference; the children it pointed to stay in xn.
        xCur = Nothing

    End Sub


    ''' <summary>
    ''' Copies the screen values into the caller's structure for the selected floor type. Members
    ''' that a branch does not set keep whatever the caller passed in. The function returns True
    ''' once the Select ends, even when no type is selected and nothing is copied, and it does not
    ''' run ValidateField itself.
    ''' </summary>
    Public Function Applica(ByRef strPav As StrutturaPavInput) As Boolean

        Applica = False

        Select Case cboTipoPavimento.SelectedIndex
            Case 0  'su terreno
                'impostazioni generali
                With strPav

                    .Area = LoadNum(txtAreaPav.Text)
                    .perimetro = LoadNum(txtPerimetroPav.Text)

                    .ctOr = LoadNum(txtCapTermicaOR.Text)
                    .w = LoadNum(txtSpessoreMuroVE.Text)
                    .rsi = LoadNum(txtRsiOR.Text)
                    .rse = LoadNum(txtRseOR.Text)
                    .ResP = LoadNum(txtResPavimento.Text)

                    .IsoOR = chkIsoOr.IsChecked
                    .lisOR = LoadNum(txtConduttivitaIsoOR.Text)
                    .disOR = LoadNum(txtSpessoreIsoOr.Text)
                    .dOR = LoadNum(txtLarghezzaIsoOr.Text)

                    .IsoVE = chkIsoVE.IsChecked
                    .lisVE = LoadNum(txtConduttivitaIsoVE.Text)
                    .disVE = LoadNum(txtSpessoreIsoVE.Text)
                    .dVE = LoadNum(txtLarghezzaIsoVe.Text)

                    .PsiPt = LoadNum(txtKPt.Text)
                End With
            ' For the aerated type, the main horizontal resistance goes to ResPAer and the depth
            ' to zAer, while the second horizontal block supplies rsiTerr, rseTerr and ResPTerr.
            Case 1  'su spazio aerato
                With strPav
                    .Area = LoadNum(txtAreaPav.Text)
                    .perimetro = LoadNum(txtPerimetroPav.Text)


                    .ctOr = LoadNum(txtCapTermicaOR.Text)
                    .w = LoadNum(txtSpessoreMuroVE.Text)
                    .rsiTerr = LoadNum(txtRsiTerr.Text)
                    .rseTerr = LoadNum(txtRseTerr.Text)

                    .ResPTerr = LoadNum(txtResPavimentoTerr.Text)

                    .ResW = LoadNum(txtResParete.Text)
                    .H = LoadNum(txtHPav.Text)
                    .E = LoadNum(txtAreaAperture.Text)
                    .fattV = LoadNum(txtCoeffVento.Text)
                    .ResPAer = LoadNum(txtResPavimento.Text)
                    .rsi = LoadNum(txtRsiOR.Text)
                    .rse = LoadNum(txtRseOR.Text)
                    .zAer = LoadNum(txtZ.Text)
                    .rsiVE = LoadNum(txtRsiVE.Text)
                    .rseVE = LoadNum(txtRseVE.Text)
                    .PsiPt = LoadNum(txtKPt.Text)


                End With
            ' The two basement types put the depth in Z and add the perimeter length and both heat
            ' capacities. Type 3 also passes the second horizontal block and the height H.
            Case 2   'interrato
                With strPav
                    .Area = LoadNum(txtAreaPav.Text)
                    .perimetro = LoadNum(txtPerimetroPav.Text)

                    .perimetroVE = LoadNum(txtLunghezzaVE.Text)

                    .w = LoadNum(txtSpessoreMuroVE.Text)

                    .rsi = LoadNum(txtRsiOR.Text)
                    .rse = LoadNum(txtRseOR.Text)

                    .ResP = LoadNum(txtResPavimento.Text)

                    .ResW = LoadNum(txtResParete.Text)
                    .rsiVE = LoadNum(txtRsiVE.Text)
                    .rseVE = LoadNum(txtRseVE.Text)
                    .Z = LoadNum(txtZ.Text)
                    .PsiPt = LoadNum(txtKPt.Text)

                    .ctOr = LoadNum(txtCapTermicaOR.Text)
                    .ctVe = LoadNum(txtCapTermicaVE.Text)
                End With
            Case 3   'solaio su piano interrato
                With strPav
                    .Area = LoadNum(txtAreaPav.Text)
                    .perimetro = LoadNum(txtPerimetroPav.Text)
                    .perimetroVE = LoadNum(txtLunghezzaVE.Text)
                    .w = LoadNum(txtSpessoreMuroVE.Text)
                    .rsi = LoadNum(txtRsiOR.Text)
                    .rse = LoadNum(txtRseOR.Text)
                    .rsiTerr = LoadNum(txtRsiTerr.Text)
                    .rseTerr = LoadNum(txtRseTerr.Text)
                    .ResPTerr = LoadNum(txtResPavimentoTerr.Text)
                    .ResP = LoadNum(txtResPavimento.Text)
                    .ResW = LoadNum(txtResParete.Text)
                    .rsiVE = LoadNum(txtRsiVE.Text)
                    .rseVE = LoadNum(txtRseVE.Text)
                    .Z = LoadNum(txtZ.Text)
                    .PsiPt = LoadNum(txtKPt.Text)
                    .ctOr = LoadNum(txtCapTermicaOR.Text)
                    .ctVe = LoadNum(txtCapTermicaVE.Text)

                    .H = LoadNum(txtHPav.Text)

                End With
        End Select

        Applica = True

    End Function

    ''' <summary>
    ''' Resets the screen through AzzeraVideata. Nothing is assigned to the result, so the function
    ''' returns the Boolean default False.
    ''' </summary>
    Public Function Azzera() As Boolean

        Call AzzeraVideata()

    End Function

End Class
