' Stand-in for the Chilkat library: Chilkat.Zip (opening a password-protected archive, over
' DotNetZip) and Chilkat.Pdf (only named by an Imports alias in the program).
Namespace Chilkat

    Public Class Zip
        Private zf As Ionic.Zip.ZipFile
        Private pwd As String

        ''' <summary>The library's own unlock call; the stand-in needs no unlocking.</summary>
        Public Function UnlockComponent(code As String) As Boolean
            Return True
        End Function

        Public Sub SetPassword(password As String)
            pwd = password
        End Sub

        ''' <summary>Opens the archive; False when the file is missing or not a zip.</summary>
        Public Function OpenZip(path As String) As Boolean
            Try
                If Not System.IO.File.Exists(path) Then Return False
                If zf IsNot Nothing Then zf.Dispose()
                zf = Ionic.Zip.ZipFile.Read(path)
                Return True
            Catch ex As Exception
                zf = Nothing
                Return False
            End Try
        End Function

        ''' <summary>True when the first file entry of the open archive extracts with the password set.</summary>
        Public Function VerifyPassword() As Boolean
            If zf Is Nothing Then Return False
            For Each e In zf.Entries
                If e.IsDirectory Then Continue For
                Try
                    Using ms As New System.IO.MemoryStream()
                        e.ExtractWithPassword(ms, pwd)
                    End Using
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            Next
            Return True
        End Function
    End Class

    Public Class Pdf
    End Class

End Namespace
