Imports System.Net

''' <summary>
''' Stand-in for the bit.ly v3 service, so that the library can be run and tested on a machine
''' that cannot reach it. It serves only the calls that src/bitly.vb makes. Accounts and pro
''' domains come from accounts.txt; links and click counts live in memory.
''' </summary>
Public Class bitly_api_stub
    Private ReadOnly listener As New HttpListener
    Private ReadOnly accounts As New Dictionary(Of String, String)
    Private ReadOnly pro_domains As New HashSet(Of String)
    ' user & vbTab & long URL gives the user's hash; an empty user stands for the global hash.
    Private ReadOnly hashes As New Dictionary(Of String, String)
    Private ReadOnly long_urls As New Dictionary(Of String, String)
    Private ReadOnly clicks As New Dictionary(Of String, Integer)

    Public Sub New(ByVal prefix As String, ByVal data_file As String)
        listener.Prefixes.Add(prefix)
        For Each line As String In IO.File.ReadAllLines(data_file)
            Dim f As String() = line.Split(" "c)
            If f.Length = 3 AndAlso f(0) = "account" Then accounts(f(1)) = f(2)
            If f.Length = 2 AndAlso f(0) = "pro_domain" Then pro_domains.Add(f(1))
        Next
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim port As String = If(args.Length > 0, args(0), "5080")
        Dim server As New bitly_api_stub("http://127.0.0.1:" & port & "/", IO.Path.Combine(AppContext.BaseDirectory, "accounts.txt"))
        server.Start()
        Console.WriteLine("bit.ly v3 stand-in listening on http://127.0.0.1:" & port & "/v3/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub serve()
        Try
            Do
                handle(listener.GetContext())
            Loop
        Catch ex As Exception When Not listener.IsListening
        End Try
    End Sub

    Private Sub handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath.Trim("/"c)
        If Not path.StartsWith("v3/") Then
            ' A short link: redirect to its long URL and count the click.
            If long_urls.ContainsKey(path) Then
                clicks(path) += 1
                ctx.Response.StatusCode = 301
                ctx.Response.RedirectLocation = long_urls(path)
            Else
                ctx.Response.StatusCode = 404
            End If
            ctx.Response.Close()
            Return
        End If
        Dim code As String = "200", txt As String = "OK", data As Object
        Try
            data = answer(path.Substring(3), ctx.Request.QueryString, ctx.Request.Url.Authority)
        Catch ex As ArgumentException
            code = "500"
            txt = ex.Message
            data = Nothing
        End Try
        Dim reply As XElement = <response><status_code><%= code %></status_code><status_txt><%= txt %></status_txt><%= data %></response>
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(reply.ToString())
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Function valid_pair(ByVal login As String, ByVal apiKey As String) As Boolean
        Return login IsNot Nothing AndAlso accounts.ContainsKey(login) AndAlso accounts(login) = apiKey
    End Function

    ''' <summary>
    ''' The hash of one user and long URL, made the first time it is asked for.
    ''' </summary>
    Private Function hash_for(ByVal user As String, ByVal long_url As String, ByRef is_new As Boolean) As String
        Dim key As String = user & vbTab & long_url
        is_new = Not hashes.ContainsKey(key)
        If is_new Then
            ' Hashes are the hex of a running count from 4096, so the first one is 1000 and a
            ' first shorten takes two in a row, the user's and then the global one; the real
            ' service does not hand out hashes as a hex count.
            Dim hash As String = (long_urls.Count + 4096).ToString("x")
            hashes(key) = hash
            long_urls(hash) = long_url
            clicks(hash) = 0
        End If
        Return hashes(key)
    End Function

    ''' <summary>
    ''' The data of one /v3/ call; a failure throws an ArgumentException whose message is the
    ''' status text.
    ''' </summary>
    Private Function answer(ByVal method As String, ByVal q As Specialized.NameValueCollection, ByVal host As String) As Object
        If Not valid_pair(q("login"), q("apiKey")) Then Throw New ArgumentException("INVALID_LOGIN")
        Select Case method
            Case "shorten"
                Dim uri As String = q("uri")
                If String.IsNullOrEmpty(uri) Then Throw New ArgumentException("MISSING_ARG_URI")
                Dim user As String = q("login")
                If q("x_login") IsNot Nothing OrElse q("x_apiKey") IsNot Nothing Then
                    If Not valid_pair(q("x_login"), q("x_apiKey")) Then Throw New ArgumentException("INVALID_X_LOGIN")
                    user = q("x_login")
                End If
                Dim is_new As Boolean
                Dim hash As String = hash_for(user, uri, is_new)
                ' The domain argument is put into the short URL as given, or the request's own
                ' host if it is absent; the real service accepts only its own short domains there.
                Return <data><url>http://<%= If(q("domain"), host) %>/<%= hash %></url><hash><%= hash %></hash>
                           <global_hash><%= hash_for("", uri, Nothing) %></global_hash><long_url><%= uri %></long_url>
                           <new_hash><%= If(is_new, 1, 0) %></new_hash></data>
            Case "expand", "clicks"
                ' Only one hash or shortUrl is read, and hash wins when both are sent, whereas the
                ' real expand and clicks accept several in one call.
                Dim hash As String = If(q("hash"), q("shortUrl"))
                If hash Is Nothing Then Throw New ArgumentException("MISSING_ARG_SHORTURL_OR_HASH")
                hash = hash.Substring(hash.LastIndexOf("/"c) + 1)
                If Not long_urls.ContainsKey(hash) Then Throw New ArgumentException("NOT_FOUND")
                Dim long_url As String = long_urls(hash)
                Dim data As XElement = <data><short_url><%= If(q("shortUrl"), "http://" & host & "/" & hash) %></short_url>
                                           <user_hash><%= hash %></user_hash><global_hash><%= hashes(vbTab & long_url) %></global_hash></data>
                If method = "expand" Then
                    data.Add(<long_url><%= long_url %></long_url>)
                Else
                    data.Add(<user_clicks><%= clicks(hash) %></user_clicks>,
                             <global_clicks><%= long_urls.Where(Function(p) p.Value = long_url).Sum(Function(p) clicks(p.Key)) %></global_clicks>)
                End If
                Return data
            Case "lookup"
                Dim urls As String() = q.GetValues("url")
                If urls Is Nothing Then Throw New ArgumentException("MISSING_ARG_URL")
                Return urls.Select(Function(u) <data><url><%= u %></url><%= If(hashes.ContainsKey(vbTab & u),
                    {<short_url>http://<%= host %>/<%= hashes(vbTab & u) %></short_url>, <global_hash><%= hashes(vbTab & u) %></global_hash>}, Nothing) %></data>)
            Case "validate"
                If q("x_login") Is Nothing OrElse q("x_apiKey") Is Nothing Then Throw New ArgumentException("MISSING_ARG_X_LOGIN_OR_X_APIKEY")
                Return <data><valid><%= If(valid_pair(q("x_login"), q("x_apiKey")), 1, 0) %></valid></data>
            Case "bitly_pro_domain"
                If q("domain") Is Nothing Then Throw New ArgumentException("MISSING_ARG_DOMAIN")
                Return <data><bitly_pro_domain><%= If(pro_domains.Contains(q("domain")), 1, 0) %></bitly_pro_domain><domain><%= q("domain") %></domain></data>
            Case Else
                Throw New ArgumentException("UNKNOWN_METHOD")
        End Select
    End Function
End Class
