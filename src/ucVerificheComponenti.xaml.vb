' Drives a WPF panel of component checks: transmittance, mass, periodic transmittance and the
' hygrometric pair of surface and interstitial checks. Switching a check's toggle on raises a
' ByRef event so the host fills in the measured value. A matching *Click routine then looks up a
' limit, compares through VerificaLimiti and shows a verdict text plus a green, red or yellow
' icon. The mass and periodic limits come from the Chilkat XML table for the current id_procedura.
' Those two checks stop early when lblIrradianza reads "Non richiesta", so VerificaDaIrradianza
' must have run first. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls

Public Class ucVerificheComponenti
    ''' <summary>
    ''' Each Leggi* event passes its argument ByRef so a host handler can write the value back; with
    ''' no handler attached the local keeps its default, 0 or False.
    ''' </summary>
    Public Event LeggiTrasmittanza(ByRef trasm As Double)
    Public Event LeggiMassa(ByRef Massa As Double)
    Public Event LeggiTPeriodica(ByRef TPeriodica As Double)
    Public Event LeggiVerificheIgro(ByRef Vcs As Boolean, ByRef Vcint As Boolean)
    ''' <summary>
    ''' Both events carry the hygrometric toggle's state so the host can show or hide and prepare
    ''' the related tab.
    ''' </summary>
    Public Event MostraNascondiTAB(mostra As Boolean)
    Public Event InizializzaVIgro(mostra As Boolean)
    ''' <summary>
    ''' Passed to VerificaLimTrasmittanza as the component type, so the host must set it before the
    ''' transmittance toggle is checked.
    ''' </summary>
    Public tpComponente As String

    Private Sub tglTrasmittanza_Checked(sender As Object, e As RoutedEventArgs) Handles tglTrasmittanza.Checked
        Dim t As Double
        RaiseEvent LeggiTrasmittanza(t)
        ' The Double is implicitly converted to text for display, and tglTrasmittanzaClick later
        ' parses it back with LoadNum, so the label is the only place the value is kept.
        lblT.Text = t
        ' Evaluation must follow the label assignment, because the check reads its input from
        ' lblT.Text rather than from t.
        tglTrasmittanzaClick()
    End Sub

    Private Sub tglTrasmittanza_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglTrasmittanza.Unchecked
        tglTrasmittanzaClick()
    End Sub

    Private Sub tglMassa_Checked(sender As Object, e As RoutedEventArgs) Handles tglMassa.Checked
        Dim Massa As Double
        RaiseEvent LeggiMassa(Massa)
        ' The mass is stored as label text, and TglMassaClick passes that text on to VerificaMassa
        ' as its Double argument.
        lblMassa.Text = Massa
        TglMassaClick()
    End Sub

    Private Sub tglMassa_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglMassa.Unchecked
        TglMassaClick()
    End Sub

    Private Sub tglTPeriodica_Checked(sender As Object, e As RoutedEventArgs) Handles tglTPeriodica.Checked
        Dim t As Double
        RaiseEvent LeggiTPeriodica(t)
        ' Same pattern as transmittance: the label holds the value that VerificaSfasamento later
        ' receives.
        lblTP.Text = t
        tglTPeriodicaClick()
    End Sub

    Private Sub tglTPeriodica_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglTPeriodica.Unchecked
        tglTPeriodicaClick()

    End Sub

    ''' <summary>
    ''' A new orientation changes which limits apply, so all three numeric checks are rerun; each
    ''' one only recomputes if its own toggle is checked.
    ''' </summary>
    Private Sub cboVerificaCome_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVerificaCome.SelectionChanged
        tglTrasmittanzaClick()
        TglMassaClick()
        tglTPeriodicaClick()
    End Sub

    Private Sub tglVIgrometrica_Checked(sender As Object, e As RoutedEventArgs) Handles tglVIgrometrica.Checked
        tglVigrometricaClicK()
    End Sub
    Private Sub tglVIgrometrica_Unchecked(sender As Object, e As RoutedEventArgs) Handles tglVIgrometrica.Unchecked
        tglVigrometricaClicK()
    End Sub

    Public Sub Inizializza(tag_c As String)
        ' Rows are collapsed by giving them zero height instead of removing them. Because of
        ' Option Compare Text, "pavimenti" also matches. Any other tag changes nothing, so heights
        ' set by an earlier call stay as they were.
        Select Case tag_c
            Case "Trasparenti"
                grdVerifiche.RowDefinitions(3).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(4).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(7).Height = New GridLength(0)
            Case "Pavimenti"
                grdVerifiche.RowDefinitions(3).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(4).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(5).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(6).Height = New GridLength(0)
                grdVerifiche.RowDefinitions(7).Height = New GridLength(0)

        End Select
    End Sub

    ''' <summary>
    ''' The alert label appears only when mControllo.Irradianza is exactly 0. The result text is
    ''' "Verifica_Richiesta" only when the value is strictly above Lim_Irradianza, so a value equal
    ''' to the limit gives "Non richiesta". The return value is False on every path.
    ''' </summary>
    Public Function VerificaDaIrradianza() As Boolean

        If mControllo.Irradianza = 0 Then
            lblIrradianzaAlert.Visibility = Visibility.Visible
        Else lblIrradianzaAlert.Visibility = Visibility.Hidden
        End If

        If mControllo.Irradianza > Lim_Irradianza Then
            lblIrradianza.Text = "Verifica_Richiesta"

        Else
            lblIrradianza.Text = "Non richiesta"

        End If
        Return False
    End Function

    ''' <summary>
    ''' Rows 5 to 7 are the same rows Inizializza collapses for "Pavimenti", so passing True here
    ''' shows them again at 30 units each.
    ''' </summary>
    Public Sub VisualizzaVerificaIgrometrica(visualizza As Boolean)
        If visualizza Then
            grdVerifiche.RowDefinitions(5).Height = New GridLength(30)
            grdVerifiche.RowDefinitions(6).Height = New GridLength(30)
            grdVerifiche.RowDefinitions(7).Height = New GridLength(30)
        Else
            grdVerifiche.RowDefinitions(5).Height = New GridLength(0)
            grdVerifiche.RowDefinitions(6).Height = New GridLength(0)
            grdVerifiche.RowDefinitions(7).Height = New GridLength(0)
        End If
    End Sub

    ''' <summary>
    ''' Gives "Non richiesta", "Positiva" or "Negativa". Here a True result from VerificaLimiti(M,
    ''' massa) maps to "Negativa". ZonaClimatica "f" or "F" forces "Non richiesta" once the
    ''' procedure node is found.
    ''' </summary>
    Public Function VerificaMassa(giacitura As String, massa As Double) As String
        Dim M As String
        Dim Verifica As String
        Dim no_verifica As String
        If ZonaClimatica = "F" Then
            no_verifica = "No"
        End If
        ' The first lookup only fills lblMassaLim, so the limit is displayed even when the early
        ' return below skips the comparison.
        Dim Node As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Limiti|Raffrescamento")
        Dim ptr_Node As Chilkat.Xml = Node.SearchForAttribute(Node, "Procedura", "id_proc", id_procedura)
        ' If no Procedura element has id_proc equal to id_procedura, the check is reported as not
        ' required.
        If ptr_Node Is Nothing Then
            Return "Non richiesta"
        Else
            ptr_Node = XMLPointerToPath(ptr_Node, "Massa_Superficiale")
            If ptr_Node IsNot Nothing Then
                ptr_Node = ptr_Node.SearchForAttribute(ptr_Node, "Componente", "Giacitura", giacitura)
                If ptr_Node IsNot Nothing Then
                    M = LoadNum(ptr_Node.Content)
                    lblMassaLim.Text = M
                End If
            End If
            ' This depends on the text VerificaDaIrradianza last wrote; "Non richiesta" ends the
            ' check here, after the limit label has already been set.
            If lblIrradianza.Text = "Non richiesta" Then
                Verifica = "Non richiesta"
                Return Verifica
            End If
            If ZonaClimatica = "F" Then
                no_verifica = "No"
            End If

            ' The same path is resolved again from the table root, this time with the comparison.
            Dim Node_lrz As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Limiti|Raffrescamento")
            ptr_Node = Node_lrz.SearchForAttribute(Node_lrz, "Procedura", "id_proc", id_procedura)
            If ptr_Node Is Nothing Then
                Return "Non richiesta"
            Else
                ptr_Node = XMLPointerToPath(ptr_Node, "Massa_Superficiale")
                If ptr_Node IsNot Nothing Then
                    ptr_Node = ptr_Node.SearchForAttribute(ptr_Node, "Componente", "Giacitura", giacitura)
                    If ptr_Node IsNot Nothing Then
                        M = LoadNum(ptr_Node.Content)
                        lblMassaLim.Text = M
                        ' M is the string loaded from the node, and it is converted to match
                        ' VerificaLimiti's parameters.
                        If VerificaLimiti(M, massa) Then
                            Verifica = "Negativa"
                        Else
                            Verifica = "Positiva"
                        End If
                    Else
                        ' No Componente with a matching Giacitura means the limit does not apply
                        ' to this orientation, so the result is "Non richiesta".
                        no_verifica = "No"
                        Verifica = "Non richiesta"
                    End If
                Else
                    no_verifica = "No"
                End If
                ' This applies last so that zone F overrides any Positiva or Negativa set above.
                ' Example: with ZonaClimatica "f" and a limit found, the result is still "Non
                ' richiesta".
                If no_verifica = "No" Then
                    Verifica = "Non richiesta"
                End If
            End If
            Return Verifica
        End If

    End Function

    ''' <summary>
    ''' Maps the orientation combo index to the text of cboVerificaCome. Indexes 3 to 7 clear the
    ''' text, and an index outside 0 to 7 leaves testo as Nothing.
    ''' </summary>
    Public Sub AssegnaGiacituraXVerifica(cbogiacituraSelectedIndex As Integer)
        Dim testo As String
        Select Case cbogiacituraSelectedIndex
            Case 0 'verticale verso esterno
                testo = "Verticale verso l'esterno o verso locali non riscaldati"
            Case 3 'verticale verso edificio
                testo = ""
            Case 2 'pavimento verso l'esterno
                testo = "Pavimento verso l'esterno o verso locali non riscaldati"
            Case 1 'copertura
                testo = "Copertura"
            Case 4 'Pav. verso il Terreno
                testo = ""
            Case 5 'pav.su locali non risc.
                testo = ""
            Case 7 'soffitto su locali non risc.
                testo = ""
            Case 6 'copertura verso edificio
                testo = ""
        End Select
        cboVerificaCome.Text = testo
    End Sub

    ''' <summary>
    ''' The yellow icon is hidden on entry and never shown, so the surface check only ever shows
    ''' green, red or no icon.
    ''' </summary>
    Private Sub tglCondensaSup(vcs As Boolean)
        icoIgroSGreen.Visibility = Visibility.Hidden
        icoIgroSred.Visibility = Visibility.Hidden
        icoIgroSYellow.Visibility = Visibility.Hidden
        ' IsChecked is a nullable Boolean; an unset value counts as unchecked and takes the "Non
        ' richiesta" branch.
        If tglVIgrometrica.IsChecked Then
            EllIgroS.Visibility = Visibility.Visible
            If vcs Then
                lblVSuperificiale.Text = "Positiva"
                icoIgroSGreen.Visibility = Visibility.Visible
                icoIgroSred.Visibility = Visibility.Hidden
            Else
                lblVSuperificiale.Text = "Negativa"
                icoIgroSGreen.Visibility = Visibility.Hidden
                icoIgroSred.Visibility = Visibility.Visible

            End If
        Else
            EllIgroS.Visibility = Visibility.Hidden
            icoIgroSGreen.Visibility = Visibility.Hidden
            icoIgroSred.Visibility = Visibility.Hidden
            lblVSuperificiale.Text = "Non richiesta"

        End If
    End Sub

    ''' <summary>
    ''' The green icon is not reset on entry, but both branches set it explicitly, so its state
    ''' still follows vcint.
    ''' </summary>
    Private Sub tglCondensaInterstiziale(vcint As Boolean)

        icoIgroIRed.Visibility = Visibility.Hidden
        icoIgroIYellow.Visibility = Visibility.Hidden
        If tglVIgrometrica.IsChecked Then
            EllIgroI.Visibility = Visibility.Visible

            If vcint Then
                lblVInterstiziale.Text = "Positiva"
                icoIgroIGreen.Visibility = Visibility.Visible
                icoIgroIRed.Visibility = Visibility.Hidden
            Else
                lblVInterstiziale.Text = "Negativa"
                icoIgroIGreen.Visibility = Visibility.Hidden
                icoIgroIRed.Visibility = Visibility.Visible

            End If
        Else
            EllIgroI.Visibility = Visibility.Hidden
            icoIgroIGreen.Visibility = Visibility.Hidden
            icoIgroIRed.Visibility = Visibility.Hidden
            lblVInterstiziale.Text = "Non richiesta"
        End If
    End Sub

    ''' <summary>
    ''' The limit text comes from VerificaLimTrasmittanza and both label texts go through LoadNum.
    ''' Here a True result from VerificaLimiti means "Positiva".
    ''' </summary>
    Public Sub tglTrasmittanzaClick()
        icoTrasmGreen.Visibility = Visibility.Hidden
        icoTrasmRed.Visibility = Visibility.Hidden
        icoTrasmYellow.Visibility = Visibility.Hidden
        If tglTrasmittanza.IsChecked Then
            EllTrasm.Visibility = Visibility.Visible
            lblT.Visibility = Visibility.Visible
            lblTMin.Visibility = Visibility.Visible
            lblTLim.Visibility = Visibility.Visible
            ' SelectedItem is handed over as the orientation, so the combo's items must convert to
            ' the text the limit lookup expects.
            lblTLim.Text = VerificaLimTrasmittanza(tpComponente, cboVerificaCome.SelectedItem, ZonaClimatica)
            If VerificaLimiti(LoadNum(lblTLim.Text), LoadNum(lblT.Text)) Then
                lblVTrasm.Text = "Positiva"
                icoTrasmGreen.Visibility = Visibility.Visible
                icoTrasmRed.Visibility = Visibility.Hidden
            Else
                lblVTrasm.Text = "Negativa"
                icoTrasmGreen.Visibility = Visibility.Hidden
                icoTrasmRed.Visibility = Visibility.Visible
            End If
        Else
            EllTrasm.Visibility = Visibility.Hidden
            lblT.Visibility = Visibility.Hidden
            lblTMin.Visibility = Visibility.Hidden
            lblTLim.Visibility = Visibility.Hidden
            ' The value and limit texts are cleared on uncheck, so checking again always asks the
            ' host for a fresh value.
            lblT.Text = Nothing
            lblTLim.Text = Nothing

            lblVTrasm.Text = "Non richiesta"

        End If

    End Sub

    ''' <summary>
    ''' Runs the mass check and picks the icon from the verdict text. Any text other than the three
    ''' known verdicts also shows the yellow icon.
    ''' </summary>
    Public Sub TglMassaClick()
        icoMassaGreen.Visibility = Visibility.Hidden
        icoMassaRed.Visibility = Visibility.Hidden
        icoMassaYellow.Visibility = Visibility.Hidden
        If tglMassa.IsChecked Then
            EllMassa.Visibility = Visibility.Visible
            lblMassa.Visibility = Visibility.Visible
            lblMassaMax.Visibility = Visibility.Visible
            lblMassaLim.Visibility = Visibility.Visible
            ' lblMassa.Text is converted to Double for VerificaMassa, so this relies on the
            ' Checked handler having filled the label first.
            lblVMassa.Text = VerificaMassa(cboVerificaCome.SelectedItem, lblMassa.Text)
            Select Case lblVMassa.Text
                Case "Non richiesta"
                    icoMassaGreen.Visibility = Visibility.Hidden
                    icoMassaYellow.Visibility = Visibility.Visible
                    icoMassaRed.Visibility = Visibility.Hidden
                    lblMassa.Visibility = Visibility.Visible
                    ' For a check that is not required, the value and limit stay visible but the
                    ' label shown with them is hidden.
                    lblMassaMax.Visibility = Visibility.Hidden
                    lblMassaLim.Visibility = Visibility.Visible
                Case "Negativa"
                    icoMassaGreen.Visibility = Visibility.Hidden
                    icoMassaYellow.Visibility = Visibility.Hidden
                    icoMassaRed.Visibility = Visibility.Visible
                Case "Positiva"
                    icoMassaGreen.Visibility = Visibility.Visible
                    icoMassaYellow.Visibility = Visibility.Hidden
                    icoMassaRed.Visibility = Visibility.Hidden
                Case Else
                    icoMassaGreen.Visibility = Visibility.Hidden
                    icoMassaYellow.Visibility = Visibility.Visible
                    icoMassaRed.Visibility = Visibility.Hidden
            End Select
        Else
            EllMassa.Visibility = Visibility.Hidden
            lblMassa.Visibility = Visibility.Hidden
            lblMassaMax.Visibility = Visibility.Hidden
            lblMassaLim.Visibility = Visibility.Hidden
            lblMassa.Text = Nothing
            lblMassaLim.Text = Nothing
            lblVMassa.Text = "Non richiesta"
        End If
    End Sub

    ''' <summary>
    ''' Same structure as VerificaMassa, but using the Trasmittanza_Periodica node. Here a True
    ''' result from VerificaLimiti(TP, TrasmPer) maps to "Positiva".
    ''' </summary>
    Private Function VerificaSfasamento(giacitura As String, TrasmPer As Double) As String
        Dim TP As String
        Dim Verifica As String
        Dim no_verifica As String
        If ZonaClimatica = "F" Then
            no_verifica = "No"
        End If
        Dim Node As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Limiti|Raffrescamento")
        Dim ptr_Node As Chilkat.Xml = Node.SearchForAttribute(Node, "Procedura", "id_proc", id_procedura)
        If ptr_Node Is Nothing Then
            Return "Non richiesta"
        End If
        ptr_Node = XMLPointerToPath(ptr_Node, "Trasmittanza_Periodica")
        If ptr_Node IsNot Nothing Then
            ptr_Node = ptr_Node.SearchForAttribute(ptr_Node, "Componente", "Giacitura", giacitura)
            If ptr_Node IsNot Nothing Then
                TP = LoadNum(ptr_Node.Content)
                lblTPLim.Text = TP
            End If
        End If
        ' This relies on lblIrradianza having been set by VerificaDaIrradianza; the limit label is
        ' already filled at this point.
        If lblIrradianza.Text = "Non richiesta" Then
            Verifica = "Non richiesta"
            Return Verifica
        End If
        If ZonaClimatica = "F" Then
            no_verifica = "No"
        End If

        Dim Node_lrz As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Limiti|Raffrescamento")
        ptr_Node = Node_lrz.SearchForAttribute(Node_lrz, "Procedura", "id_proc", id_procedura)
        If ptr_Node Is Nothing Then
            Return "Non richiesta"
        End If
        ptr_Node = XMLPointerToPath(ptr_Node, "Trasmittanza_Periodica")
        If ptr_Node IsNot Nothing Then
            ptr_Node = ptr_Node.SearchForAttribute(ptr_Node, "Componente", "Giacitura", giacitura)
            If ptr_Node IsNot Nothing Then
                TP = LoadNum(ptr_Node.Content)
                lblTPLim.Text = TP

                If VerificaLimiti(TP, TrasmPer) Then
                    Verifica = "Positiva"
                Else
                    Verifica = "Negativa"

                End If
            Else
                no_verifica = "No"
                Verifica = "Non richiesta"

            End If
        Else
            no_verifica = "No"
        End If
        ' Zone F overrides any computed verdict, the same way as in VerificaMassa.
        If no_verifica = "No" Then
            Verifica = "Non richiesta"
        End If
        Return Verifica

    End Function

    ''' <summary>
    ''' Resets the panel to its starting state. Setting SelectedIndex first can raise
    ''' SelectionChanged and rerun the checks. Each toggle set to False from True raises its
    ''' Unchecked handler, which rewrites the verdict as "Non richiesta" and clears the texts.
    ''' </summary>
    Public Sub Azzeradati()
        cboVerificaCome.SelectedIndex = 0
        ' VerificaDaIrradianza then rewrites this text from mControllo.Irradianza, so the label is
        ' hidden at the end rather than left blank.
        lblIrradianza.Text = ""
        VerificaDaIrradianza()
        tglTrasmittanza.IsChecked = False
        lblT.Text = Nothing
        lblTLim.Text = Nothing
        lblT.Visibility = Visibility.Hidden
        lblTMin.Visibility = Visibility.Hidden
        lblTLim.Visibility = Visibility.Hidden

        tglMassa.IsChecked = False
        lblMassa.Text = Nothing
        lblMassaLim.Text = Nothing
        lblMassa.Visibility = Visibility.Hidden
        lblMassaMax.Visibility = Visibility.Hidden
        lblMassaLim.Visibility = Visibility.Hidden

        tglTPeriodica.IsChecked = False
        lblTP.Text = Nothing
        lblTPLim.Text = Nothing
        lblTP.Visibility = Visibility.Hidden
        lblTPMin.Visibility = Visibility.Hidden
        lblTPLim.Visibility = Visibility.Hidden
        ' Unchecking here goes through tglVigrometricaClicK, which also raises MostraNascondiTAB
        ' and InizializzaVIgro with False.
        tglVIgrometrica.IsChecked = False
        tglVIgrometrica.IsChecked = False
        lblIrradianza.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Runs the periodic transmittance check, following the same icon and visibility rules as
    ''' TglMassaClick.
    ''' </summary>
    Public Sub tglTPeriodicaClick()
        icoTPeriodicaGreen.Visibility = Visibility.Hidden
        icoTPeriodicared.Visibility = Visibility.Hidden
        icoTPeriodicaYellow.Visibility = Visibility.Hidden
        If tglTPeriodica.IsChecked Then
            EllTP.Visibility = Visibility.Visible
            lblTP.Visibility = Visibility.Visible
            lblTPMin.Visibility = Visibility.Visible
            lblTPLim.Visibility = Visibility.Visible
            ' lblTP.Text is converted to Double for VerificaSfasamento, so the label must already
            ' hold a number when the toggle is on.
            lblVTperiodica.Text = VerificaSfasamento(cboVerificaCome.SelectedItem, lblTP.Text)
            Select Case lblVTperiodica.Text
                Case "Non richiesta"
                    icoTPeriodicaGreen.Visibility = Visibility.Hidden
                    icoTPeriodicaYellow.Visibility = Visibility.Visible
                    icoTPeriodicared.Visibility = Visibility.Hidden
                    lblTP.Visibility = Visibility.Visible
                    lblTPMin.Visibility = Visibility.Hidden
                    lblTPLim.Visibility = Visibility.Visible
                Case "Negativa"
                    icoTPeriodicaGreen.Visibility = Visibility.Hidden
                    icoTPeriodicaYellow.Visibility = Visibility.Hidden
                    icoTPeriodicared.Visibility = Visibility.Visible
                Case "Positiva"
                    icoTPeriodicaGreen.Visibility = Visibility.Visible
                    icoTPeriodicaYellow.Visibility = Visibility.Hidden
                    icoTPeriodicared.Visibility = Visibility.Hidden
                Case Else
                    icoTPeriodicaGreen.Visibility = Visibility.Hidden
                    icoTPeriodicaYellow.Visibility = Visibility.Visible
                    icoTPeriodicared.Visibility = Visibility.Hidden
            End Select
        Else
            EllTP.Visibility = Visibility.Hidden
            lblTP.Visibility = Visibility.Hidden
            lblTPMin.Visibility = Visibility.Hidden
            lblTPLim.Visibility = Visibility.Hidden
            lblTP.Text = Nothing
            lblTPLim.Text = Nothing
            lblVTperiodica.Text = "Non richiesta"

        End If
    End Sub

    ''' <summary>
    ''' Refreshes both hygrometric results from the host without raising the tab events, so the host
    ''' can call it after its data changes.
    ''' </summary>
    Public Sub AggiornaverificaIgrometrica()
        Dim vcs, vcint As Boolean
        RaiseEvent LeggiVerificheIgro(vcs, vcint)

        tglCondensaSup(vcs)
        tglCondensaInterstiziale(vcint)
    End Sub
    ''' <summary>
    ''' Unlike AggiornaverificaIgrometrica, this also tells the host to show or hide and prepare the
    ''' hygrometric tab. It runs the same way on check and uncheck.
    ''' </summary>
    Public Sub tglVigrometricaClicK()
        Dim vcs, vcint As Boolean
        RaiseEvent LeggiVerificheIgro(vcs, vcint)

        tglCondensaSup(vcs)
        tglCondensaInterstiziale(vcint)
        RaiseEvent MostraNascondiTAB(tglVIgrometrica.IsChecked)
        RaiseEvent InizializzaVIgro(tglVIgrometrica.IsChecked)
    End Sub

End Class
