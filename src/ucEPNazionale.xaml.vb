' Displays an energy-performance result: impostaEP sets the class, value and unit texts, toggles
' the NZEB marker and shows at most one class arrow. Each call resets every arrow, so the control
' can be updated repeatedly.
Option Compare Text
Imports System.Windows.Controls
Public Class ucEPNazionale :Inherits System.Windows.Controls.UserControl
   Private Sub ucEPNazionale_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
   End Sub
   Public Sub impostaEP(sClasse As String, sEPglnr As String, sEPglnr_UM As String, bNZEB As Boolean)
      ' Len returns 0 for Nothing as well as for an empty string, so both collapse the class
      ' label.
      If Len(sClasse) > 0 Then
         Classe.Text = sClasse
         Classe.Visibility = Windows.Visibility.Visible
      Else
         Classe.Visibility = Windows.Visibility.Collapsed
      End If

      EPglnr.Text = sEPglnr
      EPglnr_UM.Text = sEPglnr_UM
      EPglnr_UM.Visibility = Windows.Visibility.Visible
      ' Hidden, unlike Collapsed, keeps the NZEB marker's layout space when it is not shown.
      NZEB.Visibility = IIf(bNZEB, Windows.Visibility.Visible, Windows.Visibility.Hidden)

      ' Every arrow is collapsed first, so the arrow set by an earlier call does not stay visible.
      ArrowA4.Visibility = Windows.Visibility.Collapsed
      ArrowA3.Visibility = Windows.Visibility.Collapsed
      ArrowA2.Visibility = Windows.Visibility.Collapsed
      ArrowA1.Visibility = Windows.Visibility.Collapsed
      ArrowB.Visibility = Windows.Visibility.Collapsed
      ArrowC.Visibility = Windows.Visibility.Collapsed
      ArrowD.Visibility = Windows.Visibility.Collapsed
      ArrowE.Visibility = Windows.Visibility.Collapsed
      ArrowF.Visibility = Windows.Visibility.Collapsed
      ArrowG.Visibility = Windows.Visibility.Collapsed

      ' Option Compare Text makes these tests case-insensitive, so "a4" also shows ArrowA4. A
      ' class outside these ten codes leaves every arrow collapsed while its text still shows.
      If sClasse = "A4" Then ArrowA4.Visibility = Windows.Visibility.Visible
      If sClasse = "A3" Then ArrowA3.Visibility = Windows.Visibility.Visible
      If sClasse = "A2" Then ArrowA2.Visibility = Windows.Visibility.Visible
      If sClasse = "A1" Then ArrowA1.Visibility = Windows.Visibility.Visible
      If sClasse = "B" Then ArrowB.Visibility = Windows.Visibility.Visible
      If sClasse = "C" Then ArrowC.Visibility = Windows.Visibility.Visible
      If sClasse = "D" Then ArrowD.Visibility = Windows.Visibility.Visible
      If sClasse = "E" Then ArrowE.Visibility = Windows.Visibility.Visible
      If sClasse = "F" Then ArrowF.Visibility = Windows.Visibility.Visible
      If sClasse = "G" Then ArrowG.Visibility = Windows.Visibility.Visible

   End Sub
End Class
