' Wraps a URL-shortening web API whose replies come back as XML. Each public method of bitly
' builds a GET query from the stored login and apiKey, the fixed format flag and any non-empty
' fields of a parameter object, then downloads the reply and copies its elements into a result
' object. Parameter classes carry the optional inputs. Result classes carry the parsed data plus a
' bly_error_status with status_code and status_txt, which each method fills whether or not the
' reply reports success. The string overloads of shorten and expand wrap the object overloads and
' return a single field. The only shared state is the base path, read once when the class is first
' used; each instance keeps just its own credentials, and each call creates its own WebClient.
Imports System.Net

Public Class bitly
    '------------------------------
    ' Area for internal storage
    '------------------------------
    Private our_login As String = ""
    ''' <summary>
    ''' Credentials sent as login and apiKey on every request. The parameterless constructor leaves
    ''' both empty, and they are still sent, as login=&amp;apiKey=.
    ''' </summary>
    Private our_apiKey As String = ""

    ''' <summary>
    ''' Appended to every query so the service answers in XML, which is what the XDocument parsing
    ''' in each method expects.
    ''' </summary>
    Private Const bly_format As String = "format=xml"
    Private Shared ReadOnly bly_path As String = If(Environment.GetEnvironmentVariable("BITLY_API_PATH"), "https://api.bit.ly/v3/")
    '------------------------------
    ' Begin of Functions
    '------------------------------
    Public Sub New()

    End Sub
    '------------------------------
    Public Sub New(ByVal login As String, ByVal apiKey As String)

        ' Stored as given. A Nothing value is harmless because enc turns it into an empty string
        ' when queries are built.
        our_login = login
        our_apiKey = apiKey


    End Sub

    Private Shared Function enc(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return Uri.EscapeDataString(value)
    End Function


    '------------------------------

    '------------------------------
    ' for format="xml"
    ' turns a full url to shorten url
    '------------------------------
    Public Function shorten(ByVal ToShorten As bly_shorten_parameters) As bly_shorten_results

        ' All fields of a fresh result start as String.Empty and its Status object already exists,
        ' so anything the reply does not fill stays empty rather than Nothing.
        Dim ret_val As New bly_shorten_results
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument

        query = bly_path & "shorten?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        ' A VB string comparison treats Nothing as equal to String.Empty, so a property set to
        ' Nothing is skipped just like an empty one.
        If ToShorten.Long_URL <> String.Empty Then query = query & "&uri=" & enc(ToShorten.Long_URL)
        If ToShorten.Domain <> String.Empty Then query = query & "&domain=" & enc(ToShorten.Domain)
        If ToShorten.x_login <> String.Empty Then query = query & "&x_login=" & enc(ToShorten.x_login)
        If ToShorten.x_apiKey <> String.Empty Then query = query & "&x_apiKey=" & enc(ToShorten.x_apiKey)

        ' A blocking GET. Network or HTTP errors from DownloadString and malformed XML from Parse
        ' are not caught here and reach the caller as exceptions, so a result is returned only
        ' after a well-formed XML reply.
        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        ' Success is decided by the reply's status_code text being exactly "200", not by the HTTP
        ' status. On any other code, only Status is filled and the data fields keep their empty
        ' defaults. Each Element lookup expects that element to be present; a missing one yields
        ' Nothing, and reading its Value then raises NullReferenceException.
        If doc.Root.Element("status_code").Value = "200" Then
            ret_val.URL = doc.Root.Element("data").Element("url").Value
            ret_val.Hash = doc.Root.Element("data").Element("hash").Value
            ret_val.Global_Hash = doc.Root.Element("data").Element("global_hash").Value
            ret_val.Long_URL = doc.Root.Element("data").Element("long_url").Value
            ret_val.New_Hash = doc.Root.Element("data").Element("new_hash").Value

            ' Status is written in both branches, so a caller can read Status_Code to tell which
            ' branch ran.
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val

    End Function
    '------------------------------
    ' shortcut to shorten url without all the extra of "shorten"
    '------------------------------
    Public Function shorten(ByVal ToShorten As String) As String
        ' Only the long URL is set, so no domain or x_ fields are sent. The object overload is
        ' chosen because p is typed bly_shorten_parameters.
        Dim p As New bly_shorten_parameters
        p.Long_URL = ToShorten
        ' Only the short URL is returned. After a non-"200" reply it is String.Empty, so callers
        ' of this overload see an empty string and never the status.
        Return shorten(p).URL
    End Function
    '------------------------------
    ' shortcut to expand url without all the extra of "expand"
    '------------------------------
    Public Function expand(ByVal ToExpand As String) As String
        ' Only Short_URL is set, so the query carries shortUrl and no hash.
        Dim E As New bly_expand_parameters
        E.Short_URL = ToExpand
        ' Returns just the long URL. It is String.Empty when the reply's status_code is not "200".
        Return expand(E).Long_URL
    End Function
    '------------------------------
    ' for format="xml"
    ' Turns hashes and short URLs to regular long URLs.
    '------------------------------
    Public Function expand(ByVal ToExpand As bly_expand_parameters) As bly_expand_results
        Dim ret_val As New bly_expand_results
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument

        ' Hash and shortUrl are both optional. When both are set, both are sent; when neither is
        ' set, the query carries only credentials and format.
        query = bly_path & "expand?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        If ToExpand.Hash <> String.Empty Then query = query & "&hash=" & enc(ToExpand.Hash)
        If ToExpand.Short_URL <> String.Empty Then query = query & "&shortUrl=" & enc(ToExpand.Short_URL)

        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        ' The same status test as shorten: data is copied only for "200", otherwise only Status is
        ' set and the other fields stay empty.
        If doc.Root.Element("status_code").Value = "200" Then
            ret_val.Short_URL = doc.Root.Element("data").Element("short_url").Value
            ret_val.User_Hash = doc.Root.Element("data").Element("user_hash").Value
            ret_val.Global_hash = doc.Root.Element("data").Element("global_hash").Value
            ret_val.Long_URL = doc.Root.Element("data").Element("long_url").Value
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val
    End Function
    '------------------------------
    ' for format="xml"
    ' Returns the number of clicks on a single shortened URL.
    '------------------------------
    Public Function clicks(ByVal linkData As bly_clicks_parameters) As bly_clicks_results
        Dim ret_val As New bly_clicks_results
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument

        ' Built the same way as in expand: Hash and Short_URL are each added only when non-empty.
        query = bly_path & "clicks?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        If linkData.Hash <> String.Empty Then query = query & "&hash=" & enc(linkData.Hash)
        If linkData.Short_URL <> String.Empty Then query = query & "&shortUrl=" & enc(linkData.Short_URL)

        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        If doc.Root.Element("status_code").Value = "200" Then
            ret_val.Short_URL = doc.Root.Element("data").Element("short_url").Value
            ret_val.User_hash = doc.Root.Element("data").Element("user_hash").Value
            ret_val.Global_hash = doc.Root.Element("data").Element("global_hash").Value
            ' Click counts are kept as the reply's text, not parsed to numbers. A count of 12 is
            ' stored as "12", so a caller must convert it before doing arithmetic.
            ret_val.Global_clicks = doc.Root.Element("data").Element("global_clicks").Value
            ret_val.User_clicks = doc.Root.Element("data").Element("user_clicks").Value

            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val
    End Function
    '------------------------------
    ' for format="xml"
    ' Return the bit.ly encoding for a long URL.
    ' This is an early adopter feature. 
    '------------------------------
    Public Function look(ByVal ParamArray URL As String()) As bly_look
        Dim ret_val As New bly_look
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument


        ' Each argument of the ParamArray is added as its own url= parameter, in order. For
        ' example, look("a", "b") appends &url=a&url=b; with no arguments the query carries no url
        ' at all.
        query = bly_path & "lookup?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        For Each u As String In URL
            query = query & "&url=" & enc(u)
        Next

        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        If doc.Root.Element("status_code").Value = "200" Then
            Dim ret_val_inner As bly_look_inner

            ' Descendants matches data elements at any depth, not only children of the root. Each
            ' match becomes a new bly_look_inner, so a reply with three data elements yields three
            ' entries. Elements(...).Value is the VB helper that reads the first child of that
            ' name.
            For Each e As XElement In doc.Descendants("data")
                ret_val_inner = New bly_look_inner
                ret_val_inner.Global_hash = e.Elements("global_hash").Value
                ret_val_inner.Short_URL = e.Elements("short_url").Value
                ret_val_inner.URL = e.Elements("url").Value
                ret_val.Look.Add(ret_val_inner)
            Next


            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ' On failure, Look stays the empty list created with the result, so a caller can still
            ' loop over it.
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val

    End Function
    '------------------------------
    ' for format="xml"
    ' Checks if a bit.ly login and apiKey pair is valid.
    '------------------------------
    Public Function validate(ByVal x_data As bly_validate_parameters) As bly_validate_results
        Dim ret_val As New bly_validate_results
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument

        ' The stored login and apiKey authenticate the request. x_login and x_apiKey are the
        ' separate pair being checked, and each is sent only when non-empty.
        query = bly_path & "validate?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        If x_data.x_login <> String.Empty Then query = query & "&x_login=" & enc(x_data.x_login)
        If x_data.x_apiKey <> String.Empty Then query = query & "&x_apiKey=" & enc(x_data.x_apiKey)

        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        If doc.Root.Element("status_code").Value = "200" Then
            ' Read only in the "200" branch.
            ret_val.Valid = doc.Root.Element("data").Element("valid").Value

            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val
    End Function
    '------------------------------
    ' for format="xml"
    ' Show whether given domain is a bitly pro domain.
    '------------------------------
    Public Function pro_domain(ByVal domainData As bly_pro_domain_parameters) As bly_pro_domain_results
        Dim ret_val As New bly_pro_domain_results
        Dim query As String
        Dim client As New WebClient
        Dim buff As String
        Dim doc As XDocument

        ' The endpoint name differs from the method name: the request goes to bitly_pro_domain.
        ' Domain is sent only when non-empty.
        query = bly_path & "bitly_pro_domain?login=" & enc(our_login) & "&apiKey=" & enc(our_apiKey) & "&" & bly_format
        If domainData.Domain <> String.Empty Then query = query & "&domain=" & enc(domainData.Domain)

        buff = client.DownloadString(query)
        doc = XDocument.Parse(buff)
        If doc.Root.Element("status_code").Value = "200" Then
            ' Both values are copied as text. Bitly_pro_domain is not converted to a Boolean, so
            ' callers compare the string themselves.
            ret_val.Bitly_pro_domain = doc.Root.Element("data").Element("bitly_pro_domain").Value
            ret_val.Domain = doc.Root.Element("data").Element("domain").Value

            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        Else
            ret_val.Status.Status_Code = doc.Root.Element("status_code").Value
            ret_val.Status.Status_txt = doc.Root.Element("status_txt").Value
        End If

        Return ret_val
    End Function

End Class


''' <summary>
''' Every field starts as String.Empty, so a field left unset is not added to the request.
''' </summary>
Public Class bly_shorten_parameters
    Public Sub New()

    End Sub
    Private _Long_URL As String = String.Empty
    Private _Domain As String = String.Empty
    ''' <summary>
    ''' x_login and x_apiKey go out as their own query parameters, alongside the login and apiKey of
    ''' the bitly instance, which are always sent.
    ''' </summary>
    Private _x_login As String = String.Empty
    Private _x_apiKey As String = String.Empty
    Public Property Long_URL() As String
        Get
            Return _Long_URL
        End Get
        Set(ByVal value As String)
            _Long_URL = value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property
    Public Property x_login() As String
        Get
            Return _x_login
        End Get
        Set(ByVal value As String)
            _x_login = value
        End Set
    End Property
    Public Property x_apiKey() As String
        Get
            Return _x_apiKey
        End Get
        Set(ByVal value As String)
            _x_apiKey = value
        End Set
    End Property
End Class

''' <summary>
''' Filled by the object overload of bitly.shorten: the data properties only after a "200" reply,
''' Status in every case.
''' </summary>
Public Class bly_shorten_results
    Public Sub New()

    End Sub
    Private _URL As String = String.Empty
    Private _Hash As String = String.Empty
    Private _Global_Hash As String = String.Empty
    Private _Long_URL As String = String.Empty
    Private _New_Hash As String = String.Empty
    ''' <summary>
    ''' Created with the object, so shorten can set Status_Code and Status_txt directly without
    ''' creating it first.
    ''' </summary>
    Public Status As New bly_error_status
    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
        End Set
    End Property
    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(ByVal value As String)
            _Hash = value
        End Set
    End Property
    Public Property Global_Hash() As String
        Get
            Return _Global_Hash
        End Get
        Set(ByVal value As String)
            _Global_Hash = value
        End Set
    End Property
    Public Property Long_URL() As String
        Get
            Return _Long_URL
        End Get
        Set(ByVal value As String)
            _Long_URL = value
        End Set
    End Property
    Public Property New_Hash() As String
        Get
            Return _New_Hash
        End Get
        Set(ByVal value As String)
            _New_Hash = value
        End Set
    End Property
End Class

''' <summary>
''' Inputs for bitly.expand. Either or both of Hash and Short_URL may be set, and an empty one is
''' left out of the query.
''' </summary>
Public Class bly_expand_parameters
    Public Sub New()

    End Sub
    Private _Hash As String = String.Empty
    Private _Short_URL As String = String.Empty
    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(ByVal value As String)
            _Hash = value
        End Set
    End Property
    Public Property Short_URL() As String
        Get
            Return _Short_URL
        End Get
        Set(ByVal value As String)
            _Short_URL = value
        End Set
    End Property
End Class

''' <summary>
''' Output of the object overload of bitly.expand. The string overload hands back only Long_URL and
''' drops the rest, Status included.
''' </summary>
Public Class bly_expand_results
    Public Sub New()

    End Sub
    Private _Short_URL As String = String.Empty
    Private _User_Hash As String = String.Empty
    Private _Global_hash As String = String.Empty
    Private _Long_URL As String = String.Empty
    Public Status As New bly_error_status
    Public Property Short_URL() As String
        Get
            Return _Short_URL
        End Get
        Set(ByVal value As String)
            _Short_URL = value
        End Set
    End Property
    Public Property User_Hash() As String
        Get
            Return _User_Hash
        End Get
        Set(ByVal value As String)
            _User_Hash = value
        End Set
    End Property
    Public Property Global_hash() As String
        Get
            Return _Global_hash
        End Get
        Set(ByVal value As String)
            _Global_hash = value
        End Set
    End Property
    Public Property Long_URL() As String
        Get
            Return _Long_URL
        End Get
        Set(ByVal value As String)
            _Long_URL = value
        End Set
    End Property
End Class


''' <summary>
''' Follows the same rules as bly_expand_parameters and is consumed by bitly.clicks: Hash becomes
''' hash= and Short_URL becomes shortUrl=, each only when non-empty.
''' </summary>
Public Class bly_clicks_parameters
    Public Sub New()

    End Sub
    Private _Short_URL As String = String.Empty
    Private _Hash As String = String.Empty
    Public Property Short_URL() As String
        Get
            Return _Short_URL
        End Get
        Set(ByVal value As String)
            _Short_URL = value
        End Set
    End Property
    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(ByVal value As String)
            _Hash = value
        End Set
    End Property
End Class

''' <summary>
''' Output of bitly.clicks. The click counts and hashes are strings copied from the reply's data
''' element after a "200" status.
''' </summary>
Public Class bly_clicks_results

    Public Sub New()

    End Sub
    Private _Short_URL As String = String.Empty
    Private _Global_hash As String = String.Empty
    Private _User_hash As String = String.Empty
    Private _User_clicks As String = String.Empty
    Private _Global_clicks As String = String.Empty
    Public Status As New bly_error_status

    Public Property Short_URL() As String
        Get
            Return _Short_URL
        End Get
        Set(ByVal value As String)
            _Short_URL = value
        End Set
    End Property
    Public Property Global_hash() As String
        Get
            Return _Global_hash
        End Get
        Set(ByVal value As String)
            _Global_hash = value
        End Set
    End Property
    Public Property User_hash() As String
        Get
            Return _User_hash
        End Get
        Set(ByVal value As String)
            _User_hash = value
        End Set
    End Property
    Public Property User_clicks() As String
        Get
            Return _User_clicks
        End Get
        Set(ByVal value As String)
            _User_clicks = value
        End Set
    End Property
    Public Property Global_clicks() As String
        Get
            Return _Global_clicks
        End Get
        Set(ByVal value As String)
            _Global_clicks = value
        End Set
    End Property

End Class

''' <summary>
''' Look is created together with the object and holds one entry per data element of the reply,
''' in document order.
''' </summary>
Public Class bly_look
    Public Sub New()

    End Sub
    Public Look As New List(Of bly_look_inner)
    Public Status As New bly_error_status
End Class

''' <summary>
''' One long URL of a lookup reply. A field missing from the reply is left Nothing.
''' </summary>
Public Class bly_look_inner
    Public Sub New()

    End Sub
    ''' <summary>
    ''' look assigns all three properties for every entry it builds, so these String.Empty defaults
    ''' are replaced by the reply's values or by Nothing.
    ''' </summary>
    Private _Global_hash As String = String.Empty
    Private _Short_URL As String = String.Empty
    Private _URL As String = String.Empty
    Public Property Global_hash() As String
        Get
            Return _Global_hash
        End Get
        Set(ByVal value As String)
            _Global_hash = value
        End Set
    End Property
    Public Property Short_URL() As String
        Get
            Return _Short_URL
        End Get
        Set(ByVal value As String)
            _Short_URL = value
        End Set
    End Property
    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
        End Set
    End Property
End Class

''' <summary>
''' Holds the login and apiKey pair to be checked. It is distinct from the credentials of the bitly
''' instance that sends the request.
''' </summary>
Public Class bly_validate_parameters
    Public Sub New()

    End Sub
    Private _x_login As String = String.Empty
    Private _x_apiKey As String = String.Empty
    Public Property x_login() As String
        Get
            Return _x_login
        End Get
        Set(ByVal value As String)
            _x_login = value
        End Set
    End Property
    Public Property x_apiKey() As String
        Get
            Return _x_apiKey
        End Get
        Set(ByVal value As String)
            _x_apiKey = value
        End Set
    End Property
End Class

''' <summary>
''' Valid holds the service's text as sent, "1" or "0"; it stays empty after a non-"200" reply.
''' </summary>
Public Class bly_validate_results
    Public Sub New()

    End Sub
    Private _Valid As String = String.Empty
    Public Status As New bly_error_status
    Public Property Valid() As String
        Get
            Return _Valid
        End Get
        Set(ByVal value As String)
            _Valid = value
        End Set
    End Property
End Class

''' <summary>
''' Domain starts as String.Empty, so it is not added to the request when left unset.
''' </summary>
Public Class bly_pro_domain_parameters
    Public Sub New()

    End Sub
    Private _Domain As String = String.Empty
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property
End Class

''' <summary>
''' Output of bitly.pro_domain. Domain is taken from the reply's data, not copied from the
''' parameters that were sent.
''' </summary>
Public Class bly_pro_domain_results
    Public Sub New()

    End Sub
    Private _Bitly_pro_domain As String = String.Empty
    Private _Domain As String = String.Empty
    Public Status As New bly_error_status
    Public Property Bitly_pro_domain() As String
        Get
            Return _Bitly_pro_domain
        End Get
        Set(ByVal value As String)
            _Bitly_pro_domain = value
        End Set
    End Property
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property
End Class


''' <summary>
''' The status holder shared by every result class. Status_Code holds the reply's status_code as
''' text, and "200" is the only value bitly treats as success. Both properties stay String.Empty
''' until a method fills them.
''' </summary>
Public Class bly_error_status
    Public Sub New()

    End Sub
    Private _Status_Code As String = String.Empty
    Private _Status_txt As String = String.Empty

    Public Property Status_Code() As String
        Get
            Return _Status_Code
        End Get
        Set(ByVal value As String)
            _Status_Code = value
        End Set
    End Property
    Public Property Status_txt() As String
        Get
            Return _Status_txt
        End Get
        Set(ByVal value As String)
            _Status_txt = value
        End Set
    End Property


End Class
