' Stand-in for the archive service the program calls (mFunctionXml AggiornaArchivio*, uploadFileXml):
'   GET  <url>/<Area>/Esporta.aspx?usr=<encoded mail>   the archive of Area, as the program ships it:
'        the base archive for the service account, the user's archive for anyone else;
'   POST <url>/<Area>/Importa.aspx?...&id=<encoded mail>  an uploaded archive (multipart, as
'        WebClient.UploadFile sends it), stored under ricevuti\<Area>\ beside this program.
' Area is Materiali, Componenti, Generatori or Vettori. It listens on 127.0.0.1 only.
' Start: dotnet run --project stubs/ArchiviServer [-- port]   (default port 8765), then put the
' address in the program's Opzioni.xml (user data folder):
'   <Archivi> ... <Server>http://127.0.0.1:8765/mc/</Server> </Archivi>
Imports System
Imports System.IO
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
            Dim nome As String = If(ctx.Request.QueryString("usr") = UTENTE_SERVIZIO, file(0), file(1))
            Dim dati As Byte() = System.IO.File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "archivi", nome))
            ctx.Response.ContentType = "text/xml"
            ctx.Response.OutputStream.Write(dati, 0, dati.Length)
        ElseIf parti(2).Equals("Importa.aspx", StringComparison.OrdinalIgnoreCase) AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim corpo As New MemoryStream()
            ctx.Request.InputStream.CopyTo(corpo)
            Dim cartella As String = Path.Combine(AppContext.BaseDirectory, "ricevuti", parti(1))
            Directory.CreateDirectory(cartella)
            Dim nome As String = Path.Combine(cartella, DateTime.Now.ToString("yyyyMMdd-HHmmss") & "-" & Path.GetFileName(ctx.Request.QueryString("id")) & ".xml")
            System.IO.File.WriteAllBytes(nome, ContenutoFile(corpo.ToArray(), ctx.Request.ContentType))
            Console.WriteLine("  salvato " & nome)
            Dim ok As Byte() = Encoding.ASCII.GetBytes("OK")
            ctx.Response.OutputStream.Write(ok, 0, ok.Length)
        Else
            ctx.Response.StatusCode = 404
        End If
    End Sub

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
