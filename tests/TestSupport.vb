Imports System.IO
Imports System.Reflection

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

    ''' <summary>A new empty folder, ending with a separator as the program's path globals do.</summary>
    Friend Function CartellaTemp() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "ixdeza-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d & Path.DirectorySeparatorChar
    End Function

    ''' <summary>A Chilkat.Xml node read from the given text.</summary>
    Friend Function Nodo(testo As String) As Chilkat.Xml
        Dim x As New Chilkat.Xml
        x.LoadXml(testo)
        Return x
    End Function

    ''' <summary>Calls a Private routine of a program module (its own calling code).</summary>
    Friend Function Privata(modulo As String, nome As String, ParamArray args() As Object) As Object
        Dim t = GetType(IXDEZA.common).Assembly.GetType("IXDEZA." & modulo)
        Return t.GetMethod(nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>Heating season of climate zone E (DPR 412/93): 15 October - 15 April.</summary>
    Friend Sub StagioneE()
        IXDEZA.mCalcolo.dsinv.gOn = 15 : IXDEZA.mCalcolo.dsinv.mOn = 10
        IXDEZA.mCalcolo.dsinv.gOff = 15 : IXDEZA.mCalcolo.dsinv.mOff = 4
    End Sub

End Module
