' User control working on the Chilkat.Xml element held in xmlElemento. Salva calls Applica, which
' returns True only when ValidateForm finds that mFunctionXml.SiamoInZonaNC rejects nothing. Only
' then does Salva post a confirmation through mVariabili.ucMsg.
Imports System.Windows
Imports System.Windows.Controls
Imports Chilkat

Partial Public Class ucApportiInterniDinamico
    Inherits UserControl

    ''' <summary>
    ''' Starts as an empty Chilkat.Xml; ValidateForm passes it to SiamoInZonaNC as it stands.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml

    Sub New()
        ' The InitializeComponent() call is required for a WPF application.
        InitializeComponent()
    End Sub

    Private Sub ucApportiInterniDinamico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Private Sub resetta()
    End Sub

    Private Function ValidateForm() As Boolean
        Dim errors = 0

        ' Se uno dei nessi è in zona non climatizzata
        If mFunctionXml.SiamoInZonaNC(xmlElemento) Then errors += 1

        ' Resetto i messaggi
        mVariabili.ucMsg.CancellaMessaggi()

        ' Messages are cleared before the result is returned, whether the check passed or failed.
        Return errors = 0
    End Function
    Sub Salva()
        If Applica() Then
            mVariabili.ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub
    Function Applica() As Boolean
        Applica = False
        If ValidateForm() Then
            Applica = True
        End If
    End Function
    Function Azzera() As Boolean
        resetta()
        ' Assigning Nothing to a Boolean gives False, so Azzera returns False.
        Azzera = Nothing
    End Function
End Class
