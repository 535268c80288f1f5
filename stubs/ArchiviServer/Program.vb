' Stand-in for the archive service the program calls (mFunctionXml AggiornaArchivio*, uploadFileXml):
'   GET  <url>/<Area>/Esporta.aspx?usr=<encoded mail>   the archive of Area kept for that user: the
'        user's last upload, else the file the program ships (the base archive for the service
'        account, the user's archive for anyone else);
'   GET  <url>/Generatori/Esporta.aspx?id=1&codice=<code>  that generator (Gen) of the service
'        account's generators archive;
'   POST <url>/<Area>/Importa.aspx?...&id=<encoded mail>  an uploaded archive (multipart, as
'        WebClient.UploadFile sends it), kept as ricevuti\<Area>\<id>.xml beside this program;
'        with op=exp the upload is a Strutture tree (compressed by ZipTree) whose structures are
'        added to that user's Componenti archive.
' Area is Materiali, Componenti, Generatori or Vettori. It listens on 127.0.0.1 only.
' Start: dotnet run --project stubs/ArchiviServer [-- port]   (default port 8765), then put the
' address in the program's Opzioni.xml (user data folder):
'   <Archivi> ... <Server>http://127.0.0.1:8765/mc/</Server> </Archivi>
Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Module Program

    ' The service account's mail as the program encodes it (mFunctionXml.Cripta of servizio@archivi.example).
    Private Const UTENTE_SERVIZIO As String = "tfswjajp_bsdijwj-fybnqmf"

    ' Area -> (base archive, user archive), the files the program ships.
    Private ReadOnly archivi As New Dictionary(Of String, String()) (StringComparer.OrdinalIgnoreCase) From {
        {"Materiali", {"Materiali.xml", "MaterialiUtenteNet.xml"}},
        {"Componenti", {"Abaco11552.xml", "StruttureUtenteNet.xml"}},
        {"Generatori", {"Generatori.xml", "GeneratoriUtenteNet.xml"}},
        {"Vettori", {"Vettori_Energetici.xml", "Vettori_EnergeticiUtenteNet.xml"}}}

    Sub Main(args As String())
        Dim porta As String = If(args.Length > 0, args(0), "8765")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & porta & "/mc/")
        listener.Start()
        Console.WriteLine("Archivi: http://127.0.0.1:" & porta & "/mc/  (Ctrl+C per terminare)")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Rispondi(ctx)
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                Console.WriteLine("errore: " & ex.Message)
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Rispondi(ctx As HttpListenerContext)
        ' /mc/<Area>/<Pagina>
        Dim parti As String() = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim file As String() = Nothing
        Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery)
        If parti.Length <> 3 OrElse Not archivi.TryGetValue(parti(1), file) Then
            ctx.Response.StatusCode = 404
        ElseIf parti(2).Equals("Esporta.aspx", StringComparison.OrdinalIgnoreCase) Then
            Dim codice As String = ctx.Request.QueryString("codice")
            Dim dati As Byte() = System.IO.File.ReadAllBytes(Archivio(parti(1), If(codice Is Nothing, ctx.Request.QueryString("usr"), UTENTE_SERVIZIO)))
            If codice IsNot Nothing Then
                Dim gen As XElement = Albero(dati).Elements("Gen").FirstOrDefault(Function(g) g.Element("Codice")?.Value = codice)
                If gen Is Nothing Then ctx.Response.StatusCode = 404 : Return
                dati = Encoding.UTF8.GetBytes(gen.ToString())
            End If
            ctx.Response.ContentType = "text/xml"
            ctx.Response.OutputStream.Write(dati, 0, dati.Length)
        ElseIf parti(2).Equals("Importa.aspx", StringComparison.OrdinalIgnoreCase) AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim corpo As New MemoryStream()
            ctx.Request.InputStream.CopyTo(corpo)
            Dim usr As String = ctx.Request.QueryString("id")
            Dim nome As String = Ricevuto(parti(1), usr)
            Directory.CreateDirectory(Path.GetDirectoryName(nome))
            If ctx.Request.QueryString("op") = "exp" Then
                ' The exported structures join the user's archive.
                Dim utente As XElement = Albero(System.IO.File.ReadAllBytes(Archivio(parti(1), usr)))
                utente.Add(Albero(ContenutoFile(corpo.ToArray(), ctx.Request.ContentType)).Elements())
                utente.Save(nome)
            Else
                System.IO.File.WriteAllBytes(nome, ContenutoFile(corpo.ToArray(), ctx.Request.ContentType))
            End If
            Console.WriteLine("  salvato " & nome)
            Dim ok As Byte() = Encoding.ASCII.GetBytes("OK")
            ctx.Response.OutputStream.Write(ok, 0, ok.Length)
        Else
            ctx.Response.StatusCode = 404
        End If
    End Sub

    ''' <summary>Where the last upload of usr for area is kept.</summary>
    Private Function Ricevuto(area As String, usr As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "ricevuti", area, Path.GetFileName(usr) & ".xml")
    End Function

    ''' <summary>The archive of area served to usr: the last upload, else the shipped file.</summary>
    Private Function Archivio(area As String, usr As String) As String
        If System.IO.File.Exists(Ricevuto(area, usr)) Then Return Ricevuto(area, usr)
        Return Path.Combine(AppContext.BaseDirectory, "archivi", archivi(area)(If(usr = UTENTE_SERVIZIO, 0, 1)))
    End Function

    ''' <summary>The root of the XML in dati, a tree compressed by ZipTree (its children deflated,
    ''' base64, as CDATA content) expanded.</summary>
    Private Function Albero(dati As Byte()) As XElement
        Dim radice As XElement = XElement.Load(New MemoryStream(dati))
        If radice.HasElements OrElse radice.Value.Trim() = "" Then Return radice
        Using z As New DeflateStream(New MemoryStream(Convert.FromBase64String(radice.Value.Trim())), CompressionMode.Decompress), rd As New StreamReader(z, Encoding.UTF8)
            radice.ReplaceNodes(XElement.Parse("<z>" & rd.ReadToEnd() & "</z>").Elements())
        End Using
        Return radice
    End Function

    ''' <summary>The file part of a multipart/form-data body (the whole body when it is not multipart).</summary>
    Private Function ContenutoFile(corpo As Byte(), contentType As String) As Byte()
        Dim i As Integer = If(contentType, "").IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return corpo
        Dim latin As Encoding = Encoding.Latin1
        Dim testo As String = latin.GetString(corpo)
        Dim confine As String = "--" & contentType.Substring(i + 9).Trim(""""c)
        Dim inizio As Integer = testo.IndexOf(vbCrLf & vbCrLf, testo.IndexOf(confine)) + 4
        Dim fine As Integer = testo.IndexOf(vbCrLf & confine, inizio)
        Return latin.GetBytes(testo.Substring(inizio, fine - inizio))
    End Function

End Module
