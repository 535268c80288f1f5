' Drives the AQE panel of the ucAQE WPF user control for one element, a building ("Edificio") or a
' zone ("Zona"). On Loaded it finds the element's AQE_Stampa entry in xmlAQEStampa by guid. It
' then either reads the entry's aqe2015 node through LeggiAqe or clears the form with resettaDati,
' and in both cases passes the Edifici|Edificio node of xmlResP to Aggiorna. The check handlers
' make CheckBox groups behave as exclusive choices. They share the bCarica flag, which is held
' True while a handler clears the other boxes so those boxes' handlers do not respond.
' NumericText_Validate filters typed characters for numeric text boxes.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Chilkat

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set before the control loads. tipoElemento 0 gives the label "Edificio" and 1 gives "Zona";
    ''' any other value, including the default -1, passes an empty label to Aggiorna. guidElemento
    ''' selects the AQE_Stampa node and becomes mAltro.GuidCorrente.
    ''' </summary>
    Public tipoElemento As Integer = -1, guidElemento As String
    ''' <summary>
    ''' After Loaded, this points at the aqe2015 node of the current element's entry. The instance
    ''' created here is discarded there and replaced by the search result, which can be Nothing.
    ''' </summary>
    Dim xmlAQE As New Chilkat.Xml
    ''' <summary>
    ''' Fourteen energy-source keys, kept at class level so other parts of ucAQE share one list in
    ''' one order.
    ''' </summary>
    Dim garraycombustibili() As String = {"energiaElettricaRete", "gasNaturale", "gpl", "carbone",
                              "gasolioOlioCombustibile", "biomasseSolide", "biomasseLiquide", "biomasseGassose",
                              "solareFotovoltaico", "solareTermico", "eolico", "teleriscaldamento", "teleraffrescamento",
                              "altro"}

#Region "Load e controlli UserControl"
    ''' <summary>
    ''' The order matters: inizializza runs first, then the AQE data is read or reset, and Aggiorna
    ''' runs last on both paths.
    ''' </summary>
    Private Sub ucAQE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim sOggetto As String = ""

        ' Clearing bCarica lets the check handlers below react to changes from here on; they do
        ' nothing while it is True.
        bCarica = False
        inizializza()
        xmlAQE = Nothing
        ' SearchForAttribute looks under xmlAQEStampa for an AQE_Stampa node whose guid matches
        ' guidElemento. It returns Nothing when none matches, which leads to the resettaDati
        ' branch.
        xmlAQE = xmlAQEStampa.SearchForAttribute(xmlAQEStampa, "AQE_Stampa", "guid", guidElemento)
        mAltro.GuidCorrente = guidElemento

        If tipoElemento = 0 Then
            sOggetto = "Edificio"
        ElseIf tipoElemento = 1 Then
            sOggetto = "Zona"
        End If
        If xmlAQE IsNot Nothing Then
            xmlAQE = XMLPointerToPath(xmlAQE, "aqe2015")
            LeggiAqe()
            Aggiorna(sOggetto, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        Else
            resettaDati()
            Aggiorna(sOggetto, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        End If

    End Sub

    ''' <summary>
    ''' optResidenziale and optNonResidenziale form an exclusive pair: checking one unchecks the
    ''' other, and unchecking one checks the other. No guard is needed, because the echoed event
    ''' finds the first box already in the wanted state and the chain stops after one step.
    ''' </summary>
    Private Sub optResidenziale_Checked(sender As Object, e As RoutedEventArgs) Handles optResidenziale.Checked
        If bCarica = False Then
            optNonResidenziale.IsChecked = False
        End If
    End Sub

    Private Sub optResidenziale_Unchecked(sender As Object, e As RoutedEventArgs) Handles optResidenziale.Unchecked
        If bCarica = False Then
            optNonResidenziale.IsChecked = True
        End If
    End Sub

    Private Sub optNonResidenziale_Checked(sender As Object, e As RoutedEventArgs) Handles optNonResidenziale.Checked
        If bCarica = False Then
            optResidenziale.IsChecked = False
        End If
    End Sub

    Private Sub optNonResidenziale_Unchecked(sender As Object, e As RoutedEventArgs) Handles optNonResidenziale.Unchecked
        If bCarica = False Then
            optResidenziale.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' optOggetto1 to 3 act as one exclusive group. bCarica is held True while the other two are
    ''' cleared, so their Unchecked handlers do not fire back and reselect a box.
    ''' </summary>
    Private Sub optOggetto1_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto1.Checked
        If bCarica = False Then
            bCarica = True
            optOggetto2.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking option 1 checks option 2, whose Checked handler then clears options 1 and 3, so a
    ''' user action never leaves the group empty.
    ''' </summary>
    Private Sub optOggetto1_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto1.Unchecked
        If bCarica = False Then
            optOggetto2.IsChecked = True
            optOggetto3.IsChecked = False
        End If
    End Sub

    Private Sub optOggetto2_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto2.Checked
        If bCarica = False Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking option 2 or 3 falls back to option 1 instead. The False assignments after it hit
    ''' boxes that are already unchecked.
    ''' </summary>
    Private Sub optOggetto2_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto2.Unchecked
        If bCarica = False Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub

    Private Sub optOggetto3_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto3.Checked
        If bCarica = False Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto2.IsChecked = False
            bCarica = False
        End If
    End Sub

    Private Sub optOggetto3_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto3.Unchecked
        If bCarica = False Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' optMotivazione1 to 6 form a six-way exclusive group. Choosing any of options 1 to 5 empties
    ''' and disables txtAltro.
    ''' </summary>
    Private Sub optMotivazione1_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione1.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking option 1 falls back to option 2. Unchecking any of options 2 to 6 falls back to
    ''' option 1, whose Checked handler then clears the rest and disables txtAltro.
    ''' </summary>
    Private Sub optMotivazione1_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione1.Unchecked
        If bCarica = False Then
            optMotivazione2.IsChecked = True
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    Private Sub optMotivazione2_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione2.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione1.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
            bCarica = False
        End If
    End Sub

    Private Sub optMotivazione2_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione2.Unchecked
        If bCarica = False Then
            optMotivazione1.IsChecked = True
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    Private Sub optMotivazione3_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione3.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione1.IsChecked = False
            optMotivazione2.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
            bCarica = False
        End If
    End Sub

    Private Sub optMotivazione3_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione3.Unchecked
        If bCarica = False Then
            optMotivazione1.IsChecked = True
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    Private Sub optMotivazione4_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione4.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione1.IsChecked = False
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione5.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
            bCarica = False
        End If
    End Sub

    Private Sub optMotivazione4_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione4.Unchecked
        If bCarica = False Then
            optMotivazione1.IsChecked = True
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    Private Sub optMotivazione5_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione5.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione1.IsChecked = False
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
            bCarica = False
        End If
    End Sub

    Private Sub optMotivazione5_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione5.Unchecked
        If bCarica = False Then
            optMotivazione1.IsChecked = True
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione6.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only option 6 enables txtAltro for free text, and choosing it keeps whatever text is already
    ''' there.
    ''' </summary>
    Private Sub optMotivazione6_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione6.Checked
        If bCarica = False Then
            bCarica = True
            optMotivazione1.IsChecked = False
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            txtAltro.IsEnabled = True
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' For example, unchecking 6 checks 1, and optMotivazione1_Checked then empties and disables
    ''' txtAltro again.
    ''' </summary>
    Private Sub optMotivazione6_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione6.Unchecked
        If bCarica = False Then
            optMotivazione1.IsChecked = True
            optMotivazione2.IsChecked = False
            optMotivazione3.IsChecked = False
            optMotivazione4.IsChecked = False
            optMotivazione5.IsChecked = False
            txtAltro.Text = ""
            txtAltro.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Handles text-input events for a TextBox: digits pass through unchanged, "." or "," is turned
    ''' into separatoreDecimale, and every other character is blocked. It needs e.Text to hold at
    ''' least one character and tests only the first one; Char.IsNumber also accepts non-ASCII
    ''' numeric characters.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim c As TextBox = CType(sender, TextBox)
            ' The selection is saved first because assigning c.Text below resets it.
            Dim pos As Integer = c.SelectionStart, lun As Integer = c.SelectionLength
            ' Example with separatoreDecimale ",": the text is "3.5" with the caret at 3, and the
            ' user types ".". Replace gives "3,5", the empty selection at 3 becomes ",", and the
            ' result is "3,5," with the caret at 4. Only the typed character is replaced, so
            ' existing separators of the other kind stay.
            c.Text = Replace(c.Text, e.Text, separatoreDecimale)
            c.Select(pos, lun)
            c.SelectedText = separatoreDecimale
            c.CaretIndex = pos + separatoreDecimale.Length
            ' Marking the event handled stops the raw "." or "," from also being inserted.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

#End Region

End Class
