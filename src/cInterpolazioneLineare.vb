Option Compare Text
Option Explicit On

Public Class cInterpolazioneLineare

    Private m_limita_interpolazione As Boolean
    Private m_revert_values As Boolean
    Private m_valori As New Collection ' Collection contenente le coppie di valori

    Private Sub Class_Initialize()
        Call Clear()
    End Sub

    Public Sub AddItem(ByVal valoreX As Object, ByVal valoreY As Object)
        ' Each pair is stored as one "x;y" text. ResValue splits it on the semicolon and reads it
        ' with Val, which takes only a period as decimal separator.
        m_valori.Add(ReplaceComma(valoreX) & ";" & ReplaceComma(valoreY))
    End Sub

    ''' <summary>
    ''' Also resets both options to False, so set Xdescending and LimitToInterpolation after
    ''' clearing.
    ''' </summary>
    Public Sub Clear()
        m_valori = Nothing
        m_valori = New Collection

        m_limita_interpolazione = False
        m_revert_values = False
    End Sub

    Private Sub Class_Terminate()
        m_valori = Nothing
    End Sub

    Public Function ResValue(ByVal x As Object) As Object

        Dim r As Double(,)
        Dim LSup As Long
        Dim LInf As Long
        Dim L1 As Long ' punto 1 che sta sotto
        Dim L2 As Long ' punto 2 che sta sopra
        Dim i As Integer
        Dim item As Object, items
        Dim n As Long = m_valori.Count - 1

        ' Needs at least two points; with fewer, the result is Nothing. The search assumes x
        ' ascending along r after the optional reversal.
        If n >= 1 Then
            ReDim r(n, 1)
            If Not m_revert_values Then
                i = 0
                For Each item In m_valori
                    items = Split(item, ";")
                    r(i, 0) = Val(items(0))
                    r(i, 1) = Val(items(1))
                    i = i + 1
                Next
            Else
                ' Fills r from the end, so the last added point becomes r(0).
                i = n
                For Each item In m_valori
                    items = Split(item, ";")
                    r(i, 0) = Val(items(0))
                    r(i, 1) = Val(items(1))
                    i = i - 1
                Next
            End If
            ' limita il campo di interpolazione dal primo all'ultimo
            ' punto senza estrapolare il risultato
            ' (restituisce il primo oppure l'ultimo punto se si prova ad
            ' interpolare un punto par a quelli noti)
            If m_limita_interpolazione Then
                If x < r(0, 0) Then
                    x = r(0, 0)
                End If

                If x > r(n, 0) Then
                    x = r(n, 0)
                End If
            End If

            ' Trova i punti segmento in cui cadono le x
            If x < r(0, 0) Then
                LInf = 0
                LSup = 1
            ElseIf x > r(n, 0) Then
                LInf = n - 1
                LSup = n
            Else
                For L1 = 0 To n
                    If r(L1, 0) = x Then
                        ResValue = r(L1, 1)
                        Exit Function
                    ElseIf r(L1, 0) > x Then
                        LInf = L1
                        LSup = L1 - 1
                        Exit For
                    End If
                Next L1
            End If

            '   Restituisce il valore interpolato nel punto x
            ResValue = r(LInf, 1) + (r(LSup, 1) - r(LInf, 1)) * (x - r(LInf, 0)) / (r(LSup, 0) - r(LInf, 0))
        End If

    End Function

    ' Metodo usato per le curve dei compressori
    ' in questo caso le LOP hanno come prima coordinata la portata
    ' ma questa ogni volta puo essere posizionata una riga prima o dopo
    ' quindi l'interpolazione viene fatta partendo dalla fine o dall'inizio
    Private Function Interp(ByVal L1 As Long, ByVal L2 As Long, ByVal r As Double(,), ByVal x As Object) As Object
        Interp = r(L1, 1) + (r(L2, 1) - r(L1, 1)) * (x - r(L1, 0)) / (r(L2, 0) - r(L1, 0))
    End Function

    Public Sub Xdescending(ByVal vNewValue As Boolean)
        m_revert_values = vNewValue
    End Sub

    Public Sub LimitToInterpolation(ByVal vNewValue As Boolean)
        m_limita_interpolazione = vNewValue
    End Sub

End Class
