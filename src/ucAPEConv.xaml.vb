' Edits one stored energy-certificate entry through three FlexGrids, for heating, cooling and hot
' water, plus a three-way option group. On Loaded it finds the entry by guid in a shared print
' XML. It then either reads the entry's ape2015 node or resets the fields, and in both cases calls
' Aggiorna with the building results. Each grid is bound to its own ObservableCollection of
' cImpiantoConv and has add, duplicate and delete buttons. It also has edit handlers that trim
' columns 2 and 3 and turn dots into commas in column 5. focusChanged and textValue are shared by
' all three grids and carry text from a column 5 editor that lost keyboard focus into that grid's
' CellEditEnding.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports C1.WPF.FlexGrid


Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Selects the building case: only the value 0 makes Loaded pass "Edificio" to Aggiorna, and
    ''' the default -1 passes an empty string. This field and guidElemento are read in Loaded, so
    ''' they need to be set before the control loads.
    ''' </summary>
    Public tipoElemento As Integer = -1
    Public guidElemento As String
    Public descrElemento As String
    ' Read from the results or the stored certificate, written back under Dati_Aggiuntivi.
    Private suACS, suIlluminazione, suTrasporto, suVentilazione, etaIlluminazione, ee_esportata As Double
    Private epglnrenrifStandard As String
    Private chkCombinatoER As Boolean

    ''' <summary>
    ''' Rows of the heating grid, bound as its ItemsSource; the delete handler puts back a blank row
    ''' whenever the list becomes empty.
    ''' </summary>
    Private lstRiscaldamento As New ObservableCollection(Of cImpiantoConv)
    ''' <summary>
    ''' Rows of the cooling grid, kept under the same rules as the heating list.
    ''' </summary>
    Private lstRaffrescamento As New ObservableCollection(Of cImpiantoConv)
    ''' <summary>
    ''' Rows of the hot water grid, kept under the same rules as the heating list.
    ''' </summary>
    Private lstAcs As New ObservableCollection(Of cImpiantoConv)

    ''' <summary>
    ''' Re-entry guard for the option handlers: while it is True, the Checked and Unchecked handlers
    ''' of the three options do nothing.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' Set by KeyboardLostFocus and cleared by the column 5 PrepareCellForEdit and CellEditEnding
    ''' handlers of all three grids, so one flag serves whichever grid is editing.
    ''' </summary>
    Private focusChanged As Boolean
    ''' <summary>
    ''' Text of the TextBox that last lost keyboard focus; it is used only while focusChanged is
    ''' True.
    ''' </summary>
    Private textValue As String

    ''' <summary>
    ''' Replaced in Loaded by the node found for guidElemento, or by Nothing when no node matches,
    ''' and then moved to its ape2015 child.
    ''' </summary>
    Private xmlAPE As New Chilkat.Xml 'Tutti i campi dell'APE
    Private garraycombustibili() As String = {"energiaElettricaRete",
                  "gasNaturale",
                  "gpl",
                  "carbone",
                  "gasolioOlioCombustibile",
                  "biomasseSolide",
                  "biomasseLiquide",
                  "biomasseGassose",
                  "solareFotovoltaico",
                  "solareTermico",
                  "eolico",
                  "teleriscaldamento",
                  "teleraffrescamento",
                  "altro"}


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: inizializza runs first, then the lookup, then LeggiApe or resettaDati, and
    ''' Aggiorna runs last with the same arguments in both branches. Whatever was read or reset is
    ''' therefore followed by a refresh from Calcolo_11300|Edifici|Edificio.
    ''' </summary>
    Private Sub ucAPEConv_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim edificio As String = ""
        bCarica = False

        inizializza()

        ' Drops the object created by the field initializer; after the search the field holds
        ' either the matching ApeConvenzionale node or Nothing.
        xmlAPE = Nothing
        xmlAPE = mFunctionXml.xmlAPEConvStampa.SearchForAttribute(mFunctionXml.xmlAPEConvStampa, "ApeConvenzionale", "guid", guidElemento)

        ' Published before either branch runs, so the current guid is already set while the entry
        ' is read or reset.
        mAltro.GuidCorrente = guidElemento

        If tipoElemento = 0 Then
            'sono nell'edificio?
            edificio = "Edificio"
        End If

        ' Found means the stored values are loaded; not found means the fields are cleared, so a
        ' new entry starts empty.
        If xmlAPE IsNot Nothing Then

            xmlAPE = mFunctionXml.XMLPointerToPath(xmlAPE, "ape2015")
            LeggiApe()

            Aggiorna(edificio, mFunctionXml.XMLPointerToPath(mFunctionXml.xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)

        Else
            resettaDati()
            Aggiorna(edificio, mFunctionXml.XMLPointerToPath(mFunctionXml.xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)

        End If

    End Sub
    ''' <summary>
    ''' The three options act as one group. Checking one clears the other two, with bCarica set so
    ''' the Unchecked handlers raised by that clearing do nothing.
    ''' </summary>
    Private Sub optOggetto1_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto1.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto2.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub
    ''' <summary>
    ''' A direct uncheck never leaves the group empty: unchecking 1 checks 2, unchecking 2 checks 1,
    ''' and unchecking 3 checks 1. Example: unchecking 1 sets 2 True, which runs
    ''' optOggetto2_Checked, and that handler clears 1 and 3 under the guard.
    ''' </summary>
    Private Sub optOggetto1_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto1.Unchecked
        If Not bCarica Then
            optOggetto2.IsChecked = True
            optOggetto3.IsChecked = False
        End If
    End Sub
    Private Sub optOggetto2_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto2.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub
    ''' <summary>
    ''' Setting 1 True runs optOggetto1_Checked, which already clears 2 and 3, so the following line
    ''' changes nothing.
    ''' </summary>
    Private Sub optOggetto2_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto2.Unchecked
        If Not bCarica Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub
    Private Sub optOggetto3_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto3.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto2.IsChecked = False
            bCarica = False
        End If
    End Sub
    ''' <summary>
    ''' Falls back to option 1 in the same way as optOggetto2_Unchecked.
    ''' </summary>
    Private Sub optOggetto3_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optOggetto3.Unchecked
        If Not bCarica Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub
    ''' <summary>
    ''' Attached to column 5 editors in the PrepareCellForEdit handlers. It records the text of the
    ''' TextBox that just lost focus and raises focusChanged, so the next CellEditEnding for column
    ''' 5 uses this text instead of the editor's current text.
    ''' </summary>
    Private Sub KeyboardLostFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        If TypeOf (e.OldFocus) Is TextBox Then
            Dim newInput As TextBox = TryCast(e.OldFocus, TextBox)
            If newInput IsNot Nothing Then
                textValue = newInput.Text
            End If
            focusChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Digits are let through. Char.IsNumber also accepts other Unicode numeric characters, not
    ''' only 0-9. For a dot or comma, existing occurrences of that same character in the text are
    ''' swapped for common.separatoreDecimale, and the separator is inserted at the caret in place of
    ''' the keystroke. Every other character is rejected.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As TextCompositionEventArgs)


        ' Only the first character of the composition is checked.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False

        ElseIf (e.Text = ".") Or (e.Text = ",") Then
            Dim t As TextBox = DirectCast(sender, TextBox)
            Dim pos As Integer = t.SelectionStart
            Dim selLen As Integer = t.SelectionLength
            ' Start 1 and count -1 replace every earlier dot or comma of the same kind as the
            ' keystroke; with Option Compare Text the match ignores case. Assigning Text resets
            ' the selection, which is why pos and selLen were saved first.
            t.Text = Replace(t.Text, e.Text, common.separatoreDecimale, 1, -1, CompareMethod.Text)
            ' Puts back the old selection so the separator replaces exactly what the user had
            ' selected. This assumes the replacement kept the text length the same.
            t.Select(pos, selLen)
            t.SelectedText = common.separatoreDecimale
            ' Moves the caret past the inserted separator. Example with a comma separator: "12"
            ' with the caret at 2 and a "." typed gives "12," with the caret at 3.
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            ' The keystroke itself is swallowed because the separator was already inserted by
            ' hand.
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Sets every heating row to 20 pixels. It runs after the grid loads and after each add or
    ''' duplicate, but not when delete puts back a blank row.
    ''' </summary>
    Private Sub ridimensionaGrdH()
        Dim i As Integer
        For i = 0 To grdRiscaldamento.Rows.Count - 1
            grdRiscaldamento.Rows(i).Height = 20
        Next i
    End Sub

    ''' <summary>
    ''' Sets every cooling row to 18 pixels, at the same points as the heating version.
    ''' </summary>
    Private Sub ridimensionaGrdC()
        Dim i As Integer
        For i = 0 To grdRaffrescamento.Rows.Count - 1
            grdRaffrescamento.Rows(i).Height = 18
        Next i
    End Sub

    ''' <summary>
    ''' Sets every hot water row to 18 pixels, at the same points as the heating version.
    ''' </summary>
    Private Sub ridimensionaGrdW()
        Dim i As Integer
        For i = 0 To grdAcs.Rows.Count - 1
            grdAcs.Rows(i).Height = 18
        Next i
    End Sub

    ''' <summary>
    ''' Adjusts the editor text before the value is committed. Column 2 is cut to 4 characters
    ''' ("123456" becomes "1234"), column 3 is cut to 14, and column 5 has its dots turned into
    ''' commas. Each case runs only when the editor is a Border.
    ''' </summary>
    Private Sub grdRiscaldamento_CellEditEnding(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdRiscaldamento.CellEditEnding
        Dim txt As TextBox

        If e.Column = 2 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 4 Then
                    txt.Text = txt.Text.Substring(0, 4)
                End If
            End If
        End If

        If e.Column = 3 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 14 Then
                    txt.Text = txt.Text.Substring(0, 14)
                End If

            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                ' If focus left the editor first, the text saved at that moment replaces the
                ' editor's text. The flag is cleared here and when a power cell is prepared for
                ' edit, so a flag left from an earlier edit does not carry over.
                If focusChanged Then
                    txt.Text = textValue.Replace(".", ",")
                    focusChanged = False
                Else
                    ' No focus loss was recorded, so the editor's own text is normalized instead;
                    ' for example "12.5" becomes "12,5".
                    txt.Text = txt.Text.Replace(".", ",")
                End If
            End If
        End If
    End Sub
    Private Sub grdRiscaldamento_PrepareCellForEdit(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdRiscaldamento.PrepareCellForEdit
        ' A power edit starts without a flag left from an earlier one.
        If e.Column = 5 Then focusChanged = False


        ' Columns 0, 1 and 4 are edited with a C1FlexComboBox, and virtualization is turned off on
        ' its drop-down list so every item is created, not only the visible ones.
        If e.Column = 0 Or e.Column = 1 Or e.Column = 4 Then
            If TypeOf (e.Editor) Is Border Then
                VirtualizingStackPanel.SetIsVirtualizing(
                    TryCast(TryCast(e.Editor, Border).Child, C1FlexComboBox).ListBox, False)
            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                ' Hooks the power editor so that its text is captured in textValue when it loses
                ' keyboard focus, before CellEditEnding reads it.
                AddHandler TryCast(TryCast(e.Editor, Border).Child, TextBox).LostKeyboardFocus, AddressOf KeyboardLostFocus
            End If
        End If

    End Sub

    Private Sub grdRiscaldamento_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdRiscaldamento.Loaded
        ' Header cells 0 and 1 get the same caption, so with column-header merging on they show as
        ' one span.
        Me.grdRiscaldamento.ColumnHeaders(0, 0) = "Climatizzazione invernale"
        Me.grdRiscaldamento.ColumnHeaders(0, 1) = "Climatizzazione invernale"
        Me.grdRiscaldamento.AllowMerging = C1.WPF.FlexGrid.AllowMerging.ColumnHeaders
        Me.grdRiscaldamento.ColumnHeaders.Rows(0).AllowMerging = True

        ' Set header row 1 height.  By default in C1FlexGrid all rows are 20
        ' pixels tall:
        Me.grdRiscaldamento.ColumnHeaders.Rows(0).Height = 20

        ' Shade the header-row background for more contrast and drama: 
        Dim converter = New BrushConverter()
        'convert from Web/HTML color to System.Windows.Media.Brush
        'the value can also be defined in the XAML:
        Me.grdRiscaldamento.ColumnHeaders.Rows(0).Background = DirectCast(converter.ConvertFrom("#ADC299"), System.Windows.Media.SolidColorBrush)
        ridimensionaGrdH()

    End Sub
    ''' <summary>
    ''' Appends a blank row. ItemsSource is set again to the same collection, so the grid stays
    ''' bound even if it had no source yet, and all rows, including the new one, get their height
    ''' again.
    ''' </summary>
    Private Sub PbAddH_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbAddH.Click
        Dim nuova_riga As New cImpiantoConv()
        lstRiscaldamento.Add(nuova_riga)
        grdRiscaldamento.ItemsSource = lstRiscaldamento
        ridimensionaGrdH()
    End Sub
    ''' <summary>
    ''' Copies six fields of the selected row into a new row at the end of the list, not next to the
    ''' source row. Any other field of cImpiantoConv keeps its default. Nothing happens when no row
    ''' is selected.
    ''' </summary>
    Private Sub PbDuplicaH_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbDuplicaH.Click
        Dim numelemento As Integer
        numelemento = grdRiscaldamento.SelectedIndex
        If numelemento <> -1 Then
            Dim nuova_riga As New cImpiantoConv()
            ' Heating rows carry ServizioHID, while the cooling and hot water copies use
            ' ServizioCID and ServizioWID.
            nuova_riga.ServizioHID = lstRiscaldamento(numelemento).ServizioHID
            nuova_riga.ImpiantoID = lstRiscaldamento(numelemento).ImpiantoID
            nuova_riga.Anno = lstRiscaldamento(numelemento).Anno
            nuova_riga.Catasto = lstRiscaldamento(numelemento).Catasto
            nuova_riga.VettoreID = lstRiscaldamento(numelemento).VettoreID
            nuova_riga.PotNom = lstRiscaldamento(numelemento).PotNom
            lstRiscaldamento.Add(nuova_riga)
            grdRiscaldamento.ItemsSource = lstRiscaldamento
            ridimensionaGrdH()
        End If
    End Sub
    ''' <summary>
    ''' Removes the selected row only after a Yes answer.
    ''' </summary>
    Private Sub PbEliminaH_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbEliminaH.Click
        Dim numelemento As Integer
        numelemento = grdRiscaldamento.SelectedIndex
        If numelemento <> -1 Then
            If MsgBox("Attenzione!" + Chr(13) + Chr(10) + "Questa operazione elimina la riga selezionata. Continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                lstRiscaldamento.RemoveAt(numelemento)
            End If
        End If
        ' Runs even when nothing was selected or the answer was No, so the grid is never left with
        ' zero rows. The row put back here does not get its height reset.
        If lstRiscaldamento.Count = 0 Then
            Dim nuova_riga As New cImpiantoConv()
            lstRiscaldamento.Add(nuova_riga)
            grdRiscaldamento.ItemsSource = lstRiscaldamento
        End If
    End Sub
    ''' <summary>
    ''' Same trimming and separator rules as the heating grid: column 2 up to 4 characters, column 3
    ''' up to 14, and column 5 from focus-captured or editor text with dots turned into commas.
    ''' </summary>
    Private Sub grdRaffrescamento_CellEditEnding(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdRaffrescamento.CellEditEnding
        Dim txt As TextBox

        If e.Column = 2 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 4 Then
                    txt.Text = txt.Text.Substring(0, 4)
                End If
            End If
        End If

        If e.Column = 3 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 14 Then
                    txt.Text = txt.Text.Substring(0, 14)
                End If

            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If focusChanged Then
                    txt.Text = textValue.Replace(".", ",")
                    focusChanged = False
                Else
                    txt.Text = txt.Text.Replace(".", ",")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the shared focus flag for a new power edit, turns off list virtualization for the
    ''' combo columns, and hooks the power editor's focus loss.
    ''' </summary>
    Private Sub grdRaffrescamento_PrepareCellForEdit(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdRaffrescamento.PrepareCellForEdit
        If e.Column = 5 Then focusChanged = False


        If e.Column = 0 Or e.Column = 1 Or e.Column = 4 Then
            If TypeOf (e.Editor) Is Border Then
                VirtualizingStackPanel.SetIsVirtualizing(
                    TryCast(TryCast(e.Editor, Border).Child, C1FlexComboBox).ListBox, False)
            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                AddHandler TryCast(TryCast(e.Editor, Border).Child, TextBox).LostKeyboardFocus, AddressOf KeyboardLostFocus
            End If
        End If

    End Sub

    ''' <summary>
    ''' Merges the first two header cells under one caption and draws that header row 20 pixels
    ''' tall; data rows are then set to 18.
    ''' </summary>
    Private Sub grdRaffrescamento_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdRaffrescamento.Loaded
        Me.grdRaffrescamento.ColumnHeaders(0, 0) = "Climatizzazione estiva"
        Me.grdRaffrescamento.ColumnHeaders(0, 1) = "Climatizzazione estiva"
        Me.grdRaffrescamento.AllowMerging = C1.WPF.FlexGrid.AllowMerging.ColumnHeaders
        Me.grdRaffrescamento.ColumnHeaders.Rows(0).AllowMerging = True

        ' Set header row 1 height.  By default in C1FlexGrid all rows are 20
        ' pixels tall:
        Me.grdRaffrescamento.ColumnHeaders.Rows(0).Height = 20

        ' Shade the header-row background for more contrast and drama: 
        Dim converter = New BrushConverter()
        'convert from Web/HTML color to System.Windows.Media.Brush
        'the value can also be defined in the XAML:
        Me.grdRaffrescamento.ColumnHeaders.Rows(0).Background = DirectCast(converter.ConvertFrom("#ADC299"), System.Windows.Media.SolidColorBrush)
        ridimensionaGrdC()

    End Sub

    ''' <summary>
    ''' Appends a blank cooling row and sets the row heights again.
    ''' </summary>
    Private Sub PbAddC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbAddC.Click
        Dim nuova_riga As New cImpiantoConv()
        lstRaffrescamento.Add(nuova_riga)
        grdRaffrescamento.ItemsSource = lstRaffrescamento
        ridimensionaGrdC()
    End Sub
    ''' <summary>
    ''' Copies the same six fields as the heating duplicate, with ServizioCID in place of
    ''' ServizioHID, and appends the copy.
    ''' </summary>
    Private Sub PbDuplicaC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbDuplicaC.Click
        Dim numelemento As Integer
        numelemento = grdRaffrescamento.SelectedIndex
        If numelemento <> -1 Then
            Dim nuova_riga As New cImpiantoConv()
            nuova_riga.ServizioCID = lstRaffrescamento(numelemento).ServizioCID
            nuova_riga.ImpiantoID = lstRaffrescamento(numelemento).ImpiantoID
            nuova_riga.Anno = lstRaffrescamento(numelemento).Anno
            nuova_riga.Catasto = lstRaffrescamento(numelemento).Catasto
            nuova_riga.VettoreID = lstRaffrescamento(numelemento).VettoreID
            nuova_riga.PotNom = lstRaffrescamento(numelemento).PotNom

            lstRaffrescamento.Add(nuova_riga)
            grdRaffrescamento.ItemsSource = lstRaffrescamento
            ridimensionaGrdC()
        End If
    End Sub
    ''' <summary>
    ''' Deletes after confirmation, then puts back a blank row if the list is left empty.
    ''' </summary>
    Private Sub PbEliminaC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbEliminaC.Click
        Dim numelemento As Integer
        numelemento = grdRaffrescamento.SelectedIndex
        If numelemento <> -1 Then
            If MsgBox("Attenzione!" + Chr(13) + Chr(10) + "Questa operazione elimina la riga selezionata. Continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                lstRaffrescamento.RemoveAt(numelemento)
            End If
        End If
        If lstRaffrescamento.Count = 0 Then
            Dim nuova_riga As New cImpiantoConv()
            lstRaffrescamento.Add(nuova_riga)
            grdRaffrescamento.ItemsSource = lstRaffrescamento
        End If
    End Sub

    ''' <summary>
    ''' Hot water edits follow the same rules: column 2 is cut to 4 characters, column 3 to 14, and
    ''' column 5 is normalized from the focus-captured or current text.
    ''' </summary>
    Private Sub grdAcs_CellEditEnding(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdAcs.CellEditEnding
        Dim txt As TextBox

        If e.Column = 2 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 4 Then
                    txt.Text = txt.Text.Substring(0, 4)
                End If
            End If
        End If

        If e.Column = 3 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If txt.Text.Length > 14 Then
                    txt.Text = txt.Text.Substring(0, 14)
                End If

            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                txt = TryCast(TryCast(e.Editor, Border).Child, TextBox)
                If focusChanged Then
                    txt.Text = textValue.Replace(".", ",")
                    focusChanged = False
                Else
                    txt.Text = txt.Text.Replace(".", ",")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same preparation as the other grids, and it shares the same focusChanged and textValue
    ''' fields.
    ''' </summary>
    Private Sub grdAcs_PrepareCellForEdit(ByVal sender As Object, ByVal e As CellEditEventArgs) Handles grdAcs.PrepareCellForEdit
        If e.Column = 5 Then focusChanged = False


        If e.Column = 0 Or e.Column = 1 Or e.Column = 4 Then
            If TypeOf (e.Editor) Is Border Then
                VirtualizingStackPanel.SetIsVirtualizing(
                    TryCast(TryCast(e.Editor, Border).Child, C1FlexComboBox).ListBox, False)
            End If
        End If

        If e.Column = 5 Then
            If TypeOf (e.Editor) Is Border Then
                AddHandler TryCast(TryCast(e.Editor, Border).Child, TextBox).LostKeyboardFocus, AddressOf KeyboardLostFocus
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the merged caption header for hot water and then sets the data rows to 18 pixels.
    ''' </summary>
    Private Sub grdAcs_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdAcs.Loaded
        Me.grdAcs.ColumnHeaders(0, 0) = "Acqua calda sanitaria"
        Me.grdAcs.ColumnHeaders(0, 1) = "Acqua calda sanitaria"
        Me.grdAcs.AllowMerging = C1.WPF.FlexGrid.AllowMerging.ColumnHeaders
        Me.grdAcs.ColumnHeaders.Rows(0).AllowMerging = True

        ' Set header row 1 height.  By default in C1FlexGrid all rows are 20
        ' pixels tall:
        Me.grdAcs.ColumnHeaders.Rows(0).Height = 20

        ' Shade the header-row background for more contrast and drama: 
        Dim converter = New BrushConverter()
        'convert from Web/HTML color to System.Windows.Media.Brush
        'the value can also be defined in the XAML:
        Me.grdAcs.ColumnHeaders.Rows(0).Background = DirectCast(converter.ConvertFrom("#ADC299"), System.Windows.Media.SolidColorBrush)
        ridimensionaGrdW()

    End Sub

    ''' <summary>
    ''' Appends a blank hot water row and sets the row heights again.
    ''' </summary>
    Private Sub PbAddW_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbAddW.Click
        Dim nuova_riga As New cImpiantoConv()
        lstAcs.Add(nuova_riga)
        grdAcs.ItemsSource = lstAcs
        ridimensionaGrdW()
    End Sub
    ''' <summary>
    ''' Copies ServizioWID and the five shared fields of the selected row into a new last row.
    ''' </summary>
    Private Sub PbDuplicaW_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbDuplicaW.Click
        Dim numelemento As Integer
        numelemento = grdAcs.SelectedIndex
        If numelemento <> -1 Then
            Dim nuova_riga As New cImpiantoConv()
            nuova_riga.ServizioWID = lstAcs(numelemento).ServizioWID
            nuova_riga.ImpiantoID = lstAcs(numelemento).ImpiantoID
            nuova_riga.Anno = lstAcs(numelemento).Anno
            nuova_riga.Catasto = lstAcs(numelemento).Catasto
            nuova_riga.VettoreID = lstAcs(numelemento).VettoreID
            nuova_riga.PotNom = lstAcs(numelemento).PotNom

            lstAcs.Add(nuova_riga)
            grdAcs.ItemsSource = lstAcs
            ridimensionaGrdW()
        End If
    End Sub
    ''' <summary>
    ''' Deletes after a Yes answer and always keeps at least one row, as the heating and cooling
    ''' delete handlers do.
    ''' </summary>
    Private Sub PbEliminaW_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PbEliminaW.Click
        Dim numelemento As Integer
        numelemento = grdAcs.SelectedIndex
        If numelemento <> -1 Then
            If MsgBox("Attenzione!" + Chr(13) + Chr(10) + "Questa operazione elimina la riga selezionata. Continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                lstAcs.RemoveAt(numelemento)
            End If
        End If
        If lstAcs.Count = 0 Then
            Dim nuova_riga As New cImpiantoConv()
            lstAcs.Add(nuova_riga)
            grdAcs.ItemsSource = lstAcs
        End If
    End Sub

End Class
