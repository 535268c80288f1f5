' Stand-in for the report program ixdezaprint.exe: its side of the mailslot talk with the main
' program (src/IPC.vb, mIPC.vb), through the same kernel32 calls. It listens on
' \\.\mailslot\printMC-<own id> and writes to \\.\mailslot\ixdeza-<own id>.
' The main program reads each message as UTF-16 text (mIPC.IPCReadMessage) and writes its own as
' ANSI text (IPC.sendData).
Imports System.Text

Module Mailslot

    Private Declare Auto Function CreateMailslot Lib "kernel32" (ByVal lpName As String, ByVal nMaxMessageSize As Integer, ByVal lReadTimeout As Integer, ByVal lpSecurityAttributes As IntPtr) As IntPtr
    Private Declare Function GetMailslotInfo Lib "kernel32" (ByVal hMailslot As IntPtr, ByRef lpMaxMessageSize As Integer, ByRef lpNextSize As Integer, ByRef lpMessageCount As Integer, ByRef lpReadTimeout As Integer) As Boolean
    Private Declare Auto Function CreateFile Lib "kernel32" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    Private Const GENERIC_WRITE = &H40000000
    Private Const FILE_SHARE_READ = &H1
    Private Const OPEN_EXISTING = 3
    Private Const FILE_ATTRIBUTE_NORMAL = &H80
    Private Const MAILSLOT_NO_MESSAGE = -1

    Private hSlot As IntPtr = New IntPtr(-1)

    ''' <summary>Opens this program's listening slot; False when it can't be made.</summary>
    Function Ascolta(nome As String) As Boolean
        hSlot = CreateMailslot(nome, 0, 0, IntPtr.Zero)
        Return hSlot <> New IntPtr(-1)
    End Function

    ''' <summary>The next message waiting, or Nothing.</summary>
    Function Leggi() As String
        Dim nextSize, count As Integer
        If Not GetMailslotInfo(hSlot, 0, nextSize, count, 0) OrElse nextSize = MAILSLOT_NO_MESSAGE Then Return Nothing
        Dim buf(Math.Max(nextSize, 1) - 1) As Byte
        Dim letti As Integer
        If Not ReadFile(hSlot, buf, buf.Length, letti, IntPtr.Zero) Then Return Nothing
        Return Encoding.Default.GetString(buf, 0, letti).TrimEnd(ChrW(0)).Trim()
    End Function

    ''' <summary>Writes one message to the main program's slot; False while that slot isn't open.</summary>
    Function Invia(nome As String, messaggio As String) As Boolean
        Dim h = CreateFile(nome, GENERIC_WRITE, FILE_SHARE_READ, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
        If h = IntPtr.Zero OrElse h = New IntPtr(-1) Then Return False
        Dim b = Encoding.Unicode.GetBytes(messaggio)
        Dim scritti As Integer
        Dim ok = WriteFile(h, b, b.Length, scritti, IntPtr.Zero)
        CloseHandle(h)
        Return ok
    End Function

    Sub Chiudi()
        If hSlot <> New IntPtr(-1) Then CloseHandle(hSlot)
        hSlot = New IntPtr(-1)
    End Sub

End Module
