Imports Galtario.Data.WebAuth
Imports Xunit

''' <summary>
''' The OAuth 1.0 HMAC-SHA1 signature against the worked examples of RFC 5849.
''' </summary>
Public Class OAuthSignatureTests

    Private Shared Function Pairs(ParamArray nameValues() As String) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        For i = 0 To nameValues.Length - 1 Step 2
            result.Add(New KeyValuePair(Of String, String)(nameValues(i), nameValues(i + 1)))
        Next
        Return result
    End Function

    ''' <summary>§3.4.1: the request of the example, its base string URI and its normalized parameters.</summary>
    <Fact>
    Public Sub BaseStringOfRfc5849Section341()
        Dim normalizedUrl As String = Nothing
        Dim normalizedParameters As String = Nothing
        ' The body c2&amp;a3=2+q and the Authorization header's parameters; realm is not signed.
        OAuthBase.GenerateSignature(New Uri("http://example.com/request?b5=%3D%253D&a3=a&c%40=&a2=r%20b"), "post", "s", "t",
            Pairs("c2", "", "a3", "2 q", "oauth_consumer_key", "9djdj82h48djs9d2", "oauth_token", "kkk9d7dh3k39sjv7",
                  "oauth_signature_method", "HMAC-SHA1", "oauth_timestamp", "137131201", "oauth_nonce", "7d8f3e4a",
                  "oauth_signature", "bYT5CMsGcbgUdFHObYMEfcx6bsw="),
            normalizedUrl, normalizedParameters)

        Assert.Equal("http://example.com/request", normalizedUrl)
        Assert.Equal("a2=r%20b&a3=2%20q&a3=a&b5=%3D%253D&c%40=&c2=&oauth_consumer_key=9djdj82h48djs9d2" &
                     "&oauth_nonce=7d8f3e4a&oauth_signature_method=HMAC-SHA1&oauth_timestamp=137131201&oauth_token=kkk9d7dh3k39sjv7",
                     normalizedParameters)
        Assert.Equal("POST&http%3A%2F%2Fexample.com%2Frequest&a2%3Dr%2520b%26a3%3D2%2520q%26a3%3Da%26b5%3D%253D%25253D%26c%2540%3D%26c2%3D" &
                     "%26oauth_consumer_key%3D9djdj82h48djs9d2%26oauth_nonce%3D7d8f3e4a%26oauth_signature_method%3DHMAC-SHA1" &
                     "%26oauth_timestamp%3D137131201%26oauth_token%3Dkkk9d7dh3k39sjv7",
                     "POST&" & OAuthBase.UrlEncode(normalizedUrl) & "&" & OAuthBase.UrlEncode(normalizedParameters))
    End Sub

    ''' <summary>§1.2: the signed request for the photo, with its known signature.</summary>
    <Fact>
    Public Sub SignatureOfRfc5849Section12()
        Dim signature = OAuthBase.GenerateSignature(New Uri("http://photos.example.net/photos?file=vacation.jpg&size=original"), "GET",
            "kd94hf93k423kf44", "pfkkdhi9sl3r4s00",
            Pairs("oauth_consumer_key", "dpf43f3p2l4k3l03", "oauth_token", "nnch734d00sl2jdk", "oauth_signature_method", "HMAC-SHA1",
                  "oauth_timestamp", "137131202", "oauth_nonce", "chapoH"),
            Nothing, Nothing)
        Assert.Equal("MdpQcU8iPSUjWoN/UDMsK2sui9I=", signature)
    End Sub

    ''' <summary>§3.4.1.2: scheme and host in lower case, the default port dropped, another kept.</summary>
    <Theory>
    <InlineData("HTTP://EXAMPLE.COM:80/r%20v/X?id=123", "http://example.com/r%20v/X")>
    <InlineData("https://www.example.net:8080/?q=1", "https://www.example.net:8080/")>
    Public Sub BaseStringUriOfRfc5849Section3412(url As String, expected As String)
        Dim normalizedUrl As String = Nothing
        OAuthBase.GenerateSignature(New Uri(url), "GET", "", Nothing, Nothing, normalizedUrl, Nothing)
        Assert.Equal(expected, normalizedUrl)
    End Sub

    ''' <summary>§3.6: only unreserved characters stay; UTF-8 bytes are encoded in upper-case hex.</summary>
    <Fact>
    Public Sub PercentEncodingOfRfc5849Section36()
        Assert.Equal("Ladies%20%2B%20Gentlemen%21%2A~-._", OAuthBase.UrlEncode("Ladies + Gentlemen!*~-._"))
        Assert.Equal("%E2%98%83%C3%A9", OAuthBase.UrlEncode("☃é"))
    End Sub

End Class
