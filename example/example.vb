''' <summary>
''' Calls each job of class bitly once and prints what comes back:
''' example LOGIN APIKEY LONG_URL
''' </summary>
Module example
    Sub Main(ByVal args As String())
        ' Running with fewer than three arguments throws IndexOutOfRangeException at the first
        ' missing index, before any line is printed for that call.
        Dim bly As New bitly(args(0), args(1))

        Dim shorten_parameters As New bly_shorten_parameters
        shorten_parameters.Long_URL = args(2)
        Dim s As bly_shorten_results = bly.shorten(shorten_parameters)
        Console.WriteLine("shorten: " & s.URL & " hash " & s.Hash & " global_hash " & s.Global_Hash & " new_hash " & s.New_Hash & status(s.Status))

        Dim expand_parameters As New bly_expand_parameters
        ' The short URL that shorten returned feeds expand and clicks, so both of them ask about
        ' the link just made.
        expand_parameters.Short_URL = s.URL
        Dim e As bly_expand_results = bly.expand(expand_parameters)
        Console.WriteLine("expand: " & e.Long_URL & " user_hash " & e.User_Hash & " global_hash " & e.Global_hash & status(e.Status))

        Dim clicks_parameters As New bly_clicks_parameters
        clicks_parameters.Short_URL = s.URL
        Dim c As bly_clicks_results = bly.clicks(clicks_parameters)
        Console.WriteLine("clicks: user " & c.User_clicks & ", global " & c.Global_clicks & status(c.Status))

        ' look is given the long URLs themselves rather than a parameters object; here it is the
        ' same long URL that was shortened.
        Dim l As bly_look = bly.look(args(2))
        For Each entry As bly_look_inner In l.Look
            Console.WriteLine("look: " & entry.URL & " short_url " & entry.Short_URL & " global_hash " & entry.Global_hash)
        Next
        Console.WriteLine("look:" & status(l.Status))

        Dim validate_parameters As New bly_validate_parameters
        ' The login and key that built bly are checked again, so valid reports on the caller's own
        ' account.
        validate_parameters.x_login = args(0)
        validate_parameters.x_apiKey = args(1)
        Dim v As bly_validate_results = bly.validate(validate_parameters)
        Console.WriteLine("validate: valid " & v.Valid & status(v.Status))

        Dim pro_domain_parameters As New bly_pro_domain_parameters
        pro_domain_parameters.Domain = New Uri(args(2)).Host
        Dim p As bly_pro_domain_results = bly.pro_domain(pro_domain_parameters)
        Console.WriteLine("pro_domain: " & p.Domain & " bitly_pro_domain " & p.Bitly_pro_domain & status(p.Status))
    End Sub

    ''' <summary>
    ''' Every result carries a bly_error_status, so a failed call still prints a line that ends with
    ''' its code and error text.
    ''' </summary>
    Private Function status(ByVal st As bly_error_status) As String
        Return " (status " & st.Status_Code & " " & st.Status_txt & ")"
    End Function
End Module
