' Splash window that shows the version, the licence text and the licensed user's name; the public
' flag, set before loading, picks a shorter layout or a taller one whose OK area and Escape key
' close it.
Imports System.Windows
Imports System.Windows.Input

Public Class splashScreenWnd

    ''' <summary>
    ''' Read in the Loaded and KeyDown handlers, so it must be set before the window loads.
    ''' </summary>
    Public bDaProgramma As Boolean = False

    Private Sub splashScreen_Loaded(sender As Object, e As RoutedEventArgs) Handles splashScreen.Loaded

        labTitolo.Content = "IXDEZA ver. " & version & strLicense

        ' Without a registered licence there is no Software node and no name to show.
        If xmlLicense.FindChild("Software") IsNot Nothing Then labUtente.Text = xmlLicense.FindChild("Software").GetChildContent("Name")

        If Not bDaProgramma Then
            Me.Height = 495
            gridOk.Visibility = Visibility.Hidden
        Else
            Me.Height = 530
            gridOk.Visibility = Visibility.Visible
        End If

    End Sub


    Private Sub splashScreen_KeyDown(sender As Object, e As KeyEventArgs) Handles splashScreen.KeyDown

        If Keyboard.IsKeyDown(Key.Escape) And bDaProgramma Then

            'chiude il programma
            Close()

        End If

    End Sub

    Private Sub gridOk_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles gridOk.MouseDown

        If e.LeftButton Then
            Me.Close()
        End If

    End Sub

End Class
