' Stand-in for a supplier's Open Master Data (OMD) REST service, as Cmd07_OMD calls it: the token URL
' (client-credentials form post), <base>/bySupplierPID and the picture and document files named in the
' data. Listens on 127.0.0.1 only. Start: StubServers.exe omd <port> <datadir>
'   <datadir>/clients.txt           one client a line: client_id;client_secret[;username;password]
'   <datadir>/<supplierPid>/*.json  head.json (ids) and one file a data package (basic.json, prices.json, ...),
'                                   each a JSON object; the answer joins head and the packages asked for.
'                                   "{host}" in them is served as 127.0.0.1:<port>.
'   <datadir>/files/                files served under /files/<name>
' URLs: token http://127.0.0.1:<port>/token, base http://127.0.0.1:<port>
Imports System.IO
Imports System.Net
Imports System.Text

Public Class OmdServer
    Private Shared ReadOnly Tokens As New Dictionary(Of String, Date)

    Public Shared Sub Run(args As String())
        Dim port = CInt(args(1))
        Dim dataDir = args(2)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("OMD stand-in on http://127.0.0.1:" & port & "/ data " & dataDir)
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx, dataDir, "127.0.0.1:" & port)
            Catch ex As Exception
                Send(ctx, 500, "text/plain", ex.Message)
            End Try
        Loop
    End Sub

    Private Shared Sub Handle(ctx As HttpListenerContext, dataDir As String, host As String)
        Dim req = ctx.Request
        Dim urlPath = req.Url.AbsolutePath
        Console.WriteLine(req.HttpMethod & " " & req.Url.PathAndQuery)
        If req.HttpMethod = "POST" AndAlso urlPath = "/token" Then
            Dim form As New Dictionary(Of String, String)
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                For Each pair In r.ReadToEnd().Split("&"c)
                    Dim kv = pair.Split(New Char() {"="c}, 2)
                    If kv.Length = 2 Then form(kv(0)) = Uri.UnescapeDataString(kv(1).Replace("+", " "))
                Next
            End Using
            If V(form, "grant_type") = "client_credentials" AndAlso IsClient(dataDir, form) Then
                Dim token = Guid.NewGuid().ToString("N")
                Tokens(token) = Date.Now.AddSeconds(3600)
                Send(ctx, 200, "application/json", "{""access_token"":""" & token & """,""token_type"":""bearer"",""expires_in"":3600}")
            Else
                Send(ctx, 401, "application/json", "{""error"":""invalid_client""}")
            End If
        ElseIf req.HttpMethod = "GET" AndAlso urlPath = "/bySupplierPID" Then
            Dim auth = If(req.Headers("Authorization"), "")
            Dim token = If(auth.StartsWith("Bearer "), auth.Substring(7), "")
            If Not Tokens.ContainsKey(token) OrElse Tokens(token) < Date.Now Then
                Send(ctx, 401, "application/json", "{""error"":""invalid_token""}")
                Return
            End If
            Dim dir = Path.Combine(dataDir, Path.GetFileName(If(req.QueryString("supplierPid"), "")))
            If Not File.Exists(Path.Combine(dir, "head.json")) Then
                Send(ctx, 404, "application/json", "{""error"":""product not found""}")
                Return
            End If
            Dim parts As New List(Of String) From {Inner(Path.Combine(dir, "head.json"))}
            For Each pkg In If(req.QueryString("datapackage"), "").Split("|"c)
                Dim f = Path.Combine(dir, Path.GetFileName(pkg.Trim()) & ".json")
                If pkg.Trim() <> "" AndAlso pkg.Trim() <> "head" AndAlso File.Exists(f) Then parts.Add(Inner(f))
            Next
            Send(ctx, 200, "application/json", ("{" & String.Join(",", parts) & "}").Replace("{host}", host))
        ElseIf req.HttpMethod = "GET" AndAlso urlPath.StartsWith("/files/") Then
            Dim f = Path.Combine(dataDir, "files", Path.GetFileName(urlPath))
            If File.Exists(f) Then
                Dim ct = Select_ContentType(Path.GetExtension(f).ToLower())
                Send(ctx, 200, ct, File.ReadAllBytes(f))
            Else
                Send(ctx, 404, "text/plain", "not found")
            End If
        Else
            Send(ctx, 404, "text/plain", "not found")
        End If
    End Sub

    ' A client matches when id and secret match a line of clients.txt, and its username and password too
    ' where the line has them.
    Private Shared Function IsClient(dataDir As String, form As Dictionary(Of String, String)) As Boolean
        For Each line In File.ReadAllLines(Path.Combine(dataDir, "clients.txt"))
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim c = line.Split(";"c)
            If c(0) = V(form, "client_id") AndAlso c(1) = V(form, "client_secret") AndAlso
               (c.Length < 4 OrElse (c(2) = V(form, "username") AndAlso c(3) = V(form, "password"))) Then Return True
        Next
        Return False
    End Function

    Private Shared Function V(form As Dictionary(Of String, String), key As String) As String
        Return If(form.ContainsKey(key), form(key), "")
    End Function

    ' The JSON object of a file without its outer braces, to be joined with the others into one object.
    Private Shared Function Inner(file As String) As String
        Dim s = IO.File.ReadAllText(file).Trim()
        Return s.Substring(1, s.Length - 2).Trim()
    End Function

    Private Shared Function Select_ContentType(ext As String) As String
        Select Case ext
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".pdf" : Return "application/pdf"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Shared Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, body As String)
        Send(ctx, status, contentType, Encoding.UTF8.GetBytes(body))
    End Sub

    Private Shared Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Class
