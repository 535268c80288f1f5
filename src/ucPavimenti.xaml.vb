' Drives an editor for one floor component: it loads a component's XML node into the form,
' validates the inputs, runs the floor calculation and writes the node back into the project's
' "Pavimenti" section. The chosen floor type (combo index 0–3) controls almost everything: the
' image, whether row 2 of grdDimensioni is visible, which result rows exist in lstResult and which
' Output children are read and written. The calculation runs through Applica (validate, build the
' input, delegate to ucDatiPav, calculate, fill the list), and Salva runs Applica before
' SalvaPavimento. LeggiPavimento, Salvaxml, ScriviRisultati and LeggiTrasmittanzaPavimenti all
' address lstResult by fixed positions, so they depend on the row order that SistemaRisultati
' builds. Option Compare Text makes every string comparison here case-insensitive, including
' "True", "Positiva" and "Pavimento".
Option Compare Text

Imports System.Threading
Imports System.Globalization
Imports System.Xml
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucPavimenti
    ''' <summary>
    ''' Identifies which "Struttura" node SalvaPavimento overwrites. LeggiPavimento fills it from
    ''' the loaded node's "guid" attribute, and Salvaxml writes it back.
    ''' </summary>
    Public GuidPavimento As String


    ''' <summary>
    ''' Raised by SalvaPavimento after a successful save, carrying the project node that was just
    ''' written.
    ''' </summary>
    Public Event AggiornaPavimento(ByVal xn As Chilkat.Xml)

    ''' <summary>
    ''' Result rows shown in grdResult. SistemaRisultati replaces the whole collection whenever the
    ''' type changes. It holds 10 rows for type 0, 12 for types 1 and 2, 14 for type 3, and 8 with
    ''' no type selected.
    ''' </summary>
    Private lstResult As New ObservableCollection(Of RisultatoComponente)
    Private focusChanged As Boolean
    Private textValue As String

    ''' <summary>
    ''' Also subscribes this control to the verification control's request for the current
    ''' transmittance, which is answered by LeggiTrasmittanzaPavimenti.
    ''' </summary>
    Private Sub ucPavimenti_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Forces Italian culture on the UI thread, so CStr, ToString and number parsing on this
        ' thread use a comma as the decimal separator.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("it-IT")
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture
        ' WPF bindings convert values with the element's Language, so the result grid also shows
        ' numbers in Italian format.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' Inizializza runs before tpComponente is assigned at the end of this handler.
        ucVerifichePavimenti.Inizializza("Pavimenti")
        AddHandler ucVerifichePavimenti.LeggiTrasmittanza, AddressOf LeggiTrasmittanzaPavimenti
        ' When regularPROVersion is False, the verification panel is hidden entirely.
        If common.regularPROVersion = False Then

            Me.ucVerifichePavimenti.Visibility = Windows.Visibility.Collapsed
        End If


        ' The dynamic tab is hidden by default and shown only when gCalcoloDinamico is True.
        tabDinamico.Visibility = Windows.Visibility.Collapsed
        If gCalcoloDinamico = True Then
            tabDinamico.Visibility = Windows.Visibility.Visible

        End If

        ucVerifichePavimenti.tpComponente = "Pavimento"


    End Sub

    ''' <summary>
    ''' Setting SelectedIndex from code, as LeggiPavimento does, also runs this handler, so the
    ''' image, the row layout and ucDatiPav stay in step with loaded data.
    ''' </summary>
    Private Sub cboTipoPavimento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoPavimento.SelectionChanged
        SistemaVideata()
        Dim nmfile As String
        ' Clearing the combo items in AzzeraVideata leaves SelectedIndex at -1, which skips this
        ' block and keeps the current image.
        If cboTipoPavimento.SelectedIndex <> -1 Then
            Select Case cboTipoPavimento.SelectedIndex
                Case 0
                    nmfile = PercorsoImmagini & "\Pavimenti\pavTerr.gif"
                Case 1
                    nmfile = PercorsoImmagini & "\Pavimenti\PavAerato.gif"
                Case 2
                    nmfile = PercorsoImmagini & "\Pavimenti\pavInterr.gif"
                Case 3
                    nmfile = PercorsoImmagini & "\Pavimenti\pavInterrNR.gif"
            End Select

            ' The path is absolute, built from PercorsoImmagini, so the image loads from the file
            ' system rather than from a resource.
            imgPav.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(nmfile, UriKind.Absolute))
            ' Passes the zero-based type index on to the dependent data control.
            ucDatiPav.AggiornaTipoPavimento(cboTipoPavimento.SelectedIndex)
        End If

    End Sub

    ''' <summary>
    ''' Every keystroke is forwarded as raw text. Clearing the box in AzzeraVideata also sends an
    ''' empty string.
    ''' </summary>
    Private Sub txtAreaPav_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAreaPav.TextChanged
        ucDatiPav.AggiornaArea(txtAreaPav.Text)
    End Sub

    Private Sub txtPerimetroPav_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPerimetroPav.TextChanged
        ucDatiPav.AggiornaPerimetro(txtPerimetroPav.Text)
    End Sub

    ''' <summary>
    ''' Fixes the first header row at 30 units high once the grid is loaded.
    ''' </summary>
    Private Sub grdResult_Loaded(sender As Object, e As RoutedEventArgs) Handles grdResult.Loaded
        grdResult.ColumnHeaders.Rows(0).Height = 30
    End Sub
    ''' <summary>
    ''' Filter for PreviewTextInput. Digits pass and other characters are blocked, except "." and
    ''' ",". Those two are entered as separatoreDecimale at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' Char.IsNumber tests only the first character of the composed text and accepts any
        ' Unicode numeric character, not just 0–9.
        If Char.IsNumber(e.Text, 0) Then

            e.Handled = False


        ElseIf ((e.Text = "." Or e.Text = ",")) Then
            ' The sender must be a TextBox. Any other control fails the DirectCast.
            Dim txt As TextBox = DirectCast(sender, TextBox)

            ' Assigning SelectedText replaces whatever text is selected, or inserts at the caret
            ' when nothing is selected.
            txt.SelectedText = separatoreDecimale
            ' Moves the caret past the inserted separator. For example, with the caret at 3 and
            ' nothing selected, the separator is inserted at 3 and the caret lands on 4.
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True

        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selecting everything on focus lets the user overwrite the code by typing.
    ''' </summary>
    Private Sub txtid_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtid.GotFocus
        Me.txtid.SelectAll()
    End Sub

    ''' <summary>
    ''' The component code is stored in upper case. For example, "p01a" becomes "P01A" when focus
    ''' leaves the box.
    ''' </summary>
    Private Sub txtid_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtid.LostFocus
        Me.txtid.Text = UCase(Me.txtid.Text)
    End Sub


    ''' <summary>
    ''' T is set to the "ResU" row for the selected type. Its position follows from
    ''' SistemaRisultati: 5 shared rows, plus 2 type-specific rows for type 0 (index 7), 4 for types
    ''' 1 and 2 (index 9), or 6 for type 3 (index 11).
    ''' </summary>
    Public Sub LeggiTrasmittanzaPavimenti(ByRef T As Double)
        Dim Ind As Integer = cboTipoPavimento.SelectedIndex
        ' With an empty list, or with no type selected (Case Else), T keeps whatever value the
        ' caller passed in.
        If lstResult.Count = 0 Then Exit Sub
        Select Case Ind
            Case 0
                T = lstResult(7).Valore
            Case 1
                T = lstResult(9).Valore
            Case 2
                T = lstResult(9).Valore
            Case 3
                T = lstResult(11).Valore
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Row 2 of grdDimensioni is collapsed to zero height for types 0–2 and sized to its content
    ''' only for type 3. With no selection, the layout is left unchanged.
    ''' </summary>
    Public Sub SistemaVideata()
        Select Case Me.cboTipoPavimento.SelectedIndex
            Case 0
                grdDimensioni.RowDefinitions(2).Height = New GridLength(0)
            Case 1
                grdDimensioni.RowDefinitions(2).Height = New GridLength(0)
            Case 2
                grdDimensioni.RowDefinitions(2).Height = New GridLength(0)
            Case 3
                grdDimensioni.RowDefinitions(2).Height = GridLength.Auto
            Case Else
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' The order of steps matters here: reset, identify, select the type (which rebuilds the image
    ''' and layout), enter the dimensions, rebuild the result rows for that type, fill them, then
    ''' restore the verification state and pass the data node to ucDatiPav.
    ''' </summary>
    Public Sub LeggiPavimento(ByVal xno As Chilkat.Xml)
        Dim xnDati As Chilkat.Xml

        ' Reloads the combo items, which clears the selection, so stale type-specific state from
        ' the previous component does not remain.
        AzzeraVideata()


        'Attributi

        txtid.Text = xno.GetAttrValue("id")
        txtdescr.Text = XMLValueFromPath(xno, "Descrizione")
        txtprovenienza.Text = XMLValueFromPath(xno, "Descrizione1")
        ' Keeps the guid so a later save overwrites this same node instead of adding a new one.
        GuidPavimento = xno.GetAttrValue("guid")

        xnDati = XMLPointerToPath(xno, "Dati_Componente")
        ' Without "Dati_Componente", the form stays reset, showing only the id and descriptions.
        If xnDati Is Nothing Then Exit Sub

        Dim vInd As Integer
        ' The stored code is one-based and the combo index is zero-based. For example, Codice "4"
        ' gives index 3, the unheated basement case.
        cboTipoPavimento.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xnDati, "Tipo_Pavimento|Codice")) - 1)

        ' Captured after the assignment so the Select below uses the index the combo actually
        ' accepted.
        vInd = cboTipoPavimento.SelectedIndex

        ' Assigning the text fires TextChanged, which forwards the value to ucDatiPav.
        txtAreaPav.Text = CStr(LoadNum(xnDati.GetChildContent("Area")))
        txtPerimetroPav.Text = LoadNum(xnDati.GetChildContent("Perimetro"))
        ' Must run before the fill below, because the rows are indexed by position and their
        ' number depends on the type just selected.
        SistemaRisultati()

        ' Each case reads the same Output children that Salvaxml writes for that type, slot for
        ' slot, so a saved node round-trips into the same rows.
        Select Case vInd
            Case 0
                lstResult(0).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Area")))
                lstResult(1).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Perimetro")))
                lstResult(2).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dimensione_Caratteristica")))
                lstResult(3).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Superficie_Disperdente")))
                lstResult(4).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Capacita_Termica_Specifica")))
                lstResult(5).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dt")))
                lstResult(6).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica_Per_Isolamento_Di_Bordo")))
                lstResult(7).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica")))
                lstResult(8).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica_Per_Giunto_Muro_Pavimento")))
                lstResult(9).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Hg")))


            ' Type 1 reads Uf, Ug and Ux into slots 6–8, with the overall transmittance at 9,
            ' matching the 12-row layout.
            Case 1
                lstResult(0).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Area")))
                lstResult(1).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Perimetro")))
                lstResult(2).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dimensione_Caratteristica")))
                lstResult(3).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Superficie_Disperdente")))
                lstResult(4).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Capacita_Termica_Specifica")))
                lstResult(5).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dt")))
                lstResult(6).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Uf")))
                lstResult(7).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Ug")))
                lstResult(8).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Ux")))
                lstResult(9).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica")))
                lstResult(10).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica_Per_Giunto_Muro_Pavimento")))
                lstResult(11).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Hg")))

            ' Type 2 stores its two U values under the names Uf/Uw, and they go into slots 7 and
            ' 8, the rows SistemaRisultati labels Ubf and Ubw.
            Case 2
                lstResult(0).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Area")))
                lstResult(1).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Perimetro")))
                lstResult(2).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dimensione_Caratteristica")))
                lstResult(3).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Superficie_Disperdente")))
                lstResult(4).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Capacita_Termica_Specifica")))
                lstResult(5).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dt")))
                lstResult(6).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dw")))
                lstResult(7).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Uf")))
                lstResult(8).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Uw")))
                lstResult(9).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica")))
                lstResult(10).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica_Per_Giunto_Muro_Pavimento")))
                lstResult(11).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Hg")))

            ' Type 3 fills all 14 slots. Ubf and Ubw sit at 7 and 8, before Uf and Uw at 9 and 10,
            ' which is the reverse of their order in the XML.
            Case 3
                lstResult(0).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Area")))
                lstResult(1).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Perimetro")))
                lstResult(2).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dimensione_Caratteristica")))
                lstResult(3).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Superficie_Disperdente")))
                lstResult(4).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Capacita_Termica_Specifica")))
                lstResult(5).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dt")))
                lstResult(6).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Dw")))
                lstResult(7).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Ubf")))
                lstResult(8).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Ubw")))
                lstResult(9).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Uf")))
                lstResult(10).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Uw")))
                lstResult(11).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica")))
                lstResult(12).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Trasmittanza_Termica_Per_Giunto_Muro_Pavimento")))
                lstResult(13).Valore = CDbl(LoadNum(XMLValueFromPath(xnDati, "Output|Hg")))


        End Select



        '############VERIFICA GIACITURA###################
        If Not xno.FindChild("Dati_Componente|Verifiche|Giacitura") Is Nothing Then
            ' Giacitura is optional, since Salvaxml writes it only when the transmittance check is
            ' switched on.
            ucVerifichePavimenti.cboVerificaCome.SelectedValue = xno.FindChild("Dati_Componente|Verifiche|Giacitura").Content
        End If
        'Trasmittanza
        ucVerifichePavimenti.tglTrasmittanza.IsChecked = IIf(xno.FindChild("Dati_Componente|Verifiche|Trasmittanza_Termica").Content = "True", True, False)

        ' The toggle was set just above from the "Trasmittanza_Termica" text, compared
        ' case-insensitively with "True". When it is on, the stored verdict and values are shown.
        If ucVerifichePavimenti.tglTrasmittanza.IsChecked Then
            ' Salvaxml writes Verifica_Trasmittanza only when the toggle is on, which is the only
            ' case in which it is read here.
            Dim strVt As String = xno.FindChild("Dati_Componente|Output|Verifica_Trasmittanza|Verifica").Content
            ucVerifichePavimenti.EllTrasm.Visibility = Windows.Visibility.Visible
            ' Only "Positiva" shows the green icon and only "Negativa" shows the red one. Any
            ' other text hides both icons.
            ucVerifichePavimenti.icoTrasmGreen.Visibility = IIf(strVt = "Positiva", Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerifichePavimenti.icoTrasmRed.Visibility = IIf(strVt = "Negativa", Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ucVerifichePavimenti.lblT.Visibility = Windows.Visibility.Visible
            ucVerifichePavimenti.lblTMin.Visibility = Windows.Visibility.Visible
            ucVerifichePavimenti.lblTLim.Visibility = Windows.Visibility.Visible

            ' lblTMin is made visible but its text is not set here.
            ucVerifichePavimenti.lblT.Text = LoadNum(xno.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content)
            ucVerifichePavimenti.lblTLim.Text = LoadNum(xno.FindChild("Dati_Componente|Output|Verifica_Trasmittanza|Limite_Di_Legge").Content)
        Else
            ucVerifichePavimenti.EllTrasm.Visibility = Windows.Visibility.Hidden
            ucVerifichePavimenti.lblT.Visibility = Windows.Visibility.Hidden
            ucVerifichePavimenti.lblTMin.Visibility = Windows.Visibility.Hidden
            ucVerifichePavimenti.lblTLim.Visibility = Windows.Visibility.Hidden
        End If

        ' Lets the verification control refresh its own state from the restored toggle and labels.
        ucVerifichePavimenti.tglTrasmittanzaClick()
        '############FINE DELLA VERIFICA DELLA GIACITURA###################

        SistemaVideata()
        ' The dependent data control reads the same "Dati_Componente" node, after this form's
        ' fields are set.
        ucDatiPav.LeggiPavimento(xnDati)


        xnDati = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the result rows from scratch with every value at 0. The 5 shared rows come first,
    ''' then the type-specific rows, then "ResU", "ResUl" and "ResHg". This order is the positional
    ''' contract that every index-based access in this class relies on.
    ''' </summary>
    Private Sub SistemaRisultati()
        Dim vIndex As Integer = Me.cboTipoPavimento.SelectedIndex
        ' A new collection rather than Clear, so the grid must be rebound at the end of this
        ' method.
        lstResult = New ObservableCollection(Of RisultatoComponente)
        Dim lstr As RisultatoComponente

        lstr = New RisultatoComponente
        lstr.Nome = "ResArea"
        lstr.Descrizione = "Area del pavimento"
        lstr.Um = "[m²]"
        lstr.Ttip = "Area del pavimento"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResPerimetro"
        lstr.Descrizione = "Perimetro disperdente"
        lstr.Um = "[m]"
        lstr.Ttip = "Perimetro disperdente"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResDimCaratt"
        lstr.Descrizione = "Dimensione caratteristica pavimento"
        lstr.Um = "[m]"
        lstr.Ttip = "Dimensione caratteristica pavimento"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResSupDisp"
        lstr.Descrizione = "Superficie disperdente del pavimento"
        lstr.Um = "[m²]"
        lstr.Ttip = "Superficie disperdente del pavimento"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResCtermica"
        lstr.Descrizione = "Capacità termica del pavimento [KJ/K]"
        lstr.Um = "[KJ/K]"
        lstr.Ttip = "Capacità termica del pavimento"
        lstr.Valore = 0
        lstResult.Add(lstr)
        ' Type 0 adds 2 rows, types 1 and 2 add 4, and type 3 adds 6. With no selection, nothing
        ' is added and the list has 8 rows.
        Select Case vIndex
            ' Type 0: slots 5–6 are the equivalent thickness and the edge-insulation linear
            ' transmittance, putting ResU at 7 and ResHg at 9.
            Case 0

                lstr = New RisultatoComponente
                lstr.Nome = "Resdt"
                lstr.Descrizione = "Spessore equivalente totale del pavimento controterra"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente totale del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResISO"
                lstr.Descrizione = "ψ,<sub>g</sub>"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica lineare associata all'isolamento di bordo"
                lstr.Valore = 0
                lstResult.Add(lstr)

            ' Type 1: slots 5–8 come before ResU at 9, ResUl at 10 and ResHg at 11.
            Case 1
                lstr = New RisultatoComponente
                lstr.Nome = "Resdg"
                lstr.Descrizione = "Spessore equivalente del pavimento"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente del pavimento"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUf"
                lstr.Descrizione = "Trasmittanza termica del solaio su spazio aerato"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica del solaio su spazio aerato"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUw"
                lstr.Descrizione = "Trasmittanza termica del pavimento controterra"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUx"
                lstr.Descrizione = "Trasmittanza termica tra spazio aerato e ambiente esterno"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica tra spazio aerato e ambiente esterno"
                lstr.Valore = 0
                lstResult.Add(lstr)

            ' Type 2: slots 5–8 are two thicknesses and two transmittances, with the same tail
            ' positions as type 1.
            Case 2

                lstr = New RisultatoComponente
                lstr.Nome = "Resdt"
                lstr.Descrizione = "Spessore equivalente totale del pavimento controterra"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente totale del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "Resdw"
                lstr.Descrizione = "Spessore equivalente totale della parete interrata"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente totale della parete interrata"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUbf"
                lstr.Descrizione = "Trasmittanza termica del pavimento controterra"
                lstr.Um = "[W/(m²·K)]"
                lstr.Ttip = "Trasmittanza termica del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUbw"
                lstr.Descrizione = "Trasmittanza termica della parete controterra"
                lstr.Um = "[W/(m²·K)]"
                lstr.Ttip = "Trasmittanza termica della parete controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

            ' Type 3: slots 5–10 put Ubf/Ubw at 7–8 and Uf/Uw at 9–10, so ResU lands at 11, ResUl
            ' at 12 and ResHg at 13.
            Case 3

                lstr = New RisultatoComponente
                lstr.Nome = "Resdt"
                lstr.Descrizione = "Spessore equivalente totale del pavimento controterra"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente totale del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "Resdw"
                lstr.Descrizione = "Spessore equivalente totale della parete interrata"
                lstr.Um = "[m]"
                lstr.Ttip = "Spessore equivalente totale della parete interrata"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUbf"
                lstr.Descrizione = "Trasmittanza termica del pavimento controterra"
                lstr.Um = "[W/(m²·K)]"
                lstr.Ttip = "Trasmittanza termica del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUbw"
                lstr.Descrizione = "Trasmittanza termica della parete controterra"
                lstr.Um = "[W/(m²·K)]"
                lstr.Ttip = "Trasmittanza termica della parete controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUf"
                lstr.Descrizione = "Trasmittanza termica del solaio su spazio aerato"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica del solaio su spazio aerato"
                lstr.Valore = 0
                lstResult.Add(lstr)

                lstr = New RisultatoComponente
                lstr.Nome = "ResUw"
                lstr.Descrizione = "Trasmittanza termica del pavimento controterra"
                lstr.Um = "[W/(m·K)]"
                lstr.Ttip = "Trasmittanza termica del pavimento controterra"
                lstr.Valore = 0
                lstResult.Add(lstr)


        End Select


        ' These three rows are always last, so their positions shift with the number of
        ' type-specific rows above them.
        lstr = New RisultatoComponente
        lstr.Nome = "ResU"
        lstr.Descrizione = "Trasmittanza termica effettiva"
        lstr.Um = "[W/(m²·K)]"
        lstr.Ttip = "Trasmittanza termica effettiva"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResUl"
        lstr.Descrizione = "ψ,<sub>g,e</sub>"
        lstr.Um = "[W/(m·K)]"
        lstr.Ttip = "Trasmittanza termica lineare associata al giunto parete/pavimento"
        lstr.Valore = 0
        lstResult.Add(lstr)

        lstr = New RisultatoComponente
        lstr.Nome = "ResHg"
        lstr.Descrizione = "Coefficiente di accoppiamentotermico in regime stazionario"
        lstr.Um = "[W/K]"
        lstr.Ttip = "Coefficiente di accoppiamentotermico in regime stazionario"
        lstr.Valore = 0
        lstResult.Add(lstr)

        ' Clearing ItemsSource first makes the grid drop the old collection before binding the new
        ' one.
        grdResult.ItemsSource = Nothing
        grdResult.ItemsSource = lstResult

    End Sub

    ''' <summary>
    ''' Resets the form for a new or freshly loaded component. The result rows are zeroed in place,
    ''' not rebuilt, so their count still reflects the previous type.
    ''' </summary>
    Public Sub AzzeraVideata()
        'Pavimento

        With cboTipoPavimento
            ' Clearing the items also clears the selection, which fires SelectionChanged with
            ' index -1.
            .Items.Clear()
            .Items.Add("Su terreno (UNI EN ISO 13370:2007 par. 9.1)")
            .Items.Add("Su spazio aerato (UNI EN ISO 13370:2007 par. 9.2)")
            .Items.Add("Piano interrato (UNI EN ISO 13370:2007 par. 9.3)")
            .Items.Add("Su piano interrato non riscaldato (UNI EN ISO 13370:2007 par. 9.4)")
        End With
        Dim nmfile As String


        ' A fixed default image is shown while no type is selected.
        nmfile = PercorsoImmagini & "\Pavimenti\PavAerato.gif"

        imgPav.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(nmfile, UriKind.Absolute))

        ' Clearing these boxes fires their TextChanged handlers, so ucDatiPav also receives empty
        ' area and perimeter text.
        txtRicambi.Text = ""
        txtAreaPav.Text = ""
        txtPerimetroPav.Text = ""
        For i = 0 To lstResult.Count - 1
            lstResult(i).Valore = 0
        Next
        ' The dependent control is reset after this form's own fields.
        ucDatiPav.AzzeraVideata()

        ' Refills the position options for a floor component in the verification panel's combo.
        CaricaComboGiacituraVerifiche("Pavimento", ucVerifichePavimenti.cboVerificaCome)
    End Sub

    ''' <summary>
    ''' Resets the highlights, then marks each field that is missing or out of range. Area and
    ''' perimeter are flagged when read as 0 or above 1e9. Air changes are checked only for type 3,
    ''' and flagged when 0 or above 1. The returned value combines ucDatiPav.ValidateField with these checks.
    ''' </summary>
    Public Function ValidateField() As Boolean
        ' The function returns True when there are errors, not when the form is valid;
        ' ControlloVideata inverts it.
        Dim vInd As Integer = Me.cboTipoPavimento.SelectedIndex
        Dim bErr As Boolean = False
        ' Clears previous messages, so only the current problems are listed.
        ucMsg.CancellaMessaggi()

        ' Every highlight is reset before the checks, so a field fixed since the last run loses
        ' its salmon colour.
        txtid.Background = Brushes.White
        txtdescr.Background = Brushes.White
        txtdescr.Background = Brushes.White
        cboTipoPavimento.BorderBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboTipoPavimento.BorderThickness = New Thickness(1)
        txtAreaPav.Background = Brushes.White
        txtPerimetroPav.Background = Brushes.White
        txtRicambi.Background = Brushes.White

        ' Each failing check adds a message and colours its field, and the checks continue, so all
        ' problems are reported in one pass.
        If txtid.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire un codice per il componente!")
            bErr = True
            txtid.Background = Brushes.Salmon
        End If
        If txtdescr.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione per il componente!")
            bErr = True
            txtdescr.Background = Brushes.Salmon
        End If
        If cboTipoPavimento.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire una tipologia di pavimento!")
            bErr = True
            cboTipoPavimento.BorderBrush = Brushes.Salmon
            cboTipoPavimento.BorderThickness = New Thickness(4)
        End If


        ' Parsed values are held as Single before the range tests.
        Dim nnum As Single

        ' For example, an empty box or "0" counts as missing, and "2000000000" counts as out of
        ' range.
        nnum = LoadNum(txtAreaPav.Text)
        If nnum = 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per l'area!")
            bErr = True
            txtAreaPav.Background = Brushes.Salmon
        ElseIf nnum > 1000000000 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'area!")
            bErr = True
            txtAreaPav.Background = Brushes.Salmon
        End If
        nnum = LoadNum(txtPerimetroPav.Text)
        If nnum = 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il perimetro disperdente!")
            bErr = True
            txtPerimetroPav.Background = Brushes.Salmon
        ElseIf nnum > 1000000000 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il perimetro disperdente!")
            bErr = True
            txtPerimetroPav.Background = Brushes.Salmon
        End If

        ' The air-change value is checked only for type 3. For example, 0,5 passes and 1,2 is
        ' flagged.
        If cboTipoPavimento.SelectedIndex = 3 Then
            nnum = LoadNum(txtRicambi.Text)
            If nnum = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il numero dei ricambi d'aria del locale non riscaldato!")
                bErr = True
                txtRicambi.Background = Brushes.Salmon
            ElseIf nnum > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il numero dei ricambi d'aria del locale non riscaldato!")
                bErr = True
                txtRicambi.Background = Brushes.Salmon
            End If

        End If


        ' Or evaluates both sides, so ucDatiPav's own checks and messages always run. The result
        ' is True if either part found an error.
        Return ucDatiPav.ValidateField() Or bErr

    End Function

    ''' <summary>
    ''' The save happens only when the current code type is "Pavimento", compared
    ''' case-insensitively.
    ''' </summary>
    Private Sub SalvaPavimento()
        'Salvo il pavimento nel prj
        If TipoCodiceCorrente = "Pavimento" Then
            Dim Pavimento As Chilkat.Xml
            Dim strutturep As Chilkat.Xml

            ' Creates the "Pavimenti" container on first use, so the lookup below always has a
            ' parent.
            strutturep = xmlStrutturePRJ.SearchForTag(Nothing, "Pavimenti")

            If strutturep Is Nothing Then
                strutturep = xmlStrutturePRJ.NewChild("Pavimenti", "")
            End If
            Dim xn As Chilkat.Xml
            xn = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti")
            ' Matches on the guid attribute, so the same component is updated in place rather than
            ' duplicated.
            Pavimento = xn.SearchForAttribute(xn, "Struttura", "guid", GuidPavimento)
            ' An existing node is emptied of children here, and Salvaxml removes its attributes,
            ' so nothing from the previous save survives.
            If Not Pavimento Is Nothing Then
                Pavimento.RemoveAllChildren()
            Else
                Pavimento = xn.NewChild("Struttura", "")
            End If


            ' Fills the node completely before the success message and the event, so listeners
            ' receive the finished data.
            Salvaxml(Pavimento)

            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")

            ' Hands the saved node to subscribers, for example so a component list can refresh.
            RaiseEvent AggiornaPavimento(Pavimento)
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole component into xn: attributes, descriptions, fixed component type, input
    ''' data, ucDatiPav's data and the Output block. It is the inverse of LeggiPavimento. Output
    ''' values come from lstResult by position, so SistemaRisultati's layout must match the selected
    ''' type.
    ''' </summary>
    Public Sub Salvaxml(ByVal xn As Chilkat.Xml)
        Dim xn2 As Chilkat.Xml

        ' Attributes are cleared first because AddAttribute would otherwise add duplicates to a
        ' reused node.
        xn.RemoveAllAttributes()


        'Attributi
        xn.AddAttribute("id", txtid.Text)
        ' The guid written here is the key SalvaPavimento uses to find this node on the next save.
        xn.AddAttribute("guid", GuidPavimento)
        xn.AddAttribute("Tipo_Di_Componente", "Pavimento")

        'Descrizione
        xn.NewChild("Descrizione", txtdescr.Text)
        xn.NewChild("Descrizione1", txtprovenienza.Text)

        'Tipo di Componente
        xn2 = xn.NewChild("Tipo_Di_Componente", "")
        ' The component-type code is always 4 with the description "Pavimento".
        xn2.NewChild("Codice", CStr(4))
        xn2.NewChild("Descrizione", "Pavimento")

        'Dati Componente
        Dim xn4 As Chilkat.Xml
        Dim xn3 As Chilkat.Xml
        xn2 = xn.NewChild("Dati_Componente", "") 'x_datiComp
        xn3 = xn2.NewChild("Tipo_Pavimento", "") 'x_tipoP
        ' Stored one-based. For example, combo index 3 is written as "4", and LeggiPavimento
        ' subtracts 1 when reading.
        xn3.UpdateChildContent("Codice", CStr(cboTipoPavimento.SelectedIndex + 1))
        xn3.UpdateChildContent("Descrizione", CStr(cboTipoPavimento.SelectedValue))

        xn3 = xn2.NewChild("Verifiche", "") 'x_verifiche
        ' Giacitura is written only when the transmittance check is on, while the
        ' Trasmittanza_Termica flag is always written.
        If ucVerifichePavimenti.tglTrasmittanza.IsChecked Then xn3.NewChild("Giacitura", ucVerifichePavimenti.cboVerificaCome.SelectedValue)
        xn3.NewChild("Trasmittanza_Termica", IIf(ucVerifichePavimenti.tglTrasmittanza.IsChecked = True, "True", "False"))

        ' Area is rounded to 2 decimals before writing. For example, 12,3456 becomes 12,35,
        ' formatted with the thread culture and then passed through ReplaceComma.
        xn2.NewChild("Area", ReplaceComma(CStr(Math.Round(LoadNum(txtAreaPav.Text), 2))))
        ' Perimeter is written as the raw text, without parsing or rounding.
        xn2.NewChild("Perimetro", ReplaceComma(txtPerimetroPav.Text))

        ' Ricambi exists only for type 3. LeggiPavimento does not read it back here.
        Select Case cboTipoPavimento.SelectedIndex
            Case 3
                xn2.NewChild("Ricambi", ReplaceComma(txtRicambi.Text))
        End Select
        ' ucDatiPav adds its own children under "Dati_Componente" before the Output block.
        ucDatiPav.Salva(xn2)


        ' The 5 shared results always occupy slots 0–4, whatever the type.
        xn4 = xn2.NewChild("Output", "") 'x_out
        xn4.NewChild("Area", ReplaceComma(lstResult(0).Valore.ToString))
        xn4.NewChild("Perimetro", ReplaceComma(lstResult(1).Valore.ToString))
        xn4.NewChild("Dimensione_Caratteristica", ReplaceComma(lstResult(2).Valore.ToString))
        xn4.NewChild("Superficie_Disperdente", ReplaceComma(lstResult(3).Valore.ToString))
        xn4.NewChild("Capacita_Termica_Specifica", ReplaceComma(lstResult(4).Valore.ToString))

        ' The slot-to-name mapping per type must stay identical to LeggiPavimento's, or a save
        ' followed by a load would shuffle values.
        Select Case cboTipoPavimento.SelectedIndex
            Case 0
                xn4.NewChild("Dt", ReplaceComma(lstResult(5).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica_Per_Isolamento_Di_Bordo", ReplaceComma(lstResult(6).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(7).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(lstResult(8).Valore.ToString))
                xn4.NewChild("Hg", ReplaceComma(lstResult(9).Valore.ToString))
            Case 1
                xn4.NewChild("Dt", ReplaceComma(lstResult(5).Valore.ToString))
                xn4.NewChild("Uf", ReplaceComma(lstResult(6).Valore.ToString))
                xn4.NewChild("Ug", ReplaceComma(lstResult(7).Valore.ToString))
                xn4.NewChild("Ux", ReplaceComma(lstResult(8).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(9).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(lstResult(10).Valore.ToString))
                xn4.NewChild("Hg", ReplaceComma(lstResult(11).Valore.ToString))

            Case 2
                xn4.NewChild("Dt", ReplaceComma(lstResult(5).Valore.ToString))
                xn4.NewChild("Dw", ReplaceComma(lstResult(6).Valore.ToString))
                xn4.NewChild("Uf", ReplaceComma(lstResult(7).Valore.ToString))
                xn4.NewChild("Uw", ReplaceComma(lstResult(8).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(9).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(lstResult(10).Valore.ToString))
                xn4.NewChild("Hg", ReplaceComma(lstResult(11).Valore.ToString))

            ' For type 3, Uf/Uw come from slots 9–10 and Ubf/Ubw from 7–8, the same slots
            ' ScriviRisultati fills.
            Case 3
                xn4.NewChild("Dt", ReplaceComma(lstResult(5).Valore.ToString))
                xn4.NewChild("Dw", ReplaceComma(lstResult(6).Valore.ToString))
                xn4.NewChild("Uf", ReplaceComma(lstResult(9).Valore.ToString))
                xn4.NewChild("Uw", ReplaceComma(lstResult(10).Valore.ToString))
                xn4.NewChild("Ubf", ReplaceComma(lstResult(7).Valore.ToString))
                xn4.NewChild("Ubw", ReplaceComma(lstResult(8).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica", ReplaceComma(lstResult(11).Valore.ToString))
                xn4.NewChild("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(lstResult(12).Valore.ToString))
                xn4.NewChild("Hg", ReplaceComma(lstResult(13).Valore.ToString))
        End Select


        ' The verdict block is written only when the check is on, mirroring the condition
        ' LeggiPavimento uses to read it.
        If ucVerifichePavimenti.tglTrasmittanza.IsChecked Then

            xn3 = xn4.NewChild("Verifica_Trasmittanza", "")
            xn3.NewChild("Valore", ReplaceComma(ucVerifichePavimenti.lblT.Text))
            xn3.NewChild("Limite_Di_Legge", ReplaceComma(ucVerifichePavimenti.lblTLim.Text))
            xn3.NewChild("Verifica", ucVerifichePavimenti.lblVTrasm.Text)
        End If

    End Sub


    ''' <summary>
    ''' Copies the inputs and calculation results into lstResult by position. The list must already
    ''' have the row count for the selected type, which Applica ensures by calling SistemaRisultati
    ''' first. rispv is only read here.
    ''' </summary>
    Private Sub ScriviRisultati(ByVal strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV)
        Dim vInd As Integer = Me.cboTipoPavimento.SelectedIndex

        ' Rows 0 and 1 echo the inputs, not calculated values.
        lstResult(0).Valore = strpv.Area
        lstResult(1).Valore = strpv.perimetro

        ' Slots 2–4 are filled from the results the same way for every type.
        lstResult(2).Valore = rispv.B1
        lstResult(3).Valore = rispv.sd
        lstResult(4).Valore = rispv.CT

        Select Case vInd
            Case 0

                lstResult(5).Valore = rispv.DT
                lstResult(6).Valore = rispv.DeltaPSI
                lstResult(7).Valore = rispv.U
                ' The wall-floor joint linear transmittance comes from the input structure, not
                ' from the results.
                lstResult(8).Valore = strpv.PsiPt
                lstResult(9).Valore = rispv.Hg

            Case 1
                lstResult(5).Valore = rispv.DG
                lstResult(6).Valore = rispv.Uf
                lstResult(7).Valore = rispv.Ug
                lstResult(8).Valore = rispv.Ux
                lstResult(9).Valore = rispv.U
                lstResult(10).Valore = strpv.PsiPt
                lstResult(11).Valore = rispv.Hg

            Case 2
                lstResult(5).Valore = rispv.DT
                lstResult(6).Valore = rispv.dW
                lstResult(7).Valore = rispv.Ubf
                lstResult(8).Valore = rispv.Ubw
                lstResult(9).Valore = rispv.U
                lstResult(10).Valore = strpv.PsiPt
                lstResult(11).Valore = rispv.Hg

            ' Slots are assigned out of numeric order here. 7–8 take Ubf/Ubw and 9–10 take Uf/Uw,
            ' matching SistemaRisultati's type 3 labels.
            Case 3
                lstResult(5).Valore = rispv.DT
                lstResult(6).Valore = rispv.dW
                lstResult(9).Valore = rispv.Uf
                lstResult(10).Valore = rispv.Uw
                lstResult(7).Valore = rispv.Ubf
                lstResult(8).Valore = rispv.Ubw
                lstResult(11).Valore = rispv.U
                lstResult(12).Valore = strpv.PsiPt
                lstResult(13).Valore = rispv.Hg

        End Select

    End Sub

    ''' <summary>
    ''' Turns ValidateField's "has errors" result into "form is valid".
    ''' </summary>
    Public Function ControlloVideata() As Boolean
        'Controlli videata
        'Giacitura

        'Trasmittanza
        If ValidateField() Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub Salva()
        '##########################SALVATAGGIO##########################


        If Applica() Then
            ' Saves only after a successful Applica, so invalid input or a refusal from ucDatiPav
            ' leaves the project unchanged.
            SalvaPavimento()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when validation passes, ucDatiPav accepts the input, and the calculation
    ''' and result display have run.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim Esito As Boolean = False
        If ControlloVideata() Then
            Dim indTrP As Integer 'tipologia di pavimento
            Dim strPav As StrutturaPavInput
            Dim risPav As RisultatiPAV
            Dim TPav As Double
            ' The combo index selects both how the input is built and which calculation branch
            ' runs.
            indTrP = cboTipoPavimento.SelectedIndex
            strPav = New StrutturaPavInput
            ' Every type sets area and perimeter. Only type 3 also sets the air changes n.
            Select Case indTrP
                Case 0 'pavimento controterra
                    With strPav
                        .Area = LoadNum(txtAreaPav.Text)
                        .perimetro = LoadNum(txtPerimetroPav.Text)
                    End With
                Case 1 'pavimento su spazio aerato
                    With strPav
                        .Area = LoadNum(txtAreaPav.Text)
                        .perimetro = LoadNum(txtPerimetroPav.Text)

                    End With
                Case 2 'interrato
                    With strPav
                        .Area = LoadNum(txtAreaPav.Text)
                        .perimetro = LoadNum(txtPerimetroPav.Text)


                    End With
                Case 3 'su piano non riscaldato
                    With strPav
                        .Area = LoadNum(txtAreaPav.Text)
                        .perimetro = LoadNum(txtPerimetroPav.Text)
                        .n = LoadNum(txtRicambi.Text)


                    End With
            End Select

            ' ucDatiPav completes or validates strPav before the calculation. A False result stops
            ' here with Esito still False.
            If ucDatiPav.Applica(strPav) = True Then
                ' Rebuilds the rows for the current type, so ScriviRisultati has the right slots
                ' even if the type changed since the last run.
                SistemaRisultati()
                ' Runs on the freshly zeroed list, so TPav receives 0 here.
                LeggiTrasmittanzaPavimenti(TPav)
                ' risPav is filled by CalcoloPavimenti from the type index and the completed
                ' input.
                CalcoloPavimenti(indTrP, strPav, risPav)
                ScriviRisultati(strPav, risPav)

                'verifica della trasmittanza
                ucVerifichePavimenti.lblT.Text = risPav.U
                ' lblT has just been set to the calculated U, so the verification control
                ' re-evaluates with the new value.
                ucVerifichePavimenti.tglTrasmittanzaClick()

                Esito = True
            End If

        End If
        Return Esito
    End Function

    ''' <summary>
    ''' The function never assigns a return value, so callers always get False.
    ''' </summary>
    Public Function Azzera() As Boolean
        AzzeraVideata()
    End Function
End Class
