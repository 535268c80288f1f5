' Edits one recovery-generator entry held in a Chilkat XML node. On load it fills the usage combo
' with three fixed entries and the recovery combo with matching generators from
' xmlRiscAcs_Generazione, clears the form, then fills the fields from xmlGenera when that is set.
' Salva runs the checks through Applica and, only if they all pass, writes the fields as child
' nodes of the node it receives. The usage combo index is always one less than the stored Codice.
Option Compare Text
Imports System.Windows.Controls
Imports IXDEZA.mGlobalFunctions
Imports IXDEZA.mFunctionXml
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Logica di interazione per ucGeneratoreRecuperoPDC.xaml
''' </summary>
Public Class ucGeneratoreRecuperoPDC

    Public xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Description as loaded by caricaDati. Under Option Compare Text the comparison in
    ''' ValidateForm ignores case, so changing "Caldaia" to "CALDAIA" skips the uniqueness check.
    ''' </summary>
    Dim oldDesc As String

    Private Sub ucGeneratoreRecuperoPDC_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The combos are filled before caricaDati so the loaded usage index and recovery text have
        ' items to match.
        popolaCombo()
        resettaDati()
        If Not xmlGenera Is Nothing Then
            caricaDati()
        End If
    End Sub

    Private Sub cboRecuperoPdC_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRecuperoPdC.SelectionChanged

    End Sub

    Private Sub btnRefreshRecuperoPdC_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshRecuperoPdC.Click
        RefreshComboRecuperoPdC()
    End Sub

    Private Sub popolaCombo()

        'UTILIZZO
        cboUtilizzo.Items.Clear()
        ' Only the first three entries of gArrayUtilizzoGeneratore are shown, and each one's
        ' position plus one is the stored Codice.
        For i As Integer = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next

        RefreshComboRecuperoPdC()

    End Sub

    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboRecuperoPdC.SelectedIndex = -1
    End Sub

    Private Sub RefreshComboRecuperoPdC()
        Dim xNodeG As Chilkat.Xml
        If Not xmlRiscAcs_Generazione Is Nothing Then
            ' The shown text is kept before clearing so that the same description can be
            ' reselected if it is still in the rebuilt list.
            Dim SelText As String = Me.cboRecuperoPdC.Text
            Me.cboRecuperoPdC.Items.Clear()
            For j% = 0 To xmlRiscAcs_Generazione.NumChildren - 1
                xNodeG = xmlRiscAcs_Generazione.GetChild(j)
                ' Only generators whose Tipo code is 4 and whose heating circuit type code is 2
                ' are offered.
                If LoadNum(XMLValueFromPath(xNodeG, "Tipo|Codice")) = 4 _
                AndAlso LoadNum(XMLValueFromPath(xNodeG, "Riscaldamento|Tipo_Circuito|Codice")) = 2 Then
                    Me.cboRecuperoPdC.Items.Add(XMLValueFromPath(xNodeG, "Descrizione"))
                End If
            Next
            Me.cboRecuperoPdC.SelectedIndex = -1
            Me.cboRecuperoPdC.SelectedValue = SelText
        End If
    End Sub

    Private Sub caricaDati()
        Dim xNodeG As Chilkat.Xml = xmlGenera
        ' A node with no children leaves the cleared form unchanged.
        If xNodeG.NumChildren = 0 Then Exit Sub

        oldDesc = XMLValueFromPath(xNodeG, "Descrizione")
        txtDescrizione.Text = oldDesc
        'generatore combustione
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xNodeG, "Utilizzo|Codice")) - 1
        cboRecuperoPdC.Text = XMLValueFromPath(xNodeG, "Sottosistema_Recupero")

        xNodeG = Nothing
    End Sub

    Private Function ValidateForm() As Boolean

        ' True means at least one check failed. Every check runs, so all messages and highlights
        ' appear together.
        Dim bErr As Boolean = False
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        ' Restores the grey border and default thickness, undoing the salmon highlight left by an
        ' earlier failed run.
        cboUtilizzo.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboRecuperoPdC.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboRecuperoPdC.ClearValue(Control.BorderThicknessProperty)

        Dim descrizione As String = Trim(txtdescrizione.Text)
        If descrizione = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtdescrizione.Background = Brushes.Salmon
            bErr = True
        End If
        'Modifica 18/10/2018
        If (oldDesc <> txtdescrizione.Text) Then
            If Not xml_check_descrizioneGenerazione(descrizione, xmlGenera.GetAttrValue("guid")) Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                bErr = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New System.Windows.Thickness(4)
            bErr = True
        End If

        If cboRecuperoPdC.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare la PdC con motore endotermico da cui recuperare!")
            cboRecuperoPdC.BorderBrush = Brushes.Salmon
            cboRecuperoPdC.BorderThickness = New System.Windows.Thickness(4)
            bErr = True
        End If


        Return bErr

    End Function

    Private Sub SalvaXMLRecupero(ByVal xNodeG As Chilkat.Xml)

        xNodeG.NewChild("Descrizione", Me.txtDescrizione.Text)
        Dim xNodoSistema As Chilkat.Xml = xNodeG.NewChild("Utilizzo", vbNullString)
        ' Index 0 is written as "1", the inverse of the minus one applied in caricaDati.
        xNodoSistema.NewChild("Codice", CStr(cboUtilizzo.SelectedIndex + 1))
        xNodoSistema.NewChild("Descrizione", cboUtilizzo.Text)
        xNodeG.NewChild("Sottosistema_Recupero", cboRecuperoPdC.Text)

    End Sub

    Public Sub Salva(ByVal xmlGen As Chilkat.Xml)
        If Applica() Then
            SalvaXMLRecupero(xmlGen)
        End If
    End Sub

    Public Function Applica() As Boolean
        Dim bErr As Boolean = False

        ' ValidateForm returns True on errors, so the result is inverted here and Applica returns
        ' True only when every check passed.
        If Not ValidateForm() Then
            bErr = True
        End If

        Return bErr

    End Function

    Public Sub Azzera()
        ' Clears the fields only; the combo items stay as they were filled at load.
        resettaDati()
    End Sub

End Class
