' Identifies the running Windows edition and whether the OS is 32- or 64-bit. The constructor
' captures Environment.OSVersion once, and both public functions branch on its platform, major and
' minor numbers. getOSarchitecture asks GetNativeSystemInfo for the processor architecture.
' getOSname fills an OSVERSIONINFOEX through GetVersionEx to tell workstation from server and to
' read the service pack. The private structures mirror native layouts, so their field order and
' widths must match what the API writes.
Imports System.Runtime.InteropServices
Public Class GetOSinfo

    Private Const VER_NT_WORKSTATION As Integer = 1
    Private Const SM_SERVERR2 As Integer = 89
    Private Const PROCESSOR_ARCHITECTURE_INTEL As Short = 0
    Private Const PROCESSOR_ARCHITECTURE_IA64 As Short = 6
    Private Const PROCESSOR_ARCHITECTURE_AMD64 As Short = 9

    Private OSinfo As OperatingSystem

    Public Sub New()
        OSinfo = Environment.OSVersion
    End Sub

    ''' <summary>
    ''' Each member's value equals its bit width, so casting Is64bit to Integer gives 64.
    ''' </summary>
    Public Enum OSarchitecture
        undefined = -1
        Is32bit = 32
        Is64bit = 64
    End Enum

    Public Function getOSarchitecture() As OSarchitecture
        Dim sysinfo As New SYSTEM_INFO
        Dim OSa As OSarchitecture = Nothing
        ' And binds tighter than Or, so this reads Major > 5 Or (Major = 5 And Minor >= 1): 6.0
        ' and 5.1 pass, 5.0 does not. GetNativeSystemInfo is only exported from 5.1 onward.
        If OSinfo.Version.Major > 5 Or _
           OSinfo.Version.Major = 5 And OSinfo.Version.Minor >= 1 Then
            GetNativeSystemInfo(sysinfo)
            Select Case sysinfo.wProcessorArchitecture
                Case PROCESSOR_ARCHITECTURE_AMD64
                    OSa = OSarchitecture.Is64bit
                Case PROCESSOR_ARCHITECTURE_INTEL
                    OSa = OSarchitecture.Is32bit
                ' Any other architecture code, IA64 included, is reported as undefined.
                Case Else
                    OSa = OSarchitecture.undefined
            End Select
        Else
            ' Versions before 5.1 are taken as 32-bit without any native query.
            OSa = OSarchitecture.Is32bit
        End If
        Return OSa
    End Function

    Public Function getOSname() As String
        Dim OSname As String = ""
        Dim Osvi As New OSVERSIONINFOEX
        ' GetVersionEx fails on a wrong size, leaving the structure zeroed so wProductType and
        ' wServicePackMajor both read 0.
        Osvi.dwOSVersionInfoSize = Marshal.SizeOf(GetType(OSVERSIONINFOEX))
        Select Case OSinfo.Platform
            Case PlatformID.Win32Windows
                Select Case OSinfo.Version.Minor
                    Case 0
                        OSname = "Windows 95"
                    Case 10
                        ' For example, 4.10.2222 gives "Windows 98 SE" and 4.10.1998 gives
                        ' "Windows 98".
                        If OSinfo.Version.Build >= 2183 Then
                            OSname = "Windows 98 SE"
                        Else
                            OSname = "Windows 98"
                        End If
                    Case 90
                        OSname = "Windows ME"
                End Select

            Case PlatformID.Win32NT
                Select Case OSinfo.Version.Major
                    Case 3
                        OSname = "Windows NT 3.51"
                    Case 4
                        OSname = "Windows NT 4"
                        If OSinfo.Version.Build >= 1381 Then
                            GetVersionEx(Osvi)
                        End If
                    Case 5
                        GetVersionEx(Osvi)
                        Select Case OSinfo.Version.Minor
                            Case 0
                                OSname = "Windows 2000"
                            Case 1
                                OSname = "Windows XP"
                            Case 2
                                OSname = "Windows 2003"
                                If GetSystemMetrics(SM_SERVERR2) <> 0 Then
                                    OSname &= " R2"
                                End If
                            ' Other 5.x minors leave the name empty, which also suppresses the
                            ' service pack suffix.
                            Case Else

                        End Select
                    Case 6
                        GetVersionEx(Osvi)
                        Select Case OSinfo.Version.Minor
                            Case 0
                                ' 6.0 and 6.1 are shared by client and server editions, so any
                                ' product type other than workstation is named as the server
                                ' edition.
                                If Osvi.wProductType = VER_NT_WORKSTATION Then
                                    OSname = "Windows Vista"
                                Else
                                    OSname = "Windows Server 2008"
                                End If
                            Case 1
                                If Osvi.wProductType = VER_NT_WORKSTATION Then
                                    OSname = "Windows 7"
                                Else
                                    OSname = "Windows Server 2008 R2"
                                End If
                        End Select
                End Select

        End Select
        ' The Win9x branch never calls GetVersionEx, so its names never get a suffix. For example,
        ' 6.1 with workstation type and service pack major 1 gives "Windows 7 SP1". Unmapped
        ' versions such as 6.2 return "".
        If (OSname.Length > 0) And (Osvi.wServicePackMajor > 0) Then OSname &= " SP" & CType(Osvi.wServicePackMajor, String)
        Return OSname
    End Function

    Private Declare Function GetVersionEx Lib "kernel32.dll" (ByRef osVersionInfo As OSVERSIONINFOEX) As Boolean

    Private Declare Function GetSystemMetrics Lib "user32.dll" (ByVal smIndex As Integer) As Integer

    Private Declare Sub GetNativeSystemInfo Lib "kernel32.dll" (ByRef lpSystemInfo As SYSTEM_INFO)

    Private Structure OSVERSIONINFOEX
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        ''' <summary>
        ''' szCSDVersion is marshalled inline as a fixed 128-character buffer, which Marshal.SizeOf
        ''' counts in the structure size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public szCSDVersion As String
        Public wServicePackMajor As Short
        Public wServicePackMinor As Short
        Public wSuiteMask As Short
        Public wProductType As Byte
        Public wReserved As Byte
    End Structure

    Public Structure SYSTEM_INFO
        Public wProcessorArchitecture As Short
        Public wReserved As Short
        Public dwPageSize As Integer
        ''' <summary>
        ''' IntPtr keeps these fields pointer-sized in both 32- and 64-bit processes. Only
        ''' wProcessorArchitecture is read by this class.
        ''' </summary>
        Public lpMinimumApplicationAddress As IntPtr
        Public lpMaximumApplicationAddress As IntPtr
        Public dwActiveProcessorMask As IntPtr
        Public dwNumberOfProcessors As Integer
        Public dwProcessorType As Integer
        Public dwAllocationGranularity As Integer
        Public wProcessorLevel As Short
        Public wProcessorRevision As Short
    End Structure

End Class
