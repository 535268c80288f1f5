' Shows and edits the stored APE certificate data for one building or zone, identified by
' guidElemento. On Loaded it looks in xmlAPEStampa for the matching APE_Stampa node. If one
' exists, it reads that node; if not, it resets the fields. Both paths then refresh from the
' Calcolo_11300 results. Groups of toggle options are kept to one selection each by paired
' Checked/Unchecked handlers, with bCarica as a re-entrancy guard, and a text-input filter limits
' fields to digits and the decimal separator. Option Compare Text makes the plain = string
' comparisons below case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports Chilkat
Imports C1.WPF
Imports C1.WPF.FlexGrid
Imports System.Data.OleDb
Partial Public Class ucAPE
    Inherits UserControl

    ''' <summary>
    ''' Must be set before the control loads: 0 gives the element type "Edificio", 1 gives "Zona",
    ''' and any other value, including the default -1, passes an empty type to Aggiorna.
    ''' </summary>
    Public tipoElemento As Int32 = -1
    ''' <summary>
    ''' Key used on load to find the stored certificate by its guid attribute; it is also handed to
    ''' mAltro and to Aggiorna.
    ''' </summary>
    Public guidElemento As String
    Public descrElemento As String
    ' Read from the results or the stored certificate, written back under Dati_Aggiuntivi.
    Private suACS, suIlluminazione, suTrasporto, suVentilazione, etaIlluminazione, ee_esportata As Double
    Private epglnrenrifStandard As String
    Private chkCombinatoER As Boolean
    ''' <summary>
    ''' Guard flag: while it is True every option handler returns at once, so a handler that clears
    ''' sibling options does not have their Unchecked handlers pick a fallback in return.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' On load this instance is discarded and replaced by the ape2015 node of the matching
    ''' certificate, or left Nothing when none is stored.
    ''' </summary>
    Dim xmlAPE As New Chilkat.Xml()
    ''' <summary>
    ''' Fourteen energy-source keys in fixed order, ending with the catch-all "altro".
    ''' </summary>
    Dim garraycombustibili() As String = {"energiaElettricaRete", "gasNaturale", "gpl", "carbone", "gasolioOlioCombustibile", "biomasseSolide", "biomasseLiquide", "biomasseGassose", "solareFotovoltaico", "solareTermico", "eolico", "teleriscaldamento", "teleraffrescamento", "altro"}

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucAPE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim elemento As String = ""
        bCarica = False
        inizializza()
        xmlAPE = Nothing
        ' Searches xmlAPEStampa for the APE_Stampa node whose guid attribute equals guidElemento;
        ' the result is Nothing when no certificate has been saved for this element.
        xmlAPE = xmlAPEStampa.SearchForAttribute(xmlAPEStampa, "APE_Stampa", "guid", guidElemento)
        mAltro.GuidCorrente = guidElemento
        If tipoElemento = 0 Then
            elemento = "Edificio"
        ElseIf tipoElemento = 1 Then
            elemento = "Zona"
        End If
        ' A stored certificate is read into the fields, otherwise the fields are reset; both paths
        ' end with the same Aggiorna call on the first Edificio of the results.
        If Not xmlAPE Is Nothing Then
            xmlAPE = XMLPointerToPath(xmlAPE, "ape2015")
            LeggiApe()
            Aggiorna(elemento, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        Else
            resettaDati()
            Aggiorna(elemento, XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio"), guidElemento)
        End If
    End Sub

    ''' <summary>
    ''' The residential and non-residential options form a complementary pair: checking one clears
    ''' the other and unchecking one checks the other, so exactly one stays selected. No guard is
    ''' needed, because setting IsChecked to the value it already has raises no further event, which
    ''' ends the echo.
    ''' </summary>
    Private Sub optResidenziale_Checked(sender As Object, e As RoutedEventArgs) Handles optResidenziale.Checked
        If Not bCarica Then
            optNonResidenziale.IsChecked = False
        End If
    End Sub

    Private Sub optResidenziale_Unchecked(sender As Object, e As RoutedEventArgs) Handles optResidenziale.Unchecked
        If Not bCarica Then
            optNonResidenziale.IsChecked = True
        End If
    End Sub

    Private Sub optNonResidenziale_Checked(sender As Object, e As RoutedEventArgs) Handles optNonResidenziale.Checked
        If Not bCarica Then
            optResidenziale.IsChecked = False
        End If
    End Sub

    Private Sub optNonResidenziale_Unchecked(sender As Object, e As RoutedEventArgs) Handles optNonResidenziale.Unchecked
        If Not bCarica Then
            optResidenziale.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Raises bCarica while clearing the other two options so that their Unchecked handlers do not
    ''' select a fallback, then lowers it again.
    ''' </summary>
    Private Sub optOggetto1_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto1.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto2.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking the first option by hand falls back to the second; the second's own Checked
    ''' handler then runs unguarded and clears the third.
    ''' </summary>
    Private Sub optOggetto1_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto1.Unchecked
        If Not bCarica Then
            optOggetto2.IsChecked = True
            optOggetto3.IsChecked = False
        End If
    End Sub

    Private Sub optOggetto2_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto2.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto3.IsChecked = False
            bCarica = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking the second or the third option falls back to the first. For example, unchecking
    ''' option 3 checks option 1, whose Checked handler clears options 2 and 3, so one option is
    ''' still selected.
    ''' </summary>
    Private Sub optOggetto2_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto2.Unchecked
        If Not bCarica Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub

    Private Sub optOggetto3_Checked(sender As Object, e As RoutedEventArgs) Handles optOggetto3.Checked
        If Not bCarica Then
            bCarica = True
            optOggetto1.IsChecked = False
            optOggetto2.IsChecked = False
            bCarica = False
        End If
    End Sub

    Private Sub optOggetto3_Unchecked(sender As Object, e As RoutedEventArgs) Handles optOggetto3.Unchecked
        If Not bCarica Then
            optOggetto1.IsChecked = True
            optOggetto2.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Options 1 to 5 behave alike: checking one clears the other five under the bCarica guard,
    ''' then empties and disables txtAltro, which only option 6 uses.
    ''' </summary>
    Private Sub optMotivazione1_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione1.Checked
        If Not bCarica Then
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
    ''' Unchecking option 1 falls back to option 2; unchecking any of options 2 to 6 falls back to
    ''' option 1. The fallback's Checked handler then runs unguarded, clears the remaining options
    ''' and empties txtAltro.
    ''' </summary>
    Private Sub optMotivazione1_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione1.Unchecked
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
        If Not bCarica Then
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
    ''' Option 6 is the free-text choice: unlike the other five, it enables txtAltro without
    ''' emptying it.
    ''' </summary>
    Private Sub optMotivazione6_Checked(sender As Object, e As RoutedEventArgs) Handles optMotivazione6.Checked
        If Not bCarica Then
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
    ''' Setting option 1 first already empties txtAltro through option 1's Checked handler, before
    ''' the lines below run.
    ''' </summary>
    Private Sub optMotivazione6_Unchecked(sender As Object, e As RoutedEventArgs) Handles optMotivazione6.Unchecked
        If Not bCarica Then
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
    ''' Suited to a text-input preview event, since it takes TextCompositionEventArgs; it is not
    ''' attached to a control in this class. Digits pass through, a typed dot or comma is turned
    ''' into separatoreDecimale, and every other character, minus included, is rejected by marking
    ''' the event handled.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        'Fa accettare solo valori numerici alla voce di testo specificata
        ' ( colui che modifica dovrà preoccuparsi di verificare eventuali
        ' valori negativi )
        If Char.IsNumber(e.Text, 0) Then
            ' Char.IsNumber also accepts numeric characters outside 0-9, so those pass too.
            e.Handled = False
        ElseIf (e.Text = ".") Or (e.Text = ",") Then
            ' Example with separatoreDecimale ",": box text "3", caret at 1, the user types "." →
            ' Replace finds no "." so the text stays "3", the caret is restored to (1,0),
            ' SelectedText inserts "," to give "3,", and the caret moves to 2.
            Dim box As TextBox = sender
            ' The selection is saved before Text is reassigned, so the caret and any selected run
            ' can be restored at the point where the user was typing.
            Dim pos As Integer = box.SelectionStart
            Dim lung As Integer = box.SelectionLength
            ' Copies of the typed character already in the text are converted as well, e.g. "1.2"
            ' becomes "1,2" when the separator is a comma.
            box.Text = Replace(box.Text, e.Text, separatoreDecimale)
            box.Select(pos, lung)
            ' Replaces the selected run, or inserts at the caret when nothing is selected, then
            ' the next line puts the caret right after the inserted separator.
            box.SelectedText = separatoreDecimale
            box.Select(pos + separatoreDecimale.Length, 0)
            ' Marked handled so the raw dot or comma is not inserted as well; the separator has
            ' already been placed by hand.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub
End Class
