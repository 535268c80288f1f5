Imports System.Runtime.InteropServices

''' <summary>
''' Wraps a Windows mailslot. The listening handle is kept in hMyMailslot and must be released with
''' stopListen when the app closes.
''' </summary>
Public Class IPC

    Dim mvarListenning As Boolean

    Private _listenning As Boolean

    Private Const GENERIC_WRITE = &H40000000
    Private Const FILE_SHARE_READ = &H1
    Private Const OPEN_EXISTING = 3
    Private Const FILE_ATTRIBUTE_NORMAL = &H80

    Public Property listenning() As Boolean
        Get
            Return Me._listenning
        End Get
        Set(value As Boolean)
            Me._listenning = value
        End Set
    End Property

    Public Function startListen(ByVal MSName As String) As Boolean
        ' *) apre la mailslot, per l'ascolto dei messaggi!
        ' da chiudere con stopListen() alla chiusura dell'app 

        Dim hSlot As Long
        Dim sa As SECURITY_ATTRIBUTES

        ' A second call while already listening opens no new slot and reports on the handle
        ' already held.
        If listenning = False Then
            '	Tipo di messaggio
            Const MAILSLOT_TYPE_MESSAGE = &H0
            '	Dim di dati
            Const MAILSLOT_NO_MESSAGE = &HFFFFFFFF
            '	Crea la mailslot
            hSlot = CreateMailslot(MSName, _
                MAILSLOT_TYPE_MESSAGE, _
                MAILSLOT_NO_MESSAGE, _
            sa)

            ' riporta lo status della mailslot!
            If hSlot = -1 Then
                ' CreateMailslot returns -1 on failure, so listening stays off and getData returns
                ' Nothing.
                Me.listenning = False
            Else
                Me.listenning = True
            End If

            startListen = (hSlot <> -1)
            hMyMailslot = hSlot
        Else
            startListen = (CInt(hMyMailslot) <> 0)
        End If


    End Function

    Public Function getData() As String
        ' *) torna il messaggio presente nella mailslot...se la app è in ascolto!

        Dim sMessage As String
        Dim lBytesWaiting As Long

        sMessage = ""
        If Me.listenning = True Then
            ' Zero waiting bytes means no message. A message that is read comes back trimmed.
            lBytesWaiting = IPCCheckForMessages()
            If lBytesWaiting = 0 Then
                getData = Nothing
            ElseIf IPCReadMessage(sMessage, lBytesWaiting) Then
                getData = sMessage.Trim()
            End If
        Else
            getData = Nothing
        End If

    End Function

    Public Function sendData(ByVal pData As String, ByVal pTargetPID As Long, ByVal lpMailSlot As String) As Boolean
        ' *) invia il messaggio alla mailslot della app target! 
        '       (usare 'recuperaPID_MSName')

        Dim hFile As IntPtr
        Dim lpBuffer As String
        Dim lpNumberOfBytesWritten As Integer
        Dim lpOverlapped As OVERLAPPED
        Dim NB As Integer
        Dim sa As SECURITY_ATTRIBUTES

        '	Mailslots are using their target WITHOUT \ at the BEGINNING
        '       (usare 'recuperaPID_MSName')

        '   apre
        hFile = CreateFile(lpMailSlot, GENERIC_WRITE, FILE_SHARE_READ, sa, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)

        ' se valido invia il messaggio
        If hFile <> IntPtr.Zero AndAlso hFile <> New IntPtr(-1) Then
            lpBuffer = pData
            NB = WriteFile(hFile, lpBuffer, Len(lpBuffer), lpNumberOfBytesWritten, lpOverlapped)
            ' The handle is closed after every message, so each send reopens the target slot by
            ' name.
            CloseHandle(hFile)
            sendData = True
        Else
            sendData = False
        End If

    End Function

    ''' <summary>
    ''' Returns the CloseHandle result, or 0 when not listening.
    ''' </summary>
    Public Function stopListen() As Long
        ' *) chiude la mailslot
        Dim lRet As Long

        If Me.listenning = True Then
            lRet = CloseHandle(hMyMailslot)
            Me.listenning = False
            stopListen = lRet
        End If

    End Function

End Class
