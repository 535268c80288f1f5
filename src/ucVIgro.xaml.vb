' Drives a WPF user control for a hygrometric check of a building component. It collects twelve
' monthly boundary-condition rows in grdValori, runs the surface and interstitial condensation
' checks, shows their verdicts and charts, and saves and restores everything through a Chilkat XML
' tree. State is shared with the rest of the program through structures such as iVTI, iVTISup and
' oVTI: CalcoloCondizioniContorno and CalcolaVerificaTermoigrometrica fill them from the combos,
' text boxes and the condContorno rows, and the grid and verdict methods read them back. Combo and
' checkbox handlers rerun the boundary calculation, so changing a data source immediately rewrites
' the month rows. LeggiVerificaIgrometrica reads the same XML paths that
' SalvaXmlVerificaIgrometrica writes, with each Codice stored as combo index plus one.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports C1.WPF
Imports C1.WPF.FlexGrid


Public Class ucVIgro
    ''' <summary>
    ''' Set by the host before inizializza. The value 1 takes its own path in several places: it
    ''' forces and locks the light-structure checkbox, offers only two choices in cboVerso, uses
    ''' 0.13 instead of 0.25 in the fRsi formula and skips the interstitial section on save. Every
    ''' other value takes the general path.
    ''' </summary>
    Public tipoComponente As Integer
    ' Values of grafInterst.TipoGrafico (0 temperature, 1 pressures, 2 both) and TipoSpessore (0 real
    ' thickness, 1 equivalent air thickness Sd) chosen by impostaGrafico.
    Private Const Temperatura As Integer = 0, Pressione As Integer = 1, TempPress As Integer = 2
    Private Const TipoSpKD As Integer = 0, TipoSpSD As Integer = 1
    ''' <summary>
    ''' Verdict of the surface check. Only EsitoSuperficiale sets it, to True when no surface
    ''' condensation is expected, and the save writes it as Positiva or Negativa.
    ''' </summary>
    Public VerificaCondSup As Boolean
    ''' <summary>
    ''' Verdict of the interstitial check. Only EsitoInterstiziale sets it: True for results 1 and
    ''' 2, False for 3 or any other value.
    ''' </summary>
    Public VerificaCondInt As Boolean
    ''' <summary>
    ''' Twelve rows bound to grdValori, one per month, where index 0 holds month number 1.
    ''' CalcoloCondizioniContorno, the edit handlers and CalcolaVerificaTermoigrometrica index it
    ''' from 0 to 11 directly, so all twelve rows must exist before they run. CaricaGridValori is
    ''' the only method here that fills it.
    ''' </summary>
    Private condContorno As New ObservableCollection(Of VIgroCondizioniContorno)
    ''' <summary>
    ''' Rows for grdSuperficiale, rebuilt by CaricaGridSuperficiale from iVTISup: one row for a
    ''' light structure, twelve otherwise.
    ''' </summary>
    Private condSuperficiale As New ObservableCollection(Of VIgroCondensaSuperficiale)
    ''' <summary>
    ''' Rows for grdInterstiziale, rebuilt by CaricaGridInterstiziale starting at oVTI.mesePartenza.
    ''' Each row carries one Interfaccia entry per interface shown.
    ''' </summary>
    Private condInterstiziale As New ObservableCollection(Of VIgroCondensaInterstiz)
    ''' <summary>
    ''' The Condensa_Interstiziale node, either found in the loaded tree or newly created on save.
    ''' caricadatigrafico reads the chart series from it and climbs two parents from it to reach the
    ''' Layers list, so it must stay attached to the component's tree.
    ''' </summary>
    Private xnVIgriInters As Chilkat.Xml
    ''' <summary>
    ''' Interface result lines in display order. EsitoInterstiziale or the loaded Elenco_Interfacce
    ''' list fills it, and the save writes it back as Lista children.
    ''' </summary>
    Private arrLista As String()
    ''' <summary>
    ''' Set when the cell editor's TextBox loses keyboard focus. It tells CellEditEnding to use
    ''' textValue instead of the editor's current text, and CellEditEnding then clears it.
    ''' </summary>
    Private focusChanged As Boolean
    ''' <summary>
    ''' Editor text captured at the moment focus left the editor; CellEditEnding reads it once.
    ''' </summary>
    Private textValue As String
    Public Event impostaMeseGrafico(nMese As Integer)
    ''' <summary>
    ''' Raised with the path chosen in the save dialog. This control does not write the yearly files
    ''' itself; it only hands the path to whatever handles the event.
    ''' </summary>
    Public Event salvaGraficiAnno(path As String)

    ''' <summary>
    ''' Forces the Italian culture on the thread and on the control's Language. Format, ToString,
    ''' the implicit string-to-number conversions used throughout, and WPF bindings without an
    ''' explicit ConverterCulture then all use a comma as the decimal separator. The grid edit
    ''' handlers depend on this.
    ''' </summary>
    Private Sub ucVIgro_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("it-IT")
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub


    ''' <summary>
    ''' Manual internal temperature (index 1) makes the Ti column editable and tints it Honeydew;
    ''' any other choice locks it. The rows are then recalculated, so leaving manual mode puts
    ''' computed Ti values back in place of typed ones.
    ''' </summary>
    Private Sub cboOrigineDatiTempInt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTempInt.SelectionChanged
        For i As Integer = 0 To condContorno.Count - 1
            If cboOrigineDatiTempInt.SelectedIndex = 1 Then
                condContorno(i).EnabledTempInt = True
                condContorno(i).ColorTempInt = "Honeydew"
            Else
                condContorno(i).EnabledTempInt = False
                condContorno(i).ColorTempInt = "White"
            End If

        Next
        CalcoloCondizioniContorno()
    End Sub

    ''' <summary>
    ''' Index 4 is manual internal pressure, which unlocks the Pi column. The Select Case shows only
    ''' the grdPressioneInt rows for the chosen method: row 1 for index 0, row 2 for index 1, rows
    ''' 3, 5 and 6 for index 2, rows 4, 5 and 6 for index 3, and none for index 4. An index of -1,
    ''' as after Items.Clear, matches no case and leaves the rows as they were.
    ''' </summary>
    Private Sub cboOrigineDatiPressInt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiPressInt.SelectionChanged
        For i As Integer = 0 To condContorno.Count - 1
            If cboOrigineDatiPressInt.SelectedIndex = 4 Then
                condContorno(i).EnabledPresInt = True
                condContorno(i).ColorPressInt = "Honeydew"
            Else
                condContorno(i).EnabledPresInt = False
                condContorno(i).ColorPressInt = "White"
            End If

        Next
        Select Case cboOrigineDatiPressInt.SelectedIndex
            Case 0
                grdPressioneInt.RowDefinitions(1).Height = GridLength.Auto
                grdPressioneInt.RowDefinitions(2).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(3).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(4).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(5).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(6).Height = New GridLength(0)
            Case 1
                grdPressioneInt.RowDefinitions(1).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(2).Height = Windows.GridLength.Auto
                grdPressioneInt.RowDefinitions(3).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(4).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(5).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(6).Height = New GridLength(0)
            Case 2
                grdPressioneInt.RowDefinitions(1).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(2).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(3).Height = Windows.GridLength.Auto
                grdPressioneInt.RowDefinitions(4).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(5).Height = Windows.GridLength.Auto
                grdPressioneInt.RowDefinitions(6).Height = Windows.GridLength.Auto
            Case 3
                grdPressioneInt.RowDefinitions(1).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(2).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(3).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(4).Height = Windows.GridLength.Auto
                grdPressioneInt.RowDefinitions(5).Height = Windows.GridLength.Auto
                grdPressioneInt.RowDefinitions(6).Height = Windows.GridLength.Auto
            Case 4
                grdPressioneInt.RowDefinitions(1).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(2).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(3).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(4).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(5).Height = New GridLength(0)
                grdPressioneInt.RowDefinitions(6).Height = New GridLength(0)

        End Select
        CalcoloCondizioniContorno()
    End Sub
    ''' <summary>
    ''' Recomputes the twelve boundary rows from the current choices, and only when climatic
    ''' parameters are loaded; otherwise it does nothing. External values are recomputed unless
    ''' cboVerso is at index 1. Internal temperature is recomputed only for origin 0, and internal
    ''' pressure for every origin except manual. Results go straight into condContorno, which is
    ''' bound to grdValori, so the grid shows them without being rebuilt.
    ''' </summary>
    Private Sub CalcoloCondizioniContorno()
        ' This local shadows the shared iVTI. It only carries inputs to CalcoloPInt, so results
        ' survive only through what is copied into condContorno.
        Dim iVTI As m_UNI13788.VTIin
        Dim nMese As Integer
        Dim arrPEst(11) As Single
        Dim arrTEst(11) As Single
        Dim arrTInt(11) As Single
        ' NumChildren is used as a Boolean here, so any nonzero child count passes.
        If Not mFunctionXml.xmlParametriClimatici Is Nothing AndAlso mFunctionXml.xmlParametriClimatici.NumChildren Then
            ' On an empty collection, for example after InizializzaVariabiliIgro, the rows are
            ' first built from the shared iVTI so that the month loops below can index 0 to 11.
            If condContorno.Count = 0 Then
                InizializzaVariabiliIgro()
                CaricaGridValori(cboVerso.SelectedIndex, cboOrigineDatiPressInt.SelectedIndex, cboOrigineDatiTempInt.SelectedIndex)
            End If
            Dim oTEst As VIgroCondizioniContorno
            If cboVerso.SelectedIndex <> 1 Then ''gestione ambiente confinante diverso dall'esterno
                ' CalcoloContornoEsterno fills arrTEst and arrPEst for the chosen surrounding
                ' environment, and those values overwrite Te and Pe in every row.
                CalcoloContornoEsterno(cboVerso.SelectedIndex, arrTEst, arrPEst)
                For nMese = 0 To 11
                    oTEst = condContorno(nMese)
                    oTEst.Te = arrTEst(nMese)
                    oTEst.Pe = arrPEst(nMese)
                Next

            End If

            ' Origin 0 derives internal temperature from external temperature. Te is gathered from
            ' the rows after the update above, so a new external climate reaches Ti in the same
            ' pass.
            If cboOrigineDatiTempInt.SelectedIndex = 0 Then
                For nMese = 0 To 11
                    arrTEst(nMese) = condContorno(nMese).Te
                Next

                CalcoloTInt(chkStrutturaLeggera.IsChecked, arrTEst, cboVerso.SelectedIndex, arrTInt)
                For nMese = 0 To 11
                    oTEst = condContorno(nMese)
                    oTEst.Ti = arrTInt(nMese)

                Next

            End If
            iVTI.TI = New Single(11) {}
            iVTI.Te = New Single(11) {}
            iVTI.pe = New Single(11) {}
            For nMese = 0 To 11
                iVTI.TI(nMese) = condContorno(nMese).Ti
                iVTI.Te(nMese) = condContorno(nMese).Te
                iVTI.pe(nMese) = condContorno(nMese).Pe
            Next


            ' The pressure origin is passed one-based: combo index 0 becomes 1, so manual entry
            ' (index 4) becomes the 5 tested below. Relative humidity is typed as a percentage and
            ' divided by 100, so 65 becomes 0.65.
            iVTI.tipoCalcoloUmiditaInterna = cboOrigineDatiPressInt.SelectedIndex + 1
            iVTI.ClasseUmidita = cboClasseUm.SelectedIndex + 1
            iVTI.UmiditaRelativa = LoadNum(txtUmRel.Text) / 100
            iVTI.RicambioCostante = LoadNum(txtRicambioCost.Text)
            iVTI.VolumeAmbiente = LoadNum(txtV.Text)
            iVTI.ProduzioneVapore = LoadNum(txtG.Text)
            iVTI.RicambioVariabileP1 = LoadNum(txtRic1.Text)
            iVTI.RicambioVariabileP2 = LoadNum(txtRic2.Text)
            iVTI.ProduzioneVapore = LoadNum(txtG.Text)
            iVTI.VolumeAmbiente = LoadNum(txtV.Text)

            ' Manual pressure keeps the user's Pi values. Every other method lets CalcoloPInt fill
            ' pi and copies the twelve results back into the rows, replacing anything typed
            ' earlier.
            If iVTI.tipoCalcoloUmiditaInterna = 5 Then
                iVTI.pi = New Single(11) {}
                For nMese = 0 To 11
                    iVTI.pi(nMese) = condContorno(nMese).Pi
                Next
            Else
                ReDim iVTI.pi(11)
                CalcoloPInt(iVTI)
                For nMese = 0 To 11
                    condContorno(nMese).Pi = iVTI.pi(nMese)
                Next

            End If


        End If


    End Sub

    ''' <summary>
    ''' Index 1 is the choice whose Te and Pe cells are editable; it is Interno or Inserimento
    ''' manuale depending on which list was loaded. Any other choice locks those columns and lets
    ''' CalcoloCondizioniContorno compute them.
    ''' </summary>
    Private Sub cboVerso_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVerso.SelectionChanged

        For i As Integer = 0 To condContorno.Count - 1
            If cboVerso.SelectedIndex = 1 Then
                condContorno(i).EnabledEst = True
                condContorno(i).ColorEst = "Honeydew"
            Else
                condContorno(i).EnabledEst = False
                condContorno(i).ColorEst = "White"
            End If

        Next

        CalcoloCondizioniContorno()
    End Sub
    ''' <summary>
    ''' Forwards wheel movement over the inner grid to the outer scrInterst, so the page scrolls
    ''' instead of stopping at the grid. A positive Delta scrolls up: with an offset of 300 and a
    ''' Delta of 120, the new offset is 180.
    ''' </summary>
    Private Sub grdInterstiziale_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles grdInterstiziale.PreviewMouseWheel
        scrInterst.ScrollToVerticalOffset(scrInterst.ContentVerticalOffset - e.Delta)
    End Sub
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        Dim F As New frmProspettoNew
        F.NomeFile = "13788_ProspettoNA_1_5.htm"

        F.dimensionaFrm()
        F.ShowDialog()
    End Sub

