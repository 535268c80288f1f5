Imports System.IO

' The program keeps its state in shared globals (paths, loaded tables), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Where the tests find the data the program ships (src/Dati, src/DatiUtente).</summary>
Friend Module TestSupport

    ''' <summary>The repository's src folder, found upwards from the test assembly.</summary>
    Friend Function SrcDir() As String
        Dim d As New DirectoryInfo(AppContext.BaseDirectory)
        While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "src", "IXDEZA.vbproj"))
            d = d.Parent
        End While
        Return Path.Combine(d.FullName, "src")
    End Function

    ''' <summary>The shipped tables folder, with a trailing separator as the program's tablesPath has.</summary>
    Friend Function TabelleDir() As String
        Return Path.Combine(SrcDir(), "Dati", "Tabelle") & Path.DirectorySeparatorChar
    End Function

End Module
