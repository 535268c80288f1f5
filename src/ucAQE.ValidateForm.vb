' Validates the two date boxes: it clears old messages, resets their colours, then flags each box
' without a slash with a message and a salmon background.
Option Compare Text

Imports IXDEZA.mFunzioni
Imports IXDEZA.mVariabili
Imports IXDEZA.mConstant
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MaterialDesignThemes.Wpf


Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    Public Function ValidateForm() As Boolean
        Dim bError As Boolean = False

        ucMsg.CancellaMessaggi()

        ' Resetting first means a box corrected since the last call loses its mark.
        txtData.Background = Brushes.White
        txtValidita.Background = Brushes.White

        ' Any slash passes; empty text fails.
        If InStr(1, txtData.Text, "/") = 0 Then
            ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!")
            txtData.Background = Brushes.Salmon
            bError = True
        End If
        If InStr(1, txtValidita.Text, "/") = 0 Then
            ucMsg.NuovoMessaggio(0, "Data non valida! Inserire la data con questo formato: gg/mm/aaaa!")
            txtValidita.Background = Brushes.Salmon
            bError = True
        End If

        ' True means a box failed.
        Return bError
    End Function

End Class