#Region "grafici"
    ''' <summary>
    ''' Builds one month's chart. The selected combo index plus one is the month number given to
    ''' caricadatigrafico, whose pipe-separated series and totals are copied into grafInterst before
    ''' impostaGrafico draws them. spesstot and sdtot are Single while caricadatigrafico takes
    ''' Double by reference, so Visual Basic passes converted copies and writes the results back
    ''' after the call.
    ''' </summary>
    Public Sub Grafico()
        Dim mese As Integer = cboGraficoMese.SelectedIndex + 1
        Dim strtemp, strpv, strps, strspess, strsd As String
        Dim spesstot, sdtot As Single
        caricadatigrafico(mese, strtemp, strpv, strps, strspess, strsd, spesstot, sdtot)

        grafInterst.D = strspess
        grafInterst.Dt = spesstot
        grafInterst.Sd = strsd
        grafInterst.Sdt = sdtot
        grafInterst.Temp = strtemp
        grafInterst.Pv = strpv
        grafInterst.Ps = strps
        impostaGrafico()

    End Sub
    ''' <summary>
    ''' Selecting a month, including the assignment made in inizializzaGrafico, reloads that month's
    ''' data and redraws the chart.
    ''' </summary>
    Private Sub cboGraficoMese_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboGraficoMese.SelectionChanged
        Grafico()
    End Sub
    ''' <summary>
    ''' Each radio option only changes how the current data is drawn, so impostaGrafico runs without
    ''' reloading from XML.
    ''' </summary>
    Private Sub radGraficoIndTemp_Checked(sender As Object, e As RoutedEventArgs) Handles radGraficoIndTemp.Checked
        impostaGrafico()
    End Sub
    Private Sub radGraficoIndPres_Checked(sender As Object, e As RoutedEventArgs) Handles radGraficoIndPres.Checked
        impostaGrafico()
    End Sub
    Private Sub radGraficoIndAll_Checked(sender As Object, e As RoutedEventArgs) Handles radGraficoIndAll.Checked
        impostaGrafico()
    End Sub
    Private Sub radGraficoSpesReal_Checked(sender As Object, e As RoutedEventArgs) Handles radGraficoSpesReal.Checked
        impostaGrafico()
    End Sub
    Private Sub radGraficoSpesEqui_Checked(sender As Object, e As RoutedEventArgs) Handles radGraficoSpesEqui.Checked
        impostaGrafico()
    End Sub
    ''' <summary>
    ''' Renders the chart into a memory stream and offers it as a PNG named after the month.
    ''' MemoryStream.ToArray still returns the bytes after Close, so closing before the dialog keeps
    ''' the image. Nothing is written if salvaGrafico returns False or the dialog is cancelled.
    ''' </summary>
    Private Sub ctxSaveGrf_Click(sender As Object, e As RoutedEventArgs) Handles ctxSaveGrf.Click
        Dim imageStream As New IO.MemoryStream
        If grafInterst.salvaGrafico(imageStream) Then
            Dim objF As New Microsoft.Win32.SaveFileDialog
            objF.Filter = "PNG (*.png)|*.png"
            objF.DefaultExt = ".png"
            objF.FileName = "Grafico Interstiziale " & LongMonthDesc(cboGraficoMese.SelectedIndex + 1)
            imageStream.Close()
            If objF.ShowDialog = True Then
                IO.File.WriteAllBytes(objF.FileName, imageStream.ToArray)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Uses And, so both the dialog result and SafeFileName are evaluated; an empty file name
    ''' suppresses the event.
    ''' </summary>
    Private Sub ctxSaveAllGrf_Click(sender As Object, e As RoutedEventArgs) Handles ctxSaveAllGrf.Click
        Dim objF As New Microsoft.Win32.SaveFileDialog
        objF.Filter = "PNG (*.png)|*.png"
        objF.DefaultExt = ".png"
        objF.FileName = "Grafici Interstiziali Anno"

        If objF.ShowDialog = True And objF.SafeFileName <> "" Then

            RaiseEvent salvaGraficiAnno(objF.FileName)

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sets the header row to 40 pixels once the grid exists.
    ''' </summary>
    Private Sub grdValori_Loaded(sender As Object, e As RoutedEventArgs) Handles grdValori.Loaded
        grdValori.ColumnHeaders.Rows(0).Height = 40
    End Sub

    ''' <summary>
    ''' Blocks editing of cells whose row flag is off: columns 1 and 2 follow EnabledEst, column 3
    ''' EnabledTempInt and column 4 EnabledPresInt. CaricaGridValori and the three SelectionChanged
    ''' handlers set these flags, so only the manual choices unlock the matching columns. Column 0
    ''' and any other column are not checked here.
    ''' </summary>
    Private Sub grdValori_BeginningEdit(sender As Object, e As CellEditEventArgs) Handles grdValori.BeginningEdit
        If e.Column = 1 Or e.Column = 2 Then
            If condContorno(e.Row).EnabledEst = False Then
                e.Cancel = True

            End If
        ElseIf e.Column = 3 Then
            If condContorno(e.Row).EnabledTempInt = False Then
                e.Cancel = True

            End If
        ElseIf e.Column = 4 Then
            If condContorno(e.Row).EnabledPresInt = False Then
                e.Cancel = True

            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the edited value back into the bound row. If focus left the editor first, the text
    ''' captured by KeyboardLostFocus is used; otherwise the editor's own text is used. The cell
    ''' shows commas, but commas become dots before LoadNum, so typing 12.5 or 12,5 both display
    ''' 12,5 and pass 12.5. Column numbers map to Te, Pe, Ti and Pi exactly as in BeginningEdit.
    ''' </summary>
    Private Sub grdValori_CellEditEnding(sender As Object, e As CellEditEventArgs) Handles grdValori.CellEditEnding
        If TypeOf e.Editor Is Border Then


            ' We use a template, retrieving the TextBox from our custom template (check "PrepareCellForEdit" below)
            Dim text As TextBox = TryCast(TryCast(e.Editor, Border).Child, TextBox)

            If focusChanged = True Then
                text.Text = textValue.Replace(".", ",")
                focusChanged = False
            Else
                text.Text = text.Text.Replace(".", ",")
            End If


            Select Case e.Column
                Case 1
                    condContorno(e.Row).Te = LoadNum(text.Text.Replace(",", "."))
                Case 2
                    condContorno(e.Row).Pe = LoadNum(text.Text.Replace(",", "."))
                Case 3
                    condContorno(e.Row).Ti = LoadNum(text.Text.Replace(",", "."))
                Case 4
                    condContorno(e.Row).Pi = LoadNum(text.Text.Replace(",", "."))

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Each time an editor is prepared, focusChanged is cleared and a LostKeyboardFocus handler is
    ''' attached to its TextBox. A value typed before focus moves elsewhere is therefore still
    ''' caught.
    ''' </summary>
    Private Sub grdValori_PrepareCellForEdit(sender As Object, e As CellEditEventArgs) Handles grdValori.PrepareCellForEdit
        If TypeOf e.Editor Is Border Then


            ' We use a template, retrieving the TextBox from our custom template (check "PrepareCellForEdit" below)
            Dim text As TextBox = TryCast(TryCast(e.Editor, Border).Child, TextBox)
            focusChanged = False
            AddHandler text.LostKeyboardFocus, AddressOf KeyboardLostFocus

        End If
    End Sub
    ''' <summary>
    ''' Captures the text of the TextBox that just lost focus and flags it for CellEditEnding.
    ''' </summary>
    Private Sub KeyboardLostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If TypeOf e.OldFocus Is TextBox Then


            ' We use a template, retrieving the TextBox from our custom template (check "PrepareCellForEdit" above)
            Dim text As TextBox = TryCast(e.OldFocus, TextBox)
            textValue = text.Text
            focusChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Returns True when at least one error was found and False when everything passes. All
    ''' highlights are reset first. Each failing field then gets a Salmon border or background and a
    ''' message through ucMsg, so one call reports several errors. Which inputs are tested depends
    ''' on the chosen pressure origin.
    ''' </summary>
    Public Function ValidateField() As Boolean

        cboOrigineDatiTempInt.BorderBrush = New System.Windows.Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboOrigineDatiTempInt.BorderThickness = New Thickness(1)

        cboOrigineDatiPressInt.BorderBrush = New System.Windows.Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboOrigineDatiPressInt.BorderThickness = New Thickness(1)

        cboClasseUm.BorderBrush = New System.Windows.Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboClasseUm.BorderThickness = New Thickness(1)

        txtUmRel.Background = Brushes.White
        txtRicambioCost.Background = Brushes.White
        txtG.Background = Brushes.White
        txtV.Background = Brushes.White
        txtRic1.Background = Brushes.White
        txtRic2.Background = Brushes.White

        txtUmCritica.Background = Brushes.White
        cboVerso.BorderBrush = New System.Windows.Media.SolidColorBrush(Media.Color.FromRgb(172, 172, 172))
        cboVerso.BorderThickness = New Thickness(1)
        txtMediatemp.Background = Brushes.White


        Dim bErr As Boolean

        ' An index of -1 means nothing is selected, which is the state Items.Clear leaves behind.
        If cboOrigineDatiTempInt.SelectedIndex = -1 Then
            bErr = True
            ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire l'origine dei dati per la temperatura interna!")
            cboOrigineDatiTempInt.BorderBrush = System.Windows.Media.Brushes.Salmon
            cboOrigineDatiTempInt.BorderThickness = New Thickness(4)
        End If
        If cboOrigineDatiPressInt.SelectedIndex = -1 Then
            bErr = True
            ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire l'origine dei dati  per la pressione dell'aria!")
            cboOrigineDatiPressInt.BorderBrush = System.Windows.Media.Brushes.Salmon
            cboOrigineDatiPressInt.BorderThickness = New Thickness(4)
        End If
        ' The humidity class is required only for pressure origin 0.
        If cboOrigineDatiPressInt.SelectedIndex = 0 AndAlso cboClasseUm.SelectedIndex = -1 Then
            bErr = True
            ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore per la classe di umidità!")
            cboClasseUm.BorderBrush = System.Windows.Media.Brushes.Salmon
            cboClasseUm.BorderThickness = New Thickness(4)
        End If

        ' Relative humidity must be nonzero and at most 100: 0 and 120 are rejected, 65 passes.
        ' Negative values are not rejected here.
        If cboOrigineDatiPressInt.SelectedIndex = 1 Then
            If LoadNum(txtUmRel.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore per la percentuale di umidità relativa!")
                txtUmRel.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtUmRel.Text) > 100 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore valido per la percentuale di umidità relativa!")
                txtUmRel.Background = System.Windows.Media.Brushes.Salmon
            End If
        End If
        ' For constant air change, the rate must be nonzero and at most 20, and vapour production
        ' and room volume must both be nonzero.
        If cboOrigineDatiPressInt.SelectedIndex = 2 Then
            If LoadNum(txtRicambioCost.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore di ricambio d'aria costante!")
                txtRicambioCost.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtRicambioCost.Text) > 20 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore valido di ricambio d'aria costante!")
                txtRicambioCost.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtG.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore di produzione di vapore interna!")
                txtG.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtV.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore per il volume dell'ambiente!")
                txtV.Background = System.Windows.Media.Brushes.Salmon
            End If
        End If
        ' For variable air change, both rate parameters, vapour production and volume must be
        ' nonzero. A zero counts as an error here, and this method assigns no value itself.
        If cboOrigineDatiPressInt.SelectedIndex = 3 Then
            If LoadNum(txtRic1.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: non è stato indicato il valore di ricambio d'aria variabile. Verrà impostato il valore di default pari a 0.2 (n/h)!")
                txtRic1.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtRic2.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: non è stato indicato il valore di ricambio d'aria variabile. Verrà impostato il valore di default pari a 0.04 (n/h)!")
                txtRic2.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtG.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore di produzione di vapore interna!")
                txtG.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtV.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore per il volume dell'ambiente!")
                txtV.Background = System.Windows.Media.Brushes.Salmon
            End If
        End If
        ' IsChecked is a nullable Boolean and Not True is False, so this branch runs only when the
        ' box is explicitly unchecked; an indeterminate state skips it. Critical humidity must
        ' then be nonzero and at most 100.
        If chkStrutturaLeggera.IsChecked = Not True Then
            If LoadNum(txtUmCritica.Text) = 0 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: non è stato indicato il valore per l'umidità relativa critica in corrispondenza della superficie. Verrà impostato il valore di default pari a 80 (%)!")
                txtUmCritica.Background = System.Windows.Media.Brushes.Salmon
            End If
            If LoadNum(txtUmCritica.Text) > 100 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore per l'umidità relativa critica in corrispondenza della superficie compreso tra 0 e 100!")
                txtUmCritica.Background = System.Windows.Media.Brushes.Salmon
            End If
        End If


        If cboVerso.SelectedIndex = -1 Then
            bErr = True
            ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire l'ambiente confinante esterno!")
            cboVerso.BorderBrush = System.Windows.Media.Brushes.Salmon
            cboVerso.BorderThickness = New Thickness(4)
        End If
        ' For a light structure, the mean of the annual minimum external temperatures may not be
        ' below -40; -40 itself passes.
        If chkStrutturaLeggera.IsChecked Then
            If LoadNum(txtMediatemp.Text) < -40 Then
                bErr = True
                ucMsg.NuovoMessaggio(0, "Verifica igrometrica: inserire un valore valido per la media delle temperature esterne minime annuali!")
                txtMediatemp.Background = System.Windows.Media.Brushes.Salmon
            End If
        End If


        Return bErr

    End Function
    ''' <summary>
    ''' Reshapes the inputs for three cases, chosen by the checkbox and tipoComponente: a normal
    ''' building (unchecked), a light structure of component type 1, and a light structure of
    ''' another type. Clearing and refilling a combo changes its selection and so fires its
    ''' SelectionChanged handler, which means boundary conditions may be recalculated several times
    ''' during this call. An indeterminate checkbox matches neither branch and leaves the layout
    ''' unchanged.
    ''' </summary>
    Public Sub LayoutVerificaIgrometrica()
        If chkStrutturaLeggera.IsChecked = Not True Then
            '' edifici
            grdInterno.RowDefinitions(2).Height = New GridLength(35)
            cboOrigineDatiTempInt.IsEnabled = True


            With cboOrigineDatiPressInt
                .Items.Clear()
                .Items.Add("Uso delle classi di umidità interna")
                .Items.Add("Condizioni di umidità relativa interne costanti")
                .Items.Add("Ricambio d'aria costante e produzione di vapore nota")
                .Items.Add("Ricambio d'aria variabile e produzione di vapore nota")
                .Items.Add("Inserimento manuale")
                .SelectedIndex = 0
                .IsEnabled = True
            End With
            With cboVerso
                .Items.Clear()
                .Items.Add("Esterno")
                .Items.Add("Interno")
                .Items.Add("Terreno")
                .SelectedIndex = 0
                .IsEnabled = True
            End With

            grdValori.Visibility = Visibility.Visible
            grdEsterno.RowDefinitions(1).Height = New GridLength(0)

            TabInterstiziale.Visibility = Visibility.Visible
            TabGrafici.Visibility = Visibility.Visible
        ElseIf chkStrutturaLeggera.IsChecked Then
            ' Component type 1 with a light structure: internal temperature is fixed to origin 0,
            ' manual pressure is not offered, and the surrounding environment is fixed to index 0.
            ' The monthly grid and the interstitial and chart tabs are hidden.
            If tipoComponente = 1 Then
                cboOrigineDatiTempInt.IsEnabled = False
                cboOrigineDatiTempInt.SelectedIndex = 0
                With cboOrigineDatiPressInt
                    .Items.Clear()
                    .Items.Add("Uso delle classi di umidità interna")
                    .Items.Add("Condizioni di umidità relativa interne costanti")
                    .Items.Add("Ricambio d'aria costante e produzione di vapore nota")
                    .Items.Add("Ricambio d'aria variabile e produzione di vapore nota")
                    .SelectedIndex = 0

                End With
                With cboVerso


                    .SelectedIndex = 0
                    .IsEnabled = False
                End With

                grdInterno.RowDefinitions(2).Height = New GridLength(0)
                grdEsterno.RowDefinitions(1).Height = New GridLength(35)
                If tipoComponente = 1 Then
                    grdValori.Visibility = Visibility.Collapsed
                Else
                    grdValori.Visibility = Visibility.Visible
                End If


                TabInterstiziale.Visibility = Visibility.Collapsed
                TabGrafici.Visibility = Visibility.Collapsed
            Else
                ''terreno
                grdInterno.RowDefinitions(2).Height = New GridLength(35)
                ' A light structure of any other type keeps the full lists but locks cboVerso at
                ' index 0. The monthly grid and both tabs stay visible.
                cboOrigineDatiTempInt.IsEnabled = True


                With cboOrigineDatiPressInt
                    .Items.Clear()
                    .Items.Add("Uso delle classi di umidità interna")
                    .Items.Add("Condizioni di umidità relativa interne costanti")
                    .Items.Add("Ricambio d'aria costante e produzione di vapore nota")
                    .Items.Add("Ricambio d'aria variabile e produzione di vapore nota")
                    .Items.Add("Inserimento manuale")
                    .SelectedIndex = 0
                    .IsEnabled = True
                End With
                With cboVerso
                    .Items.Clear()
                    .Items.Add("Esterno")
                    .Items.Add("Interno")
                    .Items.Add("Terreno")
                    .SelectedIndex = 0
                    .IsEnabled = False
                End With

                grdValori.Visibility = Visibility.Visible
                grdInterno.RowDefinitions(2).Height = New GridLength(0)
                grdEsterno.RowDefinitions(1).Height = New GridLength(35)


                TabInterstiziale.Visibility = Visibility.Visible
                TabGrafici.Visibility = Visibility.Visible


            End If


        End If
        ' Only component type 1 recalculates here. For other types, recalculation comes from the
        ' SelectionChanged handlers fired while the combos were refilled.
        If tipoComponente = 1 Then CalcoloCondizioniContorno()
    End Sub
    ''' <summary>
    ''' Prepares the control for a component. Type 1 forces and locks the light-structure option;
    ''' other types unlock it. Setting the box fires the Checked handler when the value changes.
    ''' popolaComboVerifiche runs after the layout, so its lists replace the layout's lists: the
    ''' origin combos end with no selection and cboVerso ends at index 0.
    ''' </summary>
    Public Sub inizializza()
        Select Case tipoComponente
            Case 1
                chkStrutturaLeggera.IsChecked = True
                chkStrutturaLeggera.IsEnabled = False
            Case Else
                chkStrutturaLeggera.IsEnabled = True
        End Select
        LayoutVerificaIgrometrica()
        popolaComboVerifiche()

    End Sub
    ''' <summary>
    ''' Fills the month combo and selects nMese, which runs Grafico through the selection handler.
    ''' Checking the two radio buttons then redraws in the combined temperature-and-pressure view on
    ''' real thickness. Any exception along that chain is shown in a message box instead of
    ''' propagating.
    ''' </summary>
    Public Sub inizializzaGrafico(nMese As Integer)
        Try
            popolaComboMesi()
            cboGraficoMese.SelectedIndex = nMese
            radGraficoIndAll.IsChecked = True
            radGraficoSpesReal.IsChecked = True
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Loads the fixed option lists, where positions matter: temperature origin index 1 and
    ''' pressure origin index 4 are the manual choices tested elsewhere. The humidity class index
    ''' plus one is the number passed as ClasseUmidita.
    ''' </summary>
    Private Sub popolaComboVerifiche()
        cboOrigineDatiTempInt.Items.Clear()
        cboOrigineDatiTempInt.Items.Add("UNI EN ISO 13788 N.A. 1.2")
        cboOrigineDatiTempInt.Items.Add("Inserimento manuale")
        cboOrigineDatiPressInt.Items.Clear()
        cboOrigineDatiPressInt.Items.Add("Uso delle classi di umidità interna")
        cboOrigineDatiPressInt.Items.Add("Condizioni di umidità relativa interne costanti")
        cboOrigineDatiPressInt.Items.Add("Ricambio d'aria costante e produzione di vapore nota")
        cboOrigineDatiPressInt.Items.Add("Ricambio d'aria variabile e produzione di vapore nota")
        cboOrigineDatiPressInt.Items.Add("Inserimento manuale")

        cboClasseUm.Items.Clear()
        cboClasseUm.Items.Add("1 - Magazzini")
        cboClasseUm.Items.Add("2 - Uffici, negozi")
        cboClasseUm.Items.Add("3 - Alloggi con basso indice di affollamento")
        cboClasseUm.Items.Add("4 - Alloggi con alto indice di affollamento, palestre, cucine, cantine, edifici riscaldati con sistemi a gas senza camino")
        cboClasseUm.Items.Add("5 - Edifici speciali (lavanderie, distillerie, piscine)")
        CaricaCboVerso()

    End Sub
    Private Sub popolaComboMesi()
        cboGraficoMese.Items.Clear()
        For mese As Integer = 1 To 12
            cboGraficoMese.Items.Add(mGlobalFunctions.LongMonthDesc(mese))
        Next
    End Sub

    ''' <summary>
    ''' Both lists put the editable choice at index 1, which is what the Te and Pe unlock logic
    ''' tests. Type 1 has no third option.
    ''' </summary>
    Private Sub CaricaCboVerso()
        cboVerso.Items.Clear()
        Select Case tipoComponente
            Case 1
                cboVerso.Items.Add("Esterno")
                cboVerso.Items.Add("Interno")
            Case Else
                cboVerso.Items.Add("Esterno")
                cboVerso.Items.Add("Inserimento manuale")
                cboVerso.Items.Add("Terreno")
        End Select
        cboVerso.SelectedIndex = 0


    End Sub
    ''' <summary>
    ''' Rebuilds the twelve month rows from the shared iVTI arrays, which must already hold twelve
    ''' values each. The parameters are combo indexes, not the controls of the same name. They set
    ''' each row's edit flags by the same rules as the SelectionChanged handlers: index 1 unlocks Te
    ''' and Pe, 4 unlocks Pi and 1 unlocks Ti. ItemsSource is detached first so the collection can
    ''' be cleared and refilled before the grid sees it again.
    ''' </summary>
    Public Sub CaricaGridValori(ByVal cboverso As Integer, ByVal cboOrigineDatiPressInt As Integer, cboOrigineDatiTempInt As Integer)
        grdValori.ItemsSource = Nothing
        condContorno.Clear()
        With iVTI
            For index = 0 To 11
                Dim oVigroCContorno As New VIgroCondizioniContorno
                oVigroCContorno.Mese = mFunction.MeseDesc(index + 1)
                oVigroCContorno.EnabledEst = cboverso = 1
                oVigroCContorno.EnabledPresInt = cboOrigineDatiPressInt = 4
                oVigroCContorno.EnabledTempInt = cboOrigineDatiTempInt = 1
                If oVigroCContorno.EnabledEst = True Then
                    oVigroCContorno.ColorEst = "Honeydew"
                Else
                    oVigroCContorno.ColorEst = "White"
                End If
                If oVigroCContorno.EnabledPresInt = True Then
                    oVigroCContorno.ColorPressInt = "Honeydew"
                Else
                    oVigroCContorno.ColorPressInt = "White"
                End If
                If oVigroCContorno.EnabledTempInt = True Then
                    oVigroCContorno.ColorTempInt = "Honeydew"
                Else
                    oVigroCContorno.ColorTempInt = "White"
                End If

                oVigroCContorno.Ti = .TI(index)
                oVigroCContorno.Te = .Te(index)
                oVigroCContorno.Pi = .pi(index)
                oVigroCContorno.Pe = .pe(index)
                condContorno.Add(oVigroCContorno)

            Next
        End With
        grdValori.ItemsSource = condContorno

    End Sub
    ''' <summary>
    ''' Fills the surface-condensation grid from iVTISup. A light structure gets a single row built
    ''' from slot 0, with no month. Otherwise there are twelve rows, and the row whose month matches
    ''' MeseCritico + 1 is tinted AntiqueWhite, so MeseCritico is zero-based: 0 marks the row built
    ''' from index 0.
    ''' </summary>
    Public Sub CaricaGridSuperficiale(ByVal strutturaLeggera As Boolean)
        grdSuperficiale.ItemsSource = Nothing
        condSuperficiale.Clear()
        With iVTISup
            If strutturaLeggera = True Then
                Dim oVigroCSuperficiale As New VIgroCondensaSuperficiale
                oVigroCSuperficiale.tEst = .Te(0)
                oVigroCSuperficiale.pEst = .pe(0)
                oVigroCSuperficiale.deltaP = .dp(0)
                oVigroCSuperficiale.pInt = .pi(0)
                oVigroCSuperficiale.pSat = .Psattsi(0)
                oVigroCSuperficiale.tsiMin = .tsimin(0)
                oVigroCSuperficiale.tInt = .TI(0)
                oVigroCSuperficiale.fRsi = .Frsi(0)
                oVigroCSuperficiale.tsi = .Tsi(0)
                oVigroCSuperficiale.ColorBak = "White"
                condSuperficiale.Add(oVigroCSuperficiale)
            Else
                For index = 0 To 11
                    Dim oVigroCSuperficiale As New VIgroCondensaSuperficiale
                    oVigroCSuperficiale.Mese = mFunction.MeseDesc(index + 1)
                    If oVigroCSuperficiale.Mese = mFunction.MeseDesc(.MeseCritico + 1) Then
                        oVigroCSuperficiale.ColorBak = "AntiqueWhite"

                    Else
                        oVigroCSuperficiale.ColorBak = "White"
                    End If
                    oVigroCSuperficiale.tEst = .Te(index)
                    oVigroCSuperficiale.pEst = .pe(index)
                    oVigroCSuperficiale.deltaP = .dp(index)
                    oVigroCSuperficiale.pInt = .pi(index)
                    oVigroCSuperficiale.pSat = .Psattsi(index)
                    oVigroCSuperficiale.tsiMin = .tsimin(index)
                    oVigroCSuperficiale.tInt = .TI(index)
                    oVigroCSuperficiale.fRsi = .Frsi(index)
                    oVigroCSuperficiale.tsi = .Tsi(index)
                    condSuperficiale.Add(oVigroCSuperficiale)
                Next
            End If

        End With
        grdSuperficiale.ItemsSource = condSuperficiale

    End Sub

    ''' <summary>
    ''' Rebuilds the interstitial table in three steps: rows, then columns, then the two-level
    ''' header in grdHeaderInterstiziale. That header is a separate Grid whose column widths must
    ''' stay in step with the template columns.
    ''' </summary>
    Public Sub CaricaGridInterstiziale(ByVal numstrati As Integer)
        grdInterstiziale.ItemsSource = Nothing
        condInterstiziale.Clear()
        grdInterstiziale.Columns.Clear()
        grdHeaderInterstiziale.ColumnDefinitions.Clear()
        grdHeaderInterstiziale.Children.Clear()


        With oVTI
            ' Rows run from mesePartenza to 12 and then wrap to months 1 through mesePartenza - 1;
            ' with mesePartenza 10 the order is 10, 11, 12, 1, ... 9. Month numbers are one-based
            ' while the arrays are zero-based, hence index - 1. mesePartenza must be between 1 and
            ' 12; both callers turn 0 into 1.
            For index = .mesePartenza To 12
                Dim oVigroCInterstiz As New VIgroCondensaInterstiz
                oVigroCInterstiz.Mese = mFunction.MeseDesc(index)
                oVigroCInterstiz.tInt = .TI(index - 1)
                oVigroCInterstiz.tEst = .Te(index - 1)
                oVigroCInterstiz.pInt = .pi(index - 1)
                oVigroCInterstiz.pEst = .pe(index - 1)
                ' Each row gets numstrati - 1 interfaces, read from slot 1 upward; slot 0 is not
                ' shown. With numstrati 4, each row gets interfaces 1, 2 and 3.
                For i = 1 To numstrati - 1
                    Dim oIfaccia As New Interfaccia
                    oIfaccia.Codice = si(i).codiceInterfaccia
                    oIfaccia.Gc = si(i).GC(index - 1)
                    oIfaccia.Ma = si(i).Ma(index - 1)
                    oVigroCInterstiz.Interfacce.Add(oIfaccia)
                Next
                condInterstiziale.Add(oVigroCInterstiz)
            Next

            For index = 1 To .mesePartenza - 1
                Dim oVigroCInterstiz As New VIgroCondensaInterstiz
                oVigroCInterstiz.Mese = mFunction.MeseDesc(index)
                oVigroCInterstiz.tInt = .TI(index - 1)
                oVigroCInterstiz.tEst = .Te(index - 1)
                oVigroCInterstiz.pInt = .pi(index - 1)
                oVigroCInterstiz.pEst = .pe(index - 1)
                For i = 1 To numstrati - 1
                    Dim oIfaccia As New Interfaccia
                    oIfaccia.Codice = si(i).codiceInterfaccia
                    oIfaccia.Gc = si(i).GC(index - 1)
                    oIfaccia.Ma = si(i).Ma(index - 1)
                    oVigroCInterstiz.Interfacce.Add(oIfaccia)
                Next
                condInterstiziale.Add(oVigroCInterstiz)
            Next
        End With
        Dim stileBase As New Style(GetType(TextBlock))
        Dim datagridstileBase As New Style(GetType(TextBlock))
        ' Style for the month column: grey background and left alignment. The numeric columns use
        ' the centred datagridstileBase.
        Dim brush As SolidColorBrush = New BrushConverter().ConvertFrom("#F3F4F6")
        stileBase.Setters.Add(New Setter With {.Property = TextBlock.BackgroundProperty, .Value = brush})
        stileBase.Setters.Add(New Setter With {.Property = TextBlock.ForegroundProperty, .Value = Brushes.Black})
        stileBase.Setters.Add(New Setter With {.Property = TextBlock.TextAlignmentProperty, .Value = TextAlignment.Left})
        stileBase.Setters.Add(New Setter With {.Property = TextBlock.VerticalAlignmentProperty, .Value = VerticalAlignment.Stretch})
        stileBase.Setters.Add(New Setter With {.Property = TextBlock.PaddingProperty, .Value = New Thickness(5)})

        datagridstileBase.Setters.Add(New Setter With {.Property = TextBlock.TextAlignmentProperty, .Value = TextAlignment.Center})
        datagridstileBase.Setters.Add(New Setter With {.Property = TextBlock.VerticalAlignmentProperty, .Value = VerticalAlignment.Center})

        Dim BMese As New DataGridTextColumn
        BMese.Binding = New Binding("Mese")
        BMese.Width = 100
        BMese.IsReadOnly = True
        BMese.ElementStyle = stileBase
        grdInterstiziale.Columns.Add(BMese)

        Dim Bti As New DataGridTextColumn
        ' Temperatures show two decimals and pressures none, always in Italian format whatever the
        ' thread culture.
        Bti.Binding = New Binding("tInt") With {.StringFormat = "N02", .ConverterCulture = New CultureInfo("it-IT")}
        Bti.Width = 50
        Bti.ElementStyle = datagridstileBase
        Bti.Foreground = Brushes.Black
        Bti.IsReadOnly = True
        grdInterstiziale.Columns.Add(Bti)


        Dim Bte As New DataGridTextColumn
        Bte.Binding = New Binding("tEst") With {.StringFormat = "N02", .ConverterCulture = New CultureInfo("it-IT")}
        Bte.Width = 50
        Bte.ElementStyle = datagridstileBase
        Bte.Foreground = Brushes.Black
        Bte.IsReadOnly = True
        grdInterstiziale.Columns.Add(Bte)


        Dim Bpi As New DataGridTextColumn
        Bpi.Binding = New Binding("pInt") With {.StringFormat = "N00", .ConverterCulture = New CultureInfo("it-IT")}
        Bpi.Width = 50
        Bpi.ElementStyle = datagridstileBase
        Bpi.Foreground = Brushes.Black
        Bpi.IsReadOnly = True
        grdInterstiziale.Columns.Add(Bpi)

        Dim Bpe As New DataGridTextColumn
        Bpe.Binding = New Binding("pEst") With {.StringFormat = "N00", .ConverterCulture = New CultureInfo("it-IT")}
        Bpe.Width = 50
        Bpe.ElementStyle = datagridstileBase
        Bpe.Foreground = Brushes.Black
        Bpe.IsReadOnly = True
        grdInterstiziale.Columns.Add(Bpe)
        ' c counts interfaces. It sets the header columns used (2c and 2c+1) and the Interfacce
        ' index in the bindings.
        Dim c As Integer = 0

        ' Header labels come from the first row, so at least one row must exist. Every row has the
        ' same interface count, because both loops above add numstrati - 1 entries. With three
        ' interfaces, the header gets six 70-pixel columns and the DataGrid gets five fixed plus
        ' six template columns.
        For Each x In condInterstiziale(0).Interfacce
            Dim b1 As New Border
            Dim b4 As New Border
            Dim b2 As New Border
            Dim b5 As New Border
            Dim b3 As New Border
            Dim lbl As New Label
            Dim lblGc As New Label
            Dim lblMa As New Label
            Dim lblUnitGc As New Label
            Dim lblUnitMa As New Label
            b1.BorderBrush = Brushes.LightGray
            b4.BorderBrush = Brushes.LightGray
            b2.BorderBrush = Brushes.LightGray
            b5.BorderBrush = Brushes.LightGray
            b3.BorderBrush = Brushes.LightGray
            b1.BorderThickness = New Thickness(1)
            b4.BorderThickness = New Thickness(1)
            b2.BorderThickness = New Thickness(1)
            b5.BorderThickness = New Thickness(1)
            b3.BorderThickness = New Thickness(1)
            lbl.Content = x.Codice
            lblGc.Content = "Gc"
            lblMa.Content = "Ma"
            lblUnitGc.Content = "[kg/m²]"
            lblUnitMa.Content = "[kg/m²]"
            lbl.VerticalAlignment = VerticalAlignment.Center
            lbl.HorizontalAlignment = HorizontalAlignment.Center
            lblGc.VerticalAlignment = VerticalAlignment.Center
            lblGc.HorizontalAlignment = HorizontalAlignment.Center
            lblMa.VerticalAlignment = VerticalAlignment.Center
            lblMa.HorizontalAlignment = HorizontalAlignment.Center
            lblUnitMa.VerticalAlignment = VerticalAlignment.Center
            lblUnitMa.HorizontalAlignment = HorizontalAlignment.Center
            lblUnitGc.VerticalAlignment = VerticalAlignment.Center
            lblUnitGc.HorizontalAlignment = HorizontalAlignment.Center


            ' Row 0 holds the interface code across both columns. Rows 1 and 2 hold the quantity
            ' name and its unit, with Gc on the left and Ma on the right.
            Grid.SetRow(b1, 0)
            Grid.SetColumn(b1, c * 2)
            Grid.SetColumnSpan(b1, 2)
            Grid.SetRow(b2, 1)
            Grid.SetColumn(b2, c * 2)
            Grid.SetRow(b5, 2)
            Grid.SetColumn(b5, c * 2)
            Grid.SetRow(b4, 1)
            Grid.SetColumn(b4, c * 2 + 1)
            Grid.SetRow(b3, 2)
            Grid.SetColumn(b3, c * 2 + 1)
            grdHeaderInterstiziale.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(70)})
            grdHeaderInterstiziale.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(70)})

            b1.Child = lbl
            b2.Child = lblGc
            b4.Child = lblMa
            b5.Child = lblUnitGc
            b3.Child = lblUnitMa
            grdHeaderInterstiziale.Children.Add(b1)
            grdHeaderInterstiziale.Children.Add(b2)
            grdHeaderInterstiziale.Children.Add(b5)
            grdHeaderInterstiziale.Children.Add(b4)
            grdHeaderInterstiziale.Children.Add(b3)

            Dim btgc As New DataGridTemplateColumn
            Dim btMa As New DataGridTemplateColumn
            Dim dcTt = New DataTemplate
            Dim dcTtMa = New DataTemplate

            Dim tbGc As New FrameworkElementFactory(GetType(TextBlock))
            Dim tbMa As New FrameworkElementFactory(GetType(TextBlock))


            ' Template columns bind by index into each row's Interfacce list, for example
            ' Interfacce[2].Gc for the third interface, and show five decimals.
            tbGc.SetBinding(TextBlock.TextProperty, New Binding("Interfacce[" & c & "].Gc") With {.StringFormat = "N05", .ConverterCulture = New CultureInfo("it-IT")})
            tbGc.SetValue(TextBlock.WidthProperty, 67.0)

            tbGc.SetValue(TextBlock.StyleProperty, datagridstileBase)
            ' The same value is bound a second time, through ValueToForegroundColorConverter, to
            ' set the text colour.
            tbGc.SetBinding(TextBlock.ForegroundProperty, New Binding("Interfacce[" & c & "].Gc") With {
                        .Converter = New ValueToForegroundColorConverter()
                    })
            dcTt.VisualTree = tbGc


            btgc.CellTemplate = dcTt

            tbMa.SetBinding(TextBlock.TextProperty, New Binding("Interfacce[" & c & "].Ma") With {.StringFormat = "N05", .ConverterCulture = New CultureInfo("it-IT")})


            tbMa.SetValue(TextBlock.WidthProperty, 67.0)

            tbMa.SetValue(TextBlock.StyleProperty, datagridstileBase)

            tbMa.SetBinding(TextBlock.ForegroundProperty, New Binding("Interfacce[" & c & "].Ma") With {
                        .Converter = New ValueToForegroundColorConverter()
                    })
            dcTtMa.VisualTree = tbMa

            btMa.CellTemplate = dcTtMa

            grdInterstiziale.Columns.Add(btgc)
            grdInterstiziale.Columns.Add(btMa)

            c = c + 1
        Next

        ' ItemsSource is attached only after all columns exist.
        grdInterstiziale.ItemsSource = condInterstiziale

    End Sub
    Public Sub VerificaSuperficiale()
        ''test
        Dim maxFRSI As Single = 0.902
        Dim tmpFRSI As Single = 0.927
        Dim testo1 As New Run("Rsi,Max")
        Dim testo2 As New Run("Rsi")
        Dim retFRSImax As New Bold(New Run(maxFRSI.ToString("N03")))
        Dim retFRSItemp As New Bold(New Run(tmpFRSI.ToString("N03")))
        Dim risVer As String = "Il componente non è soggetto a fenomeni di condensa superficiale."

        testo1.BaselineAlignment = BaselineAlignment.Subscript
        testo1.FontSize = 9
        testo2.BaselineAlignment = BaselineAlignment.Subscript
        testo2.FontSize = 9

        txtMeseCritico.Text = "Gennaio"
        txtFattMax.Text = maxFRSI.ToString("N03")
        txtFattTemp.Text = tmpFRSI.ToString("N03")
        txtRisSuperfic.Inlines.Add(risVer & " f")
        txtRisSuperfic.Inlines.Add(testo1)
        txtRisSuperfic.Inlines.Add(" : ")
        txtRisSuperfic.Inlines.Add(retFRSImax)
        txtRisSuperfic.Inlines.Add(" <= f")
        txtRisSuperfic.Inlines.Add(testo2)
        txtRisSuperfic.Inlines.Add(" : ")
        txtRisSuperfic.Inlines.Add(retFRSItemp)
        icoRisSuperficGreen.Visibility = Windows.Visibility.Visible

    End Sub
    Public Sub VerificaInterstiziale(ByVal risVerifica As Integer)
        Dim txtRisVerificaInterst As String = ""
        Select Case risVerifica
            Case 1
                icoInterstGreen.Visibility = Windows.Visibility.Visible
                icoInterstRed.Visibility = Windows.Visibility.Collapsed
                txtRisVerificaInterst = "Non si verifica condensazione in nessuna interfaccia per nessun mese." & vbNewLine & vbNewLine & "Il componente non è soggetto a fenomeni di condensa interstiziale."
                txtVerificaInterst.Text = txtRisVerificaInterst

                panListaInterf.Visibility = Windows.Visibility.Collapsed
            Case 2

                Dim textgenn As New Bold(New Run("(Gennaio)"))
                icoInterstGreen.Visibility = Windows.Visibility.Visible
                icoInterstRed.Visibility = Windows.Visibility.Collapsed
                txtRisVerificaInterst = "La condensazione avviene in una o più interfacce ma, per ogni interfaccia coinvolta, si prevede che tutta l'acqua condensata evapori nei mesi estivi."
                txtRisVerificaInterst = txtRisVerificaInterst & vbNewLine & vbNewLine & "Massima quantità di condensazione che si verifica in ogni interfaccia "
                txtVerificaInterst.Inlines.Add(txtRisVerificaInterst)
                txtVerificaInterst.Inlines.Add(textgenn)
                txtVerificaInterst.Inlines.Add(":")
                For cont As Integer = 0 To 1
                    Dim tbInterf As New TextBlock
                    tbInterf.TextWrapping = TextWrapping.Wrap
                    tbInterf.Margin = New Thickness(0, 3, 0, 3)
                    Dim testoValore As New Bold(New Run("2,58721"))
                    tbInterf.Inlines.Add("Interfaccia 2 (ISO9002): ")
                    tbInterf.Inlines.Add(testoValore)
                    tbInterf.Inlines.Add(" kg/m²")
                    panListaInterf.Children.Add(tbInterf)
                Next
                panListaInterf.Visibility = Windows.Visibility.Visible


            Case 3
                icoInterstGreen.Visibility = Windows.Visibility.Collapsed
                icoInterstRed.Visibility = Windows.Visibility.Visible
                txtRisVerificaInterst = "La condensazione avviene in una o più interfacce e non evapora completamente nei mesi estivi."
                txtVerificaInterst.Text = txtRisVerificaInterst
                For cont As Integer = 0 To 1
                    Dim tbInterf As New TextBlock
                    tbInterf.TextWrapping = TextWrapping.Wrap
                    tbInterf.Margin = New Thickness(0, 3, 0, 3)
                    Dim testoValore As New Bold(New Run("2,58721"))
                    tbInterf.Inlines.Add("Interfaccia 2 (ISO9002): ")
                    tbInterf.Inlines.Add(testoValore)
                    tbInterf.Inlines.Add(" kg/m²")
                    panListaInterf.Children.Add(tbInterf)
                Next
                panListaInterf.Visibility = Windows.Visibility.Visible

        End Select

    End Sub
    ''' <summary>
    ''' Does nothing until a month is selected. The temperature view shows legend row 0 only, the
    ''' pressure view rows 1 and 2, and the combined view all three. The thickness radio buttons
    ''' choose between the two thickness modes defined by the constants. creaGrafico then draws with
    ''' the data Grafico has already set.
    ''' </summary>
    Public Sub impostaGrafico()
        If cboGraficoMese.SelectedIndex <> -1 Then
            grafInterst.Mese = mGlobalFunctions.LongMonthDesc(cboGraficoMese.SelectedIndex + 1)
            If radGraficoIndTemp.IsChecked Then
                grafInterst.TipoGrafico = Temperatura
                grdLegenda.RowDefinitions(0).Height = GridLength.Auto
                grdLegenda.RowDefinitions(1).Height = New GridLength(0)
                grdLegenda.RowDefinitions(2).Height = New GridLength(0)

            ElseIf radGraficoIndPres.IsChecked Then
                grafInterst.TipoGrafico = Pressione
                grdLegenda.RowDefinitions(0).Height = New GridLength(0)
                grdLegenda.RowDefinitions(1).Height = GridLength.Auto
                grdLegenda.RowDefinitions(2).Height = GridLength.Auto

            Else
                grafInterst.TipoGrafico = TempPress
                grdLegenda.RowDefinitions(0).Height = GridLength.Auto
                grdLegenda.RowDefinitions(1).Height = GridLength.Auto
                grdLegenda.RowDefinitions(2).Height = GridLength.Auto

            End If
            If radGraficoSpesReal.IsChecked Then
                grafInterst.TipoSpessore = TipoSpKD
            Else
                grafInterst.TipoSpessore = TipoSpSD
            End If
            grafInterst.creaGrafico()
        End If

    End Sub


