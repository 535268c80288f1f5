' Dialog that works out how thick one chosen layer must be for the whole structure to meet a typed
' transmittance limit. The caller fills the public fields, shows the dialog and then reads back
' Ok, riga and SpS. Loaded fills and preselects the material list. Applica does the calculation,
' and ControlloCampi checks, rounds and displays the result. Applica reads ArrMateriali, AI, Ae
' and the combo selection, so Loaded must have run first.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Xceed.Wpf

Public Class wndLimitaTrasmittanza

    ''' <summary>
    ''' Number of ArrMateriali entries that are read; the list must hold at least this many.
    ''' </summary>
    Public numMateriali As Integer
    Public limite As Single
    Public ArrMateriali As List(Of CMat)
    ''' <summary>
    ''' AI and Ae are both subtracted from the reciprocal of the limit in Applica.
    ''' </summary>
    Public AI As Single
    Public Ae As Single
    ''' <summary>
    ''' Set only when OK succeeds, together with riga (the chosen combo index) and SpS (the
    ''' displayed thickness).
    ''' </summary>
    Public Ok As Boolean
    Public riga As Integer
    Public SpS As Single


    Private Sub wndLimitaTrasmittanza_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then Me.DialogResult = False
    End Sub

    Private Sub wndLimitaTrasmittanza_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        For i = 0 To numMateriali - 1
            cboMateriali.Items.Add(ArrMateriali(i).Codice + " - " + ArrMateriali(i).Descrizione)
        Next

        ' Preselects the first material whose conductivity is above 0 and at most 0.05, otherwise
        ' index 0; with no materials nothing is selected.
        For i = 0 To numMateriali - 1
            If ArrMateriali(i).Conduttivita <= 0.05 And ArrMateriali(i).Conduttivita <> 0 Then
                cboMateriali.SelectedIndex = i
                Exit For
            Else
                cboMateriali.SelectedIndex = 0
            End If
        Next

        If Me.limite > 0 Then
            Me.txtLimite.Text = Me.limite.ToString("N03")
        End If

    End Sub

    ''' <summary>
    ''' Only the first character of the input is checked. A dot or comma is replaced by
    ''' common.separatoreDecimale at the caret, so either key gives the same separator.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then

            'Correzione per tastierino Num Lock
            Dim _txt As TextBox = CType(sender, TextBox)
            _txt.SelectedText = common.separatoreDecimale
            _txt.CaretIndex = _txt.SelectionStart + _txt.SelectionLength
            e.Handled = True

        Else
            e.Handled = True
        End If
    End Sub


    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click


        ' A zero from LoadNum counts as a missing limit, so Applica runs only after this check.
        If LoadNum(Me.txtLimite.Text) = 0 Then
            MessageBox.Show("Dato obbligatorio. Non è possibile proseguire.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Error)
            Me.txtLimite.Focus()
        Else
            If Applica() Then
                SpS = LoadNum(Me.txtSpessore.Text).ToString("N05")
                riga = Me.cboMateriali.SelectedIndex
                Me.Ok = True
                Me.DialogResult = True
            End If
        End If

    End Sub


    Private Sub btnApplica_Click(sender As Object, e As RoutedEventArgs) Handles btnApplica.Click

        If LoadNum(Me.txtLimite.Text) = 0 Then
            MessageBox.Show("Dato obbligatorio. Non è possibile proseguire.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Error)
            Me.txtLimite.Focus()
        Else
            Applica()
        End If

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Ok = False
        Me.DialogResult = False
    End Sub

    Private Sub cboMateriali_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMateriali.SelectionChanged

    End Sub

    Private Sub txtLimite_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtLimite.LostFocus
        ' Values above 6 only show a message; focus still moves on, and Applica can still run with
        ' that value.
        If CSng(LoadNum(Me.txtLimite.Text)) > 6 Then
            MessageBox.Show("Dato non corretto. Non è possibile proseguire.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Error)
            e.Handled = False
        End If
    End Sub

    Private Sub txtLimite_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLimite.TextChanged

    End Sub


    Private Function ControlloCampi(s As Single) As Boolean

        If s < 0 Then
            MessageBox.Show("I dati inseriti non permettono un corretto calcolo di questo spessore.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Error)
            Me.txtSpessore.Text = "0"
            Me.txtLimite.Focus()
            ControlloCampi = False
        Else
            ' Rounds up to the next hundredth: 0.1234 gives 13.33, which truncates to 13, so 0.13.
            ' Anything below 0.0001 becomes 0 and is rejected.
            s = Fix(s * 100 + 0.99) / 100
            If s = 0 Then
                MessageBox.Show("La trasmittanza termica richiesta è troppo alta per questa struttura.", "IXDEZA", MessageBoxButton.OK, MessageBoxImage.Error)
                Me.txtSpessore.Text = "0"
                Me.txtLimite.Focus()
                ControlloCampi = False
            Else
                Me.txtSpessore.Text = s.ToString("N05")
                ControlloCampi = True
            End If
        End If
    End Function

    Private Function Applica() As Boolean
        Applica = False
        Dim trasmta As Single
        Dim resist As Single
        Dim sommares As Single
        Dim s As Single

        trasmta = LoadNum(Me.txtLimite.Text)

        ' Total resistance allowed: limit 0.5, AI 0.13 and Ae 0.04 give 2 - 0.13 - 0.04 = 1.83. A
        ' zero limit leaves resist at 0 before Ae is taken off.
        If trasmta Then resist = (1 / trasmta) - Me.AI
        resist = resist - Me.Ae
        sommares = 0
        ' Adds the resistance of every other layer: 1/Conduttanza when that is nonzero, else
        ' Spessore/Conduttivita.
        For i = 1 To Me.numMateriali
            If i - 1 <> Me.cboMateriali.SelectedIndex Then
                If ArrMateriali(i - 1).Conduttanza Then
                    sommares = sommares + (1 / ArrMateriali(i - 1).Conduttanza)
                Else
                    sommares = sommares + (ArrMateriali(i - 1).Spessore / ArrMateriali(i - 1).Conduttivita)
                End If
            End If
        Next

        ' The chosen layer takes what is left: conductivity 0.04 and 1.0 remaining give s = 0.04.
        ' A negative s means the other layers alone already exceed the allowed resistance.
        If ArrMateriali(Me.cboMateriali.SelectedIndex).Conduttivita Then
            s = ArrMateriali(Me.cboMateriali.SelectedIndex).Conduttivita * (resist - sommares)
        Else
            s = ArrMateriali(Me.cboMateriali.SelectedIndex).Conduttanza * ArrMateriali(Me.cboMateriali.SelectedIndex).Spessore * (resist - sommares)
        End If

        If ControlloCampi(s) Then
            Applica = True
        End If

    End Function
End Class
