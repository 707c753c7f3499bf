Imports System.Net
Imports Xunit

''' <summary>
''' Each job of class bitly against the stand-in, started once on a free 127.0.0.1 port with its
''' own accounts.txt; BITLY_API_PATH is set before the first bitly is made.
''' </summary>
Public Class bitlyTests
    Private Shared ReadOnly host As String
    Private Const login As String = "demo"
    Private Const apiKey As String = "R_demo_4f2a9c"
    ''' <summary>
    ''' xUnit makes a new instance for each test, and the shared constructor has already run by
    ''' then, so every bitly is made after BITLY_API_PATH is set.
    ''' </summary>
    Private ReadOnly bly As New bitly(login, apiKey)

    Shared Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        host = "127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Call New bitlyapi.bitly_api_stub("http://" & host & "/", IO.Path.Combine(AppContext.BaseDirectory, "accounts.txt")).Start()
        Environment.SetEnvironmentVariable("BITLY_API_PATH", "http://" & host & "/v3/")
    End Sub

    Private Function shorten(ByVal long_url As String, Optional ByVal x_login As String = "", Optional ByVal x_apiKey As String = "") As bly_shorten_results
        Dim p As New bly_shorten_parameters
        p.Long_URL = long_url
        p.x_login = x_login
        p.x_apiKey = x_apiKey
        Return bly.shorten(p)
    End Function

    <Fact>
    Public Sub shorten_gives_one_hash_per_user_and_long_url()
        ' The space and the & in the long URL check that it comes back unchanged after the trip to
        ' the server.
        Dim long_url As String = "http://example.com/a?b=1&c=two words"
        Dim first As bly_shorten_results = shorten(long_url)
        Assert.Equal("200", first.Status.Status_Code)
        Assert.Equal("OK", first.Status.Status_txt)
        Assert.Equal("http://" & host & "/" & first.Hash, first.URL)
        Assert.NotEqual("", first.Global_Hash)
        Assert.NotEqual(first.Hash, first.Global_Hash)
        Assert.Equal(long_url, first.Long_URL)
        Assert.Equal("1", first.New_Hash)
        Dim again As bly_shorten_results = shorten(long_url)
        Assert.Equal(first.Hash, again.Hash)
        Assert.Equal("0", again.New_Hash)
        Assert.Equal(first.URL, bly.shorten(long_url))
    End Sub

    <Fact>
    Public Sub expand_gives_the_long_url_back_from_short_url_and_hash()
        Dim s As bly_shorten_results = shorten("http://example.com/expand")
        Dim p As New bly_expand_parameters
        p.Hash = s.Hash
        Dim e As bly_expand_results = bly.expand(p)
        Assert.Equal("http://example.com/expand", e.Long_URL)
        Assert.Equal(s.Hash, e.User_Hash)
        Assert.Equal(s.Global_Hash, e.Global_hash)
        Assert.Equal("http://example.com/expand", bly.expand(s.URL))
    End Sub

    <Fact>
    Public Sub clicks_counts_opened_links_per_user_and_per_long_url()
        Dim mine As bly_shorten_results = shorten("http://example.com/clicks")
        ' Hashes are kept per user and long URL, so other's shorten of the same URL gets a hash of
        ' its own.
        Dim others As bly_shorten_results = shorten("http://example.com/clicks", "other", "R_other_7b1e05")
        Assert.NotEqual(mine.Hash, others.Hash)
        Using client As New Http.HttpClient(New Http.HttpClientHandler With {.AllowAutoRedirect = False})
            ' mine is opened twice and others once, so user clicks count only mine's hash (2),
            ' while global clicks add up every hash of this long URL (2 + 1 + 0 for the unopened
            ' global hash = 3).
            For Each link As String In {mine.URL, mine.URL, others.URL}
                Assert.Equal(HttpStatusCode.MovedPermanently, client.GetAsync(link).Result.StatusCode)
            Next
        End Using
        Dim p As New bly_clicks_parameters
        p.Short_URL = mine.URL
        Dim c As bly_clicks_results = bly.clicks(p)
        Assert.Equal("200", c.Status.Status_Code)
        Assert.Equal(mine.Hash, c.User_hash)
        Assert.Equal("2", c.User_clicks)
        Assert.Equal("3", c.Global_clicks)
    End Sub

    <Fact>
    Public Sub look_gives_one_entry_per_long_url_in_order()
        Dim s As bly_shorten_results = shorten("http://example.com/look")
        ' The second URL was never shortened, so its entry has no short_url or global_hash, and
        ' those fields are expected to be Nothing rather than empty.
        Dim l As bly_look = bly.look("http://example.com/look", "http://example.com/never-shortened")
        Assert.Equal("200", l.Status.Status_Code)
        Assert.Equal(2, l.Look.Count)
        Assert.Equal("http://example.com/look", l.Look(0).URL)
        Assert.Equal(s.Global_Hash, l.Look(0).Global_hash)
        ' look gives the short URL built from the global hash, not from the user's hash.
        Assert.Equal("http://" & host & "/" & s.Global_Hash, l.Look(0).Short_URL)
        Assert.Equal("http://example.com/never-shortened", l.Look(1).URL)
        Assert.Null(l.Look(1).Short_URL)
        Assert.Null(l.Look(1).Global_hash)
    End Sub

    <Fact>
    Public Sub validate_tells_an_account_from_a_wrong_apiKey()
        Dim p As New bly_validate_parameters
        p.x_login = login
        p.x_apiKey = apiKey
        Assert.Equal("1", bly.validate(p).Valid)
        p.x_apiKey = "wrong"
        Assert.Equal("0", bly.validate(p).Valid)
    End Sub

    <Fact>
    Public Sub pro_domain_answers_for_the_domain_given()
        Dim p As New bly_pro_domain_parameters
        p.Domain = "pro.example"
        Dim r As bly_pro_domain_results = bly.pro_domain(p)
        Assert.Equal("1", r.Bitly_pro_domain)
        Assert.Equal("pro.example", r.Domain)
        p.Domain = "example.com"
        Assert.Equal("0", bly.pro_domain(p).Bitly_pro_domain)
    End Sub

    <Fact>
    Public Sub a_failure_comes_back_in_status_with_the_data_left_empty()
        Dim p As New bly_shorten_parameters
        p.Long_URL = "http://example.com/error"
        ' A wrong apiKey fails every call with INVALID_LOGIN before the method is even checked;
        ' the data fields are then expected to be empty strings, unlike the Nothing of an
        ' unmatched look entry.
        Dim wrong As bly_shorten_results = New bitly(login, "wrong").shorten(p)
        Assert.NotEqual("200", wrong.Status.Status_Code)
        Assert.Equal("INVALID_LOGIN", wrong.Status.Status_txt)
        Assert.Equal("", wrong.URL)
        Assert.Equal("", wrong.Hash)
        Dim no_url As bly_shorten_results = shorten("")
        Assert.NotEqual("200", no_url.Status.Status_Code)
        Assert.Equal("MISSING_ARG_URI", no_url.Status.Status_txt)
        Assert.Equal("", no_url.URL)
    End Sub
End Class