#Region "XML"
    ''' <summary>
    ''' Restores the whole check from the Verifica_Igrometrica subtree of xn2. Controls are reset
    ''' first and then set in dependency order: checkbox and layout, origin combos (stored Codice
    ''' minus one), the inputs of the chosen method, cboVerso, and only then
    ''' CalcoloCondizioniContorno. Surface and interstitial results are read back, not recalculated.
    ''' When xn2 is Nothing, the control is only reset.
    ''' </summary>
    Public Sub LeggiVerificaIgrometrica(xn2 As Chilkat.Xml)
        Dim oInterfaceXML As Chilkat.Xml
        Dim xn As Chilkat.Xml
        Dim strValore, strPath As String
        Dim cMese As Integer = 0
        Dim nomeMese As String
        Dim cCell As Integer
        Dim xnGc As Chilkat.Xml
        Dim xnMa As Chilkat.Xml
        Dim xnCondensa As Chilkat.Xml
        Dim cStrato As Integer = 0
        Dim nStrat As Integer
        Dim xnInterfaccia As Chilkat.Xml
        Dim cInterfaccia As Integer
        Dim cMeseCritico As Integer


        ' The three initialisers run before anything is read, so nothing from a previous component
        ' carries into the restored state.
        inizializza()
        InizializzaVariabiliIgro()

        inizializzaGrafico(0)



        If Not xn2 Is Nothing Then
            ' Under Option Compare Text the comparison ignores case, so true or TRUE also checks
            ' the box. The Checked handlers run the layout only when the value changes; the
            ' explicit call covers the case where it did not.
            chkStrutturaLeggera.IsChecked = IIf(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Struttura_Leggera") = "True", True, False)
            LayoutVerificaIgrometrica()

            ''CONDIZIONI AL CONTORNO
            xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Temperatura|Origine_Dei_Dati")
            ' Temperature Codice is converted directly and pressure Codice through LoadNum; both
            ' subtract one to get the combo index.
            cboOrigineDatiTempInt.SelectedIndex = CInt(XMLValueFromPath(xn, "Codice") - 1)

            xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Origine_Dei_Dati")
            cboOrigineDatiPressInt.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xn, "Codice")) - 1)

            ' Only the inputs of the stored pressure method are read; the other text boxes are not
            ' touched.
            Select Case cboOrigineDatiPressInt.SelectedIndex
                Case 0
                    xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Classi_Umidita")
                    cboClasseUm.SelectedIndex = CInt(XMLValueFromPath(xn, "Codice") - 1)
                Case 1
                    txtUmRel.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Umidita_Relativa"))
                Case 2
                    txtRicambioCost.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Ricambio_Costante"))
                    txtG.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Produzione_vapore_Interna"))
                    txtV.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Volume_Ambiente"))
                Case 3
                    txtRic1.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Ricambi_1"))
                    txtRic2.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Ricambi_2"))
                    txtG.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Produzione_vapore_Interna"))
                    txtV.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Pressione|Volume_Ambiente"))
                Case 4


            End Select
            ' Critical humidity is read only for a normal building, matching what
            ' SalvaXmlVerificaIgrometrica writes.
            If chkStrutturaLeggera.IsChecked = Not True Then
                txtUmCritica.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Interno|Umidita_Critica"))
            End If

            ' Setting cboVerso also fires its handler, which locks or unlocks Te and Pe before the
            ' recalculation below.
            cboVerso.SelectedIndex = CInt(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Esterno|Ambiente_confinante|Codice") - 1)

            ' Selecting the combos above has already fired recalculations; this call brings the
            ' rows in line with every input now loaded.
            CalcoloCondizioniContorno()
            ' For a light structure, the stored monthly values replace the computed ones. Each
            ' quantity is read by attribute position 0 to 11, matching the month order the save
            ' writes. Format rounds temperatures to two decimals and pressures to whole numbers
            ' before the value is converted back. CaricaGridValori then rebuilds the rows from
            ' these iVTI arrays.
            If chkStrutturaLeggera.IsChecked Then
                txtMediatemp.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Esterno|Media_Temperature_Esterne_Minime_Annuali"))
                With iVTI
                    .MediaTEstMin = LoadNum(txtMediatemp.Text)
                    .TI = New Single(11) {}
                    .Te = New Single(11) {}
                    .pi = New Single(11) {}
                    .pe = New Single(11) {}
                    For cont = 0 To 11

                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Interna")
                        strPath = xn.GetAttributeName(cont)

                        If Not xn Is Nothing Then
                            .TI(cont) = Format(LoadNum(xn.GetAttributeValue(cont)), "0.00")
                        End If

                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Interna")
                        If Not xn Is Nothing Then
                            .pi(cont) = Format(LoadNum(xn.GetAttributeValue(cont)), "0")

                        End If

                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Esterna")
                        If Not xn Is Nothing Then
                            .Te(cont) = Format(LoadNum(xn.GetAttributeValue(cont)), "0.00")

                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Esterna")
                        If Not xn Is Nothing Then
                            .pe(cont) = Format(LoadNum(xn.GetAttributeValue(cont)), "0")

                        End If
                    Next

                End With

                CaricaGridValori(cboVerso.SelectedIndex, cboOrigineDatiPressInt.SelectedIndex, cboOrigineDatiTempInt.SelectedIndex)
            End If


            ''VERIFICA SUPERFICIALE
            nomeMese = XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|Mese_Critico")

            cCell = 0
            ' The iVTISup arrays are reallocated to twelve slots in both cases, so later code can
            ' index them by month.
            With iVTISup
                .Te = New Single(11) {}
                .pe = New Single(11) {}
                .dp = New Single(11) {}
                .pi = New Single(11) {}
                .Psattsi = New Single(11) {}
                .tsimin = New Single(11) {}
                .TI = New Single(11) {}
                .Frsi = New Single(11) {}
                .Tsi = New Single(11) {}
                ' A light structure stores one value per quantity instead of twelve; only slot 0 is
                ' filled and the grid shows one row.
                If chkStrutturaLeggera.IsChecked Then
                    cCell = 0
                    .Te(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Temperatura_Esterna")), "0.00")
                    .pe(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Pressione_Esterna")), "0")
                    .dp(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Delta_P")), "0")
                    .pi(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Pressione_Interna")), "0")
                    .Psattsi(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Pressione_Saturazione")), "0")
                    .tsimin(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|TsiMin")), "0.00")
                    .TI(0) = iVTI.TempAmbiente
                    .Frsi(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|fRsi")), "0.000")
                    .fRsiMax = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|fRsi_Max")), "0.000")
                    .fRsiL = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|fRsi")), "0.000")
                    .Tsi(0) = Format(LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Tsi")), "0.000")
                    .MeseCritico = 1


                Else

                    ' For a normal building, the external and internal temperatures and pressures
                    ' come from the Condizioni_Al_Contorno nodes. Only Delta_P,
                    ' Pressione_Saturazione, TsiMin, fRsi and Tsi come from Condensa_Superficiale,
                    ' mirroring what the save writes there. Every value is read by attribute
                    ' position.
                    For cMeseCritico = 0 To 11
                        cCell = 0
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Esterna")
                        If Not xn Is Nothing Then
                            .Te(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0.00")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Esterna")
                        If Not xn Is Nothing Then
                            .pe(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Delta_P")
                        If Not xn Is Nothing Then
                            .dp(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Interna")
                        If Not xn Is Nothing Then
                            .pi(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Pressione_Saturazione")
                        If Not xn Is Nothing Then
                            .Psattsi(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|TsiMin")
                        If Not xn Is Nothing Then
                            .tsimin(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0.00")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Interna")

                        If Not xn Is Nothing Then
                            .TI(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0.00")

                        End If

                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|fRsi")
                        If Not xn Is Nothing Then
                            .Frsi(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0.000")
                        End If
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Tsi")
                        If Not xn Is Nothing Then
                            .Tsi(cMeseCritico) = Format(LoadNum(xn.GetAttributeValue(cMeseCritico)), "0.00")
                        End If
                    Next
                    ' DaMeseANumero turns the stored month name back into a number; subtracting
                    ' one gives the zero-based MeseCritico that CaricaGridSuperficiale expects.
                    .MeseCritico = DaMeseANumero(nomeMese) - 1

                End If


            End With
            ' IsChecked.Value assumes a checked or unchecked box; on an indeterminate box, Value
            ' throws.
            CaricaGridSuperficiale(chkStrutturaLeggera.IsChecked.Value)


            strValore = XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica")

            ' The two stored factors are shown and then passed as text to EsitoSuperficiale. Its
            ' Double parameters convert that text under the Italian culture, and it sets
            ' VerificaCondSup and the icons.
            txtFattMax.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|fRsi_Max"))
            txtFattTemp.Text = LoadNum(XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Superficiale|Esito|fRsi"))

            EsitoSuperficiale(txtFattMax.Text, txtFattTemp.Text, chkStrutturaLeggera.IsChecked.Value, nomeMese)


            strValore = ""

            'VERIFICA INTERSTIZIALE

            xnVIgriInters = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale")

            strValore = ""
            ' The interstitial part is restored only when an Interfacce node exists; otherwise its
            ' grid, list and chart stay as they were reset.
            oInterfaceXML = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Interfacce")
            If Not oInterfaceXML Is Nothing Then
                nStrat = oInterfaceXML.NumChildren + 2

                ' The starting month comes from Mese_Partenza when a Mese_Critico node exists.
                ' Otherwise the interfaces are scanned in document order, each trying month
                ' numbers 7 to 12 and then 1 to 6. The first interface with any Condensa flag
                ' reading True decides, using its first such month. If the first interface has
                ' none and the second reads True first at month 11, the start is 11. With no flag
                ' anywhere it stays 0 and becomes 1 below.
                xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Mese_Critico")
                cMeseCritico = 0
                If Not xn Is Nothing Then
                    cMeseCritico = XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Mese_Partenza")
                Else
                    cMeseCritico = 0

                    oInterfaceXML = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Interfacce")
                    If Not oInterfaceXML Is Nothing Then
                        oInterfaceXML = XMLPointerToPath(oInterfaceXML, "Interfaccia")
                        Do Until oInterfaceXML Is Nothing
                            xnCondensa = XMLPointerToPath(oInterfaceXML, "Condensa")
                            cMese = 1
                            For cInterfaccia = 1 To 12
                                cMese = cInterfaccia
                                If cInterfaccia < 7 Then
                                    cMese = cMese + 6
                                Else
                                    cMese = cMese - 6
                                End If

                                If xnCondensa.GetAttrValue(mFunction.MeseDesc(cMese)) = True Then
                                    cMeseCritico = cMese
                                    Exit For
                                End If
                            Next
                            If cMeseCritico > 0 Then Exit Do
                            If oInterfaceXML.NextSibling Is Nothing Then Exit Do
                            oInterfaceXML = oInterfaceXML.NextSibling
                        Loop
                    End If
                End If
                ' Unlike the positional reads above, these oVTI arrays are read by month name with
                ' GetAttrValue; a missing node leaves zeros.
                With oVTI
                    .TI = New Single(11) {}
                    .Te = New Single(11) {}
                    .pi = New Single(11) {}
                    .pe = New Single(11) {}
                    If cMeseCritico = 0 Then cMeseCritico = 1
                    .mesePartenza = cMeseCritico
                    For cCell = 0 To 11

                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Interna")
                        If Not xn Is Nothing Then .TI(cCell) = Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0.00")
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Temperatura_Esterna")
                        If Not xn Is Nothing Then .Te(cCell) = Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0.00")
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Interna")
                        If Not xn Is Nothing Then .pi(cCell) = Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0")
                        xn = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condizioni_Al_Contorno|Pressione_Esterna")
                        If Not xn Is Nothing Then .pe(cCell) = Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0")

                    Next
                    cStrato = 0
                    oInterfaceXML = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Interfacce")
                    If Not oInterfaceXML Is Nothing Then
                        ' The array gets NumChildren + 2 slots. Slot 0 receives the code ---EST
                        ' and all-zero Gc and Ma. Each Interfaccia node then fills the next slot
                        ' with its code and twelve Gc and Ma values rounded to five decimals.
                        ReDim si(oInterfaceXML.NumChildren + 1)
                        xnInterfaccia = XMLPointerToPath(oInterfaceXML, "Interfaccia")

                        ReDim si(cStrato).GC(11)
                        ReDim si(cStrato).Ma(11)
                        si(cStrato).codice = "---EST"
                        For cCell = 0 To 11
                            si(cStrato).GC(cCell) = 0
                            si(cStrato).Ma(cCell) = 0

                        Next
                        Do Until xnInterfaccia Is Nothing

                            cStrato = cStrato + 1
                            ReDim si(cStrato).GC(11)
                            ReDim si(cStrato).Ma(11)
                            si(cStrato).codiceInterfaccia = XMLValueFromPath(xnInterfaccia, "Codice")
                            For cCell = 0 To 11
                                xnGc = XMLPointerToPath(xnInterfaccia, "Gc")
                                si(cStrato).GC(cCell) = Format(LoadNum(xnGc.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0.00000")
                                xnMa = XMLPointerToPath(xnInterfaccia, "Ma")
                                si(cStrato).Ma(cCell) = Format(LoadNum(xnMa.GetAttrValue(mFunction.MeseDesc(cCell + 1))), "0.00000")

                            Next

                            xnInterfaccia = xnInterfaccia.NextSibling
                        Loop

                    End If

                End With
                ' Passing NumChildren + 1 makes CaricaGridInterstiziale show slots 1 through
                ' NumChildren, which are exactly the interfaces read above.
                CaricaGridInterstiziale(oInterfaceXML.NumChildren + 1)

                panListaInterf.Children.Clear()

                ' Each stored Lista line becomes a text line in panListaInterf and an entry of
                ' arrLista, so a later save can write it again.
                oInterfaceXML = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Esito|Elenco_Interfacce|Lista")
                If Not oInterfaceXML Is Nothing Then
                    panListaInterf.Visibility = Windows.Visibility.Visible

                Else
                    panListaInterf.Visibility = Windows.Visibility.Collapsed


                End If
                cStrato = 0
                If Not oInterfaceXML Is Nothing Then
                    ReDim arrLista(XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Esito|Elenco_Interfacce").NumChildren)
                End If
                Do Until oInterfaceXML Is Nothing


                    Dim tbInterf As New TextBlock
                    tbInterf.TextWrapping = TextWrapping.Wrap
                    tbInterf.Margin = New Thickness(0, 3, 0, 3)
                    tbInterf.Inlines.Add(oInterfaceXML.Content)
                    arrLista(cStrato) = oInterfaceXML.Content
                    cStrato = cStrato + 1
                    panListaInterf.Children.Add(tbInterf)
                    oInterfaceXML = oInterfaceXML.NextSibling
                Loop
                ' RisultatoVerifica is rebuilt from the stored verdict, so that EsitoInterstiziale
                ' can set the icons and VerificaCondInt.
                If XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Esito|Verifica") <> "Positiva" Then
                    oVTI.RisultatoVerifica = 3

                Else
                    strPath = XMLValueFromPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Esito|Descrizione")
                    ' Only an exact match of one of the stored descriptions gives result 1; case is
                    ' ignored under Option Compare Text. Any other positive text gives 2, and
                    ' anything but 'Positiva' gives 3.
                    If strPath = "Non si verifica condensazione in nessuna interfaccia per nessun mese.<br>Il componente non è soggetto a fenomeni di condensa interstiziale." OrElse strPath = "Non si verifica condensazione in nessuna interfaccia per nessun mese. Il componente non è soggetto a fenomeni di condensa interstiziale." Then
                        oVTI.RisultatoVerifica = 1
                    Else

                        oVTI.RisultatoVerifica = 2
                    End If
                End If
                oInterfaceXML = XMLPointerToPath(xn2, "Verifica_Igrometrica|Condensa_Interstiziale|Esito|Elenco_Interfacce|Lista")

                ' EsitoInterstiziale clears panListaInterf and rewrites the text from oVTI. For
                ' results 1 and 2, the stored description is then put back. Grafico draws the
                ' selected month from xnVIgriInters.
                EsitoInterstiziale()
                If oVTI.RisultatoVerifica <> 3 Then txtVerificaInterst.Text = strPath
                Grafico()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the check as a new Verifica_Igrometrica child of xn2, in three parts: boundary
    ''' conditions, surface condensation, and interstitial condensation for types other than 1 when
    ''' layers were computed. Codes are combo index plus one, matching the minus one applied on
    ''' load. Monthly values come from the shared iVTI, iVTISup and oVTI, so a calculation or a load
    ''' must have filled them first.
    ''' </summary>
    Public Sub SalvaXmlVerificaIgrometrica(ByVal xn2 As Chilkat.Xml)
        Dim xn As Chilkat.Xml = xn2.NewChild("Verifica_Igrometrica", "")
        Dim xnIgro As Chilkat.Xml = xn.NewChild("Condizioni_Al_Contorno", "")
        Dim oValore As Chilkat.Xml
        Dim cMese As Integer
        Dim arrayMese As String()

        With xnIgro
            .NewChild("Struttura_Leggera", IIf(chkStrutturaLeggera.IsChecked, "True", "False"))
            Dim xnInterno As Chilkat.Xml = .NewChild("Interno", "")
            oValore = xnInterno.NewChild("Temperatura", "")
            Dim xnOrigDati As Chilkat.Xml = oValore.NewChild("Origine_Dei_Dati", "")
            xnOrigDati.NewChild("Codice", cboOrigineDatiTempInt.SelectedIndex + 1)
            xnOrigDati.NewChild("Descrizione", cboOrigineDatiTempInt.Text)

            oValore = xnInterno.NewChild("Pressione", "")
            xnOrigDati = oValore.NewChild("Origine_Dei_Dati", "")
            xnOrigDati.NewChild("Codice", cboOrigineDatiPressInt.SelectedIndex + 1)
            xnOrigDati.NewChild("Descrizione", cboOrigineDatiPressInt.Text)


            ' Only the inputs of the selected pressure method are written. Manual entry (index 4)
            ' adds nothing here, because the monthly values of every method are saved under
            ' Pressione_Interna below.
            Select Case cboOrigineDatiPressInt.SelectedIndex
                Case 0


                    xnOrigDati = oValore.NewChild("Classi_Umidita", "")
                    xnOrigDati.NewChild("Codice", cboClasseUm.SelectedIndex + 1)
                    xnOrigDati.NewChild("Descrizione", cboClasseUm.Text)

                Case 1
                    oValore.NewChild("Umidita_Relativa", ReplaceComma(txtUmRel.Text))

                Case 2
                    oValore.NewChild("Ricambio_Costante", ReplaceComma(txtRicambioCost.Text))
                    oValore.NewChild("Produzione_vapore_Interna", ReplaceComma(txtG.Text))
                    oValore.NewChild("Volume_Ambiente", ReplaceComma(txtV.Text))
                Case 3
                    oValore.NewChild("Ricambi_1", ReplaceComma(txtRic1.Text))
                    oValore.NewChild("Ricambi_2", ReplaceComma(txtRic2.Text))
                    oValore.NewChild("Produzione_vapore_Interna", ReplaceComma(txtG.Text))
                    oValore.NewChild("Volume_Ambiente", ReplaceComma(txtV.Text))

                Case 4

            End Select


            If chkStrutturaLeggera.IsChecked = Not True Then
                xnInterno.NewChild("Umidita_Critica", ReplaceComma(txtUmCritica.Text))

            End If

            Dim xnEsterno As Chilkat.Xml = .NewChild("Esterno", "")

            Dim xnVerso As Chilkat.Xml = xnEsterno.NewChild("Ambiente_confinante", "")
            xnVerso.NewChild("Codice", cboVerso.SelectedIndex + 1)
            xnVerso.NewChild("Descrizione", cboVerso.Text)

            If chkStrutturaLeggera.IsChecked Then
                xnEsterno.NewChild("Media_Temperature_Esterne_Minime_Annuali", ReplaceComma(txtMediatemp.Text))
            End If

            ' Monthly attributes are added in month order 1 to 12 and named by MeseDesc. The
            ' loader reads several of them back by position, so this order must be kept.
            oValore = .NewChild("Temperatura_Interna", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTI.TI(cMese)))

            Next

            oValore = .NewChild("Temperatura_Esterna", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTI.Te(cMese)))

            Next

            oValore = .NewChild("Pressione_Interna", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTI.pi(cMese)))
            Next

            oValore = .NewChild("Pressione_Esterna", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTI.pe(cMese)))

            Next

        End With
        ''VERIFICA SUPERFICIALE
        Dim xnSup As Chilkat.Xml = xn.NewChild("Condensa_Superficiale", "")
        ' A light structure stores single values from slot 0. A normal building stores only the
        ' surface-specific quantities per month, because its temperatures and pressures are
        ' already under Condizioni_Al_Contorno.
        If chkStrutturaLeggera.IsChecked Then
            xnSup.NewChild("Temperatura_Esterna", ReplaceComma(iVTISup.Te(0)))
            xnSup.NewChild("Pressione_Esterna", ReplaceComma(iVTISup.pe(0)))
            xnSup.NewChild("Delta_P", ReplaceComma(iVTISup.dp(0)))
            xnSup.NewChild("Pressione_Interna", ReplaceComma(iVTISup.pi(0)))
            xnSup.NewChild("Pressione_Saturazione", ReplaceComma(iVTISup.Psattsi(0)))
            xnSup.NewChild("TsiMin", ReplaceComma(iVTISup.tsimin(0)))
            xnSup.NewChild("Temperatura_Interna", ReplaceComma(iVTISup.TI(0)))
            xnSup.NewChild("fRsi", ReplaceComma(iVTISup.Frsi(0)))
            xnSup.NewChild("Tsi", ReplaceComma(iVTISup.Tsi(0)))
        Else

            oValore = xnSup.NewChild("Delta_P", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTISup.dp(cMese)))
            Next

            oValore = xnSup.NewChild("Pressione_Saturazione", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTISup.Psattsi(cMese)))
            Next

            oValore = xnSup.NewChild("TsiMin", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTISup.tsimin(cMese)))
            Next
            oValore = xnSup.NewChild("fRsi", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTISup.Frsi(cMese)))
            Next

            oValore = xnSup.NewChild("Tsi", "")
            For cMese = 0 To 11
                oValore.AddAttribute(mFunction.MeseDesc(cMese + 1), ReplaceComma(iVTISup.Tsi(cMese)))
            Next
        End If

        oValore = xnSup.NewChild("Esito", "")
        ' Mese_Critico is saved as the displayed text, which is " - " for a light structure.
        oValore.NewChild("Mese_Critico", txtMeseCritico.Text)
        oValore.NewChild("fRsi_Max", ReplaceComma(iVTISup.fRsiMax))
        oValore.NewChild("fRsi", ReplaceComma(iVTISup.fRsiL))
        oValore.NewChild("Descrizione", txtRisSuperfic.Text)
        Dim strVerificaSup As String

        If VerificaCondSup = True Then
            strVerificaSup = "Positiva"

        Else
            strVerificaSup = "Negativa"
        End If

        oValore.NewChild("Verifica", strVerificaSup)
        ' The interstitial section is skipped for component type 1 and when oVTI.nStrati is 0, so
        ' such a save has no Condensa_Interstiziale node.
        If tipoComponente <> 1 Then

            If Not oVTI.nStrati = 0 Then

                Dim arrTemp(oVTI.nStrati) As Single
                Dim arrPv(oVTI.nStrati) As Single
                Dim arrPs(oVTI.nStrati) As Single
                Dim arrGc(oVTI.nStrati) As String
                Dim arrMa(oVTI.nStrati) As String
                Dim arrCond(oVTI.nStrati) As String


                For i = 0 To 11

                    SPLITStr(oVTI.Temp(i), arrTemp, "|")
                    SPLITStr(oVTI.pv(i), arrPv, "|")
                    SPLITStr(oVTI.ps(i), arrPs, "|")
                    arrGc = Split(oVTI.GC(i), "|")
                    arrMa = Split(oVTI.Ma(i), "|")
                    arrCond = Split(oVTI.condensa(i), "|")

                Next

                ' xnVIgriInters is replaced by the new node, so caricadatigrafico reads from the
                ' tree just written.
                xnVIgriInters = xn.NewChild("Condensa_Interstiziale", "")

                ' Sections are written from the outside in: Esterno, Superficie_Esterna from slot
                ' 0, one Interfaccia per inner slot, Superficie_Interna from slot nStrati - 1, and
                ' Interno from slot nStrati. With nStrati 5, the interfaces are slots 1 to 3, the
                ' inner surface is slot 4 and the interior is slot 5.
                With xnVIgriInters
                    ''esterno

                    Dim xnS As Chilkat.Xml = .NewChild("Esterno", "")
                    Dim xnP As Chilkat.Xml = xnS.NewChild("Temperatura", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(iVTISup.Te(j), "0.00")))
                    Next
                    xnP = xnS.NewChild("Pressione_Vapore", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(iVTISup.pe(j), "0")))
                    Next
                    xnP = xnS.NewChild("Pressione_Saturazione", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).Psat(j), "0")))
                    Next

                    xnS = xnVIgriInters.NewChild("Superficie_Esterna", "")
                    xnP = xnS.NewChild("Temperatura", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).Temp(j), "0.00")))
                    Next

                    xnP = xnS.NewChild("Pressione_Vapore", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).pv(j), "0")))
                    Next
                    xnP = xnS.NewChild("Pressione_Saturazione", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).Psat(j), "0")))
                    Next
                    xnP = xnS.NewChild("Gc", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).GC(j), "0.00000")))
                    Next

                    xnP = xnS.NewChild("Condensa", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), IIf(si(0).bCondensazione(j), "True", "False"))
                    Next
                    xnP = xnS.NewChild("Ma", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(0).Ma(j), "0.00000")))
                    Next


                    arrayMese = Split(oVTI.SituazioneCondensa, vbNewLine)

                    xnP = .NewChild("Interfacce", "")

                    For Strato = 1 To oVTI.nStrati - 2

                        With xnP.NewChild("Interfaccia", "")

                            ' Each interface code is built from the codes of the two adjacent
                            ' slots, so A and B give (A - B). It is also stored back into
                            ' codiceInterfaccia.
                            si(Strato).codiceInterfaccia = "(" & si(Strato).codice & " - " & si(Strato + 1).codice & ")"
                            .NewChild("Codice", si(Strato).codiceInterfaccia)
                            xnS = .NewChild("Temperatura", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(Strato).Temp(j), "0.00")))
                            Next
                            xnS = .NewChild("Pressione_Vapore", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(Strato).pv(j), "0")))
                            Next
                            xnS = .NewChild("Pressione_Saturazione", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(Strato).Psat(j), "0")))
                            Next
                            xnS = .NewChild("Gc", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(Strato).GC(j), "0.00000")))
                            Next

                            xnS = .NewChild("Condensa", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), IIf(si(Strato).bCondensazione(j), "True", "False"))
                            Next
                            xnS = .NewChild("Ma", "")
                            For j = 0 To 11

                                xnS.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(Strato).Ma(j), "0.00000")))
                            Next

                        End With

                    Next


                    xnS = xnVIgriInters.NewChild("Superficie_Interna", "")
                    xnP = xnS.NewChild("Temperatura", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati - 1).Temp(j), "0.00")))
                    Next

                    xnP = xnS.NewChild("Pressione_Vapore", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati - 1).pv(j), "0")))
                    Next
                    xnP = xnS.NewChild("Pressione_Saturazione", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati - 1).Psat(j), "0")))
                    Next
                    xnP = xnS.NewChild("Gc", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati - 1).GC(j), "0.00000")))
                    Next

                    xnP = xnS.NewChild("Condensa", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), IIf(si(oVTI.nStrati - 1).bCondensazione(j), "True", "False"))
                    Next
                    xnP = xnS.NewChild("Ma", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati - 1).Ma(j), "0.00000")))
                    Next


                    xnS = xnVIgriInters.NewChild("Interno", "")
                    xnP = xnS.NewChild("Temperatura", "")

                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati).Temp(j), "0.00")))
                    Next

                    xnP = xnS.NewChild("Pressione_Vapore", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati).pv(j), "0")))
                    Next
                    xnP = xnS.NewChild("Pressione_Saturazione", "")
                    For j = 0 To 11

                        xnP.AddAttribute(MeseDesc(j + 1), ReplaceComma(Format(si(oVTI.nStrati).Psat(j), "0")))
                    Next

                    ' Elenco_Interfacce is written only when panListaInterf has lines. The entries
                    ' come from arrLista, whose upper bound sets how many Lista nodes are written.
                    xnS = .NewChild("Esito", "")
                    xnS.NewChild("Descrizione", txtVerificaInterst.Text)
                    If panListaInterf.Children.Count > 0 Then
                        xnP = xnS.NewChild("Elenco_Interfacce", "")
                        For j = 0 To UBound(arrLista)
                            xnP.NewChild("Lista", arrLista(j))
                        Next

                    End If
                    xnS.NewChild("Verifica", IIf(VerificaCondInt = True, "Positiva", "Negativa"))
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns oVTI.RisultatoVerifica into the interstitial verdict: 1 and 2 are positive and 3 is
    ''' negative. Any other value falls through to negative with empty text. For 2 and 3, the
    ''' interface list is rebuilt from oVTI.SituazioneCondensa and also kept in arrLista for saving.
    ''' </summary>
    Public Sub EsitoInterstiziale()
        Dim testoInterEsito As String
        Dim esitoCondensa As String
        Dim arrayInterfacce As Object
        Dim valoreInterfaccia As Object

        panListaInterf.Children.Clear()
        panListaInterf.Visibility = Windows.Visibility.Collapsed
        Select Case oVTI.RisultatoVerifica
            Case 1
                esitoCondensa = "Positiva"
                testoInterEsito = "Non si verifica condensazione in nessuna interfaccia per nessun mese. Il componente non è soggetto a fenomeni di condensa interstiziale."


            Case 2
                esitoCondensa = "Positiva"
                testoInterEsito = "La condensazione avviene in una o più interfacce ma, per ogni interfaccia coinvolta, si prevede che tutta l'acqua condensata evapori nei mesi estivi." & "<br>Massima quantità di condensazione che si verifica in ogni interfaccia (" & MeseDesc(oVTI.MeseCondensaMax) & "):"

                testoInterEsito = "La condensazione avviene in una o più interfacce ma, per ogni interfaccia coinvolta, si prevede che tutta l'acqua condensata evapori nei mesi estivi."
                ' The final text joins the two sentences with a space and names month
                ' oVTI.MeseCondensaMax.
                testoInterEsito = testoInterEsito & " Massima quantità di condensazione che si verifica in ogni interfaccia (" & MeseDesc(oVTI.MeseCondensaMax) & "):"

                If Not oVTI.SituazioneCondensa = "" Then
                    panListaInterf.Children.Clear()
                    panListaInterf.Visibility = Windows.Visibility.Collapsed

                    ' SituazioneCondensa holds one line per interface, separated by vbNewLine,
                    ' with number, code and amount separated by tabs. The loop stops one piece
                    ' short, skipping the empty text after a trailing newline. Two lines "1, AB,
                    ' 0,012" and "2, BC, 0,004", each ending in a newline, give two entries, the
                    ' first being "Interfaccia 1 (AB): 0,012 kg/m²".
                    arrayInterfacce = Split(oVTI.SituazioneCondensa, vbNewLine)
                    ReDim arrLista(UBound(arrayInterfacce) - 1)
                    For cInterf = LBound(arrayInterfacce) To UBound(arrayInterfacce) - 1
                        panListaInterf.Visibility = Windows.Visibility.Visible

                        Dim tbInterf As New TextBlock
                        tbInterf.TextWrapping = TextWrapping.Wrap
                        tbInterf.Margin = New Thickness(0, 3, 0, 3)
                        valoreInterfaccia = Split(arrayInterfacce(cInterf), vbTab)

                        arrLista(cInterf) = "Interfaccia " & valoreInterfaccia(0) & " (" & valoreInterfaccia(1) & "): " & valoreInterfaccia(2) & " kg/m²"

                        tbInterf.Inlines.Add(arrLista(cInterf))
                        panListaInterf.Children.Add(tbInterf)
                    Next
                End If
            Case 3
                esitoCondensa = "Negativa"
                testoInterEsito = "La condensazione avviene in una o più interfacce e non evapora completamente nei mesi estivi."
                panListaInterf.Visibility = Windows.Visibility.Collapsed

                ' Unlike result 2, there is no empty-text test here. An empty SituazioneCondensa
                ' splits into one empty piece, arrLista becomes an empty array and no line is
                ' added.
                arrayInterfacce = Split(oVTI.SituazioneCondensa, vbNewLine)
                ReDim arrLista(UBound(arrayInterfacce) - 1)
                For cInterf = LBound(arrayInterfacce) To UBound(arrayInterfacce) - 1
                    panListaInterf.Visibility = Windows.Visibility.Visible

                    Dim tbInterf As New TextBlock
                    tbInterf.TextWrapping = TextWrapping.Wrap
                    tbInterf.Margin = New Thickness(0, 3, 0, 3)
                    valoreInterfaccia = Split(arrayInterfacce(cInterf), vbTab)
                    arrLista(cInterf) = "Interfaccia " & valoreInterfaccia(0) & " (" & valoreInterfaccia(1) & "): " & valoreInterfaccia(2) & " kg/m²"

                    tbInterf.Inlines.Add(arrLista(cInterf))
                    panListaInterf.Children.Add(tbInterf)
                Next


        End Select
        ' The ellipse is hidden and then shown in both branches, so it always ends visible; the
        ' icons carry the verdict.
        EllInterst.Visibility = Windows.Visibility.Hidden
        If esitoCondensa = "Positiva" Then
            VerificaCondInt = True
            EllInterst.Visibility = Windows.Visibility.Visible

            icoInterstGreen.Visibility = Windows.Visibility.Visible
            icoInterstRed.Visibility = Windows.Visibility.Hidden
        Else

            VerificaCondInt = False
            EllInterst.Visibility = Windows.Visibility.Visible

            icoInterstGreen.Visibility = Windows.Visibility.Hidden
            icoInterstRed.Visibility = Windows.Visibility.Visible
        End If

        txtVerificaInterst.Text = testoInterEsito

    End Sub
    ''' <summary>
    ''' Compares the two surface factors. The component is free of surface condensation only when
    ''' FattTemp is strictly greater than FattMax: 0,902 against 0,927 is positive, and equal values
    ''' count as condensation. VerificaCondSup, the texts and the icons follow from this. A light
    ''' structure shows " - " instead of a critical month.
    ''' </summary>
    Public Sub EsitoSuperficiale(ByVal FattMax As Double, ByVal FattTemp As Double, ByVal struLeggera As Boolean, mese As String)
        Dim testoMeseCrit As String
        Dim esitoCondensa As String

        If struLeggera = True Then
            testoMeseCrit = " - "
        Else
            testoMeseCrit = mese
        End If

        txtMeseCritico.Text = testoMeseCrit

        txtFattMax.Text = FattMax.ToString("N03")
        txtFattTemp.Text = FattTemp.ToString("N03")


        If FattTemp > FattMax Then
            txtRisSuperfic.Text = "Il componente non è soggetto a fenomeni di condensa superficiale. "

            txtconfronto.Text = txtFattMax.Text & " è minore di " & txtFattTemp.Text

            esitoCondensa = "Positiva"
            VerificaCondSup = True

        Else
            txtRisSuperfic.Text = "Il componente è soggetto a fenomeni di condensa superficiale. "

            txtconfronto.Text = txtFattMax.Text & " è maggiore di " & txtFattTemp.Text

            VerificaCondSup = False
        End If
        EllCondSup.Visibility = Windows.Visibility.Hidden

        If esitoCondensa = "Positiva" Then
            EllCondSup.Visibility = Windows.Visibility.Visible
            icoSupGreen.Visibility = Windows.Visibility.Visible

            icoRisSuperficRed.Visibility = Windows.Visibility.Hidden
        Else
            EllCondSup.Visibility = Windows.Visibility.Visible
            icoSupGreen.Visibility = Windows.Visibility.Hidden

            icoRisSuperficRed.Visibility = Windows.Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' Collects one month's chart data from the stored XML, not from the calculation structures.
    ''' Thicknesses and Sd come from the Layers list two levels above xnVIgriInters, are added onto
    ''' spesstot and sdtot (so callers start them at zero) and are joined in reverse document order.
    ''' Temperatures and saturation pressures run Superficie_Esterna, each Interfaccia,
    ''' Superficie_Interna, Interno; vapour pressures omit Interno, so strpv has one value fewer.
    ''' </summary>
    Public Sub caricadatigrafico(ByVal mese As Integer, ByRef strtemp As String, ByRef strpv As String, ByRef strps As String, ByRef strspess As String, ByRef strsd As String, ByRef spesstot As Double, ByRef sdtot As Double)
        Dim xnStrati As Chilkat.Xml
        Dim cStrato As Integer
        Dim cLayers As Integer
        Dim spess As New List(Of Double)
        Dim sd As New List(Of Double)
        Dim xnStr As Chilkat.Xml
        strspess = ""
        strsd = ""
        ' With xnVIgriInters Nothing, only strspess and strsd are changed (to empty); every other
        ' output keeps the caller's value.
        If Not xnVIgriInters Is Nothing Then
            Dim xn = xnVIgriInters.GetParent.GetParent
            Dim xnLayers As Chilkat.Xml = XMLPointerToPath(xn, "Layers")
            If Not xnLayers Is Nothing Then cLayers = xnLayers.NumChildren

            cStrato = 0
            xnStr = XMLPointerToPath(xn, "Layers|Layer")
            Do Until xnStr Is Nothing


                spess.Add(LoadNum(XMLValueFromPath(xnStr, "Spessore")))
                sd.Add(LoadNum(XMLValueFromPath(xnStr, "Sd")))
                spesstot = spesstot + spess(cStrato)
                sdtot = sdtot + sd(cStrato)
                cStrato = cStrato + 1
                If xnStr.NextSibling Is Nothing Then Exit Do
                xnStr = xnStr.NextSibling
            Loop
            ' The join is reversed: thicknesses 0,02, 0,30 and 0,01 in document order give
            ' 0,01|0,3|0,02 under the Italian culture, and the trailing pipe is cut below. With no
            ' Layer nodes the string stays empty, so Left is asked for length -1 and raises an
            ' ArgumentException.
            For cStrato = spess.Count To 1 Step -1
                strspess = strspess & spess(cStrato - 1) & "|"

            Next
            For cStrato = spess.Count To 1 Step -1
                strsd = strsd & sd(cStrato - 1) & "|"

            Next


            strspess = Left(strspess, Len(strspess) - 1)
            strsd = Left(strsd, Len(strsd) - 1)
            ''pressioni
            strpv = ""
            strps = ""
            strtemp = ""

            cStrato = 1
            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Esterna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Pressione_Saturazione")
                ' Values are rounded for display: pressures to whole numbers, temperatures to two
                ' decimals.
                strps = strps & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"

            End If
            cStrato = 0
            xnStrati = XMLPointerToPath(xnVIgriInters, "Interfacce")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Interfaccia")
                Do Until xnStr Is Nothing
                    xn = XMLPointerToPath(xnStr, "Pressione_Saturazione")
                    strps = strps & Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"
                    If xnStr.NextSibling Is Nothing Then Exit Do
                    xnStr = xnStr.NextSibling
                Loop
            End If

            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Interna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Pressione_Saturazione")
                strps = strps & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"

            End If


            xnStrati = XMLPointerToPath(xnVIgriInters, "Interno")
            If Not xnStrati Is Nothing Then
                xnStr = XMLPointerToPath(xnStrati, "Pressione_Saturazione")
                strps = strps & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"
            End If

            cStrato = 1
            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Esterna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Pressione_Vapore")
                strpv = strpv & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"

            End If
            cStrato = 0

            xnStrati = XMLPointerToPath(xnVIgriInters, "Interfacce")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Interfaccia")
                Do Until xnStr Is Nothing
                    xn = XMLPointerToPath(xnStr, "Pressione_Vapore")
                    strpv = strpv & Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"
                    If xnStr.NextSibling Is Nothing Then Exit Do
                    xnStr = xnStr.NextSibling
                Loop
            End If

            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Interna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Pressione_Vapore")
                strpv = strpv & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0") & "|"

            End If


            cStrato = 1
            strtemp = ""

            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Esterna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Temperatura")
                strtemp = strtemp & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0.00") & "|"

            End If
            cStrato = 0

            xnStrati = XMLPointerToPath(xnVIgriInters, "Interfacce")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Interfaccia")
                Do Until xnStr Is Nothing
                    xn = XMLPointerToPath(xnStr, "Temperatura")
                    strtemp = strtemp & Format(LoadNum(xn.GetAttrValue(mFunction.MeseDesc(mese))), "0.00") & "|"
                    If xnStr.NextSibling Is Nothing Then Exit Do
                    xnStr = xnStr.NextSibling
                Loop
            End If

            xnStrati = XMLPointerToPath(xnVIgriInters, "Superficie_Interna")
            If Not xnStrati Is Nothing Then

                xnStr = XMLPointerToPath(xnStrati, "Temperatura")
                strtemp = strtemp & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0.00") & "|"

            End If


            xnStrati = XMLPointerToPath(xnVIgriInters, "Interno")
            If Not xnStrati Is Nothing Then
                xnStr = XMLPointerToPath(xnStrati, "Temperatura")
                strtemp = strtemp & Format(LoadNum(xnStr.GetAttrValue(mFunction.MeseDesc(mese))), "0.00") & "|"

            End If

            ' Each series ends with a pipe, removed here. An empty series makes Left fail in the
            ' same way as above.
            strps = Left(strps, Len(strps) - 1)
            strpv = Left(strpv, Len(strpv) - 1)
            strtemp = Left(strtemp, Len(strtemp) - 1)

        End If
    End Sub
#End Region



    ''' <summary>
    ''' Both checkbox states rebuild the layout. The indeterminate state raises neither of these
    ''' events.
    ''' </summary>
    Private Sub chkStrutturaLeggera_Checked(sender As Object, e As RoutedEventArgs) Handles chkStrutturaLeggera.Checked
        LayoutVerificaIgrometrica()
    End Sub
    Private Sub chkStrutturaLeggera_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkStrutturaLeggera.Unchecked
        LayoutVerificaIgrometrica()
    End Sub
    ''' <summary>
    ''' Runs the full calculation. It recomputes the boundary rows and copies the inputs and the
    ''' twelve rows into the shared iVTI. It then runs the surface check through v and shows the
    ''' result. When x is supplied, it also runs the interstitial check and refreshes that grid, the
    ''' verdict and the chart data. It returns True whenever climatic parameters are loaded and x is
    ''' not Nothing, even if the interstitial step returns False. On every other path it ends
    ''' without Return and yields Nothing.
    ''' </summary>
    Public Function CalcolaVerificaTermoigrometrica(ByVal tcomponente As Integer, ByVal resS As Single, ByVal x As Collection)

        Dim resSTMP As Single
        Dim nStrati As Integer
        Dim xnTemp As Chilkat.Xml
        Dim sData As String
        Dim v As New UNI13788()

        InizializzaVariabiliIgro()

        resSTMP = resS


        If Not xmlParametriClimatici Is Nothing AndAlso xmlParametriClimatici.NumChildren Then

            CalcoloCondizioniContorno()

            iVTI.blnStrutturaLeggera = IIf(chkStrutturaLeggera.IsChecked = True, True, False)

            iVTI.MeseAccensione = 0
            iVTI.MeseSpegnimento = 0
            ' The heating start and end are attributes of Durata_DPR412; the two characters after
            ' the first slash give the month, so 15/10 yields 10. Without a slash, InStr returns 0
            ' and the first two characters are taken. Both months stay 0 when the node is missing.
            xnTemp = XMLPointerToPath(xmlParametriClimatici, "Durata_DPR412")
            If Not xnTemp Is Nothing Then
                sData = xnTemp.GetAttrValue("accensione")

                iVTI.MeseAccensione = Mid(sData, InStr(1, sData, "/", CompareMethod.Text) + 1, 2)
                sData = xnTemp.GetAttrValue("spegnimento")
                iVTI.MeseSpegnimento = Mid(sData, InStr(1, sData, "/", CompareMethod.Text) + 1, 2)

            End If


            iVTI.tipoCalcoloUmiditaInterna = cboOrigineDatiPressInt.SelectedIndex + 1
            iVTI.AmbienteConfinante = cboVerso.SelectedIndex + 1
            iVTI.ClasseUmidita = cboClasseUm.SelectedIndex + 1
            iVTI.UmiditaRelativa = LoadNum(txtUmRel.Text) / 100
            iVTI.RicambioCostante = LoadNum(txtRicambioCost.Text)
            iVTI.RicambioVariabileP1 = LoadNum(txtRic1.Text)
            iVTI.RicambioVariabileP2 = LoadNum(txtRic2.Text)
            iVTI.ProduzioneVapore = LoadNum(txtG.Text)
            iVTI.VolumeAmbiente = LoadNum(txtV.Text)
            ' The ambient temperature is set to 20 only for temperature origin 0; otherwise the
            ' previous value is kept.
            If cboOrigineDatiTempInt.SelectedIndex = 0 Then iVTI.TempAmbiente = 20
            iVTI.UmiditaMax = LoadNum(txtUmCritica.Text)
            iVTI.MediaTEstMin = LoadNum(txtMediatemp.Text)

            Dim c As Integer

            With iVTI

                .TI = New Single(11) {}
                .Te = New Single(11) {}
                .pi = New Single(11) {}
                .pe = New Single(11) {}
                ' The rows are copied after CalcoloCondizioniContorno has refreshed them, so both
                ' typed and computed values reach the calculation.
                For c = 0 To 11
                    .TI(c) = condContorno(c).Ti
                    .Te(c) = condContorno(c).Te
                    .pi(c) = condContorno(c).Pi
                    .pe(c) = condContorno(c).Pe
                Next

            End With
            ' When resS is nonzero, fRsiL is 1 minus 0.13 divided by (0.04 + resS + 0.13) for type
            ' 1, and the same with 0.25 in place of 0.13 otherwise. For resS 2.0 this gives 1 -
            ' 0.13/2.17 = 0.940 for type 1 and 1 - 0.25/2.29 = 0.891 otherwise. A zero resS leaves
            ' fRsiL unchanged.
            If tipoComponente = 1 Then
                If resSTMP <> 0 Then iVTISup.fRsiL = 1 - ((1 / (0.04 + resSTMP + 0.13)) * 0.13)
            Else
                If resSTMP <> 0 Then iVTISup.fRsiL = 1 - ((1 / (0.04 + resSTMP + 0.25)) * 0.25)

            End If
            ' The light-structure flag picks which surface routine of v receives iVTI and iVTISup.
            ' The grid and verdict are then built from iVTISup, with MeseCritico + 1 as the month
            ' number.
            If iVTI.blnStrutturaLeggera Then
                v.fRsiStruttureLeggere(iVTI, iVTISup)

            Else
                v.fRsiStrutture(iVTI, iVTISup)


            End If
            CaricaGridSuperficiale(iVTI.blnStrutturaLeggera)
            EsitoSuperficiale(iVTISup.fRsiMax, iVTISup.fRsiL, iVTI.blnStrutturaLeggera, mFunction.MeseDesc(iVTISup.MeseCritico + 1))
            If Not x Is Nothing Then
                ' nStrati is x.Count - 1, so CaricaGridInterstiziale receives x.Count and shows
                ' interfaces 1 to x.Count - 1. A mesePartenza of 0 becomes 1, because the grid
                ' treats it as a one-based month.
                nStrati = CInt(x.Count) - 1
                If v.Interstiziale(iVTI, x, oVTI) = True Then
                    If oVTI.mesePartenza = 0 Then oVTI.mesePartenza = 1
                    CaricaGridInterstiziale(nStrati + 1)
                    EsitoInterstiziale()
                    Dim strtemp, strpv, strps, strspess, strsd As String
                    Dim spesstot, sdtot As Double

                    ' Errors while loading chart data are caught and shown, so a failing chart
                    ' does not prevent the function from returning True.
                    Try
                        inizializzaGrafico(0)

                        Call caricadatigrafico(0, strtemp, strpv, strps, strspess, strsd, spesstot, sdtot)
                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try


                End If
                Return True
            End If

        End If
    End Function

End Class
