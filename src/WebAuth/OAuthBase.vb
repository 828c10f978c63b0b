Namespace WebAuth

  ''' <summary>
  ''' OAuth 1.0 HMAC-SHA1 signatures as RFC 5849 §3.4 defines them.
  ''' </summary>
  Friend NotInheritable Class OAuthBase
    Private Sub New()
    End Sub

    Private Const SignatureParameter As String = "oauth_signature"

    ''' <summary>
    ''' Signs a request (§3.4.2) and returns the signature in Base64, not yet percent-encoded.
    ''' normalizedUrl gets the base string URI (§3.4.1.2) and normalizedRequestParameters the
    ''' normalized parameters (§3.4.1.3.2), which is also a valid form-urlencoded body. The query
    ''' parameters of url are signed along with parameters.
    ''' </summary>
    Friend Shared Function GenerateSignature(url As Uri, httpMethod As String, consumerSecret As String, tokenSecret As String,
                                             parameters As IEnumerable(Of KeyValuePair(Of String, String)),
                                             ByRef normalizedUrl As String, ByRef normalizedRequestParameters As String) As String
      normalizedUrl = NormalizeUrl(url)
      Dim allParameters As List(Of KeyValuePair(Of String, String)) = GetQueryParameters(url.Query)
      If parameters IsNot Nothing Then allParameters.AddRange(parameters)
      normalizedRequestParameters = NormalizeParameters(allParameters)

      ' §3.4.1.1: the method in upper case, then the encoded URI and the encoded parameters.
      Dim signatureBase As String = httpMethod.ToUpperInvariant() & "&" & UrlEncode(normalizedUrl) & "&" & UrlEncode(normalizedRequestParameters)
      ' §3.4.2: the "&" stays even when there is no token secret.
      Dim key As String = UrlEncode(consumerSecret) & "&" & UrlEncode(tokenSecret)

      Using hmac As New System.Security.Cryptography.HMACSHA1(System.Text.Encoding.ASCII.GetBytes(key))
        Return System.Convert.ToBase64String(hmac.ComputeHash(System.Text.Encoding.ASCII.GetBytes(signatureBase)))
      End Using
    End Function

    ''' <summary>
    ''' Percent-encodes as §3.6 requires: the UTF-8 bytes of every character but ALPHA, DIGIT, "-",
    ''' ".", "_" and "~" become "%" and two upper-case hex digits. Nothing gives an empty string.
    ''' </summary>
    Friend Shared Function UrlEncode(value As String) As String
      If String.IsNullOrEmpty(value) Then Return String.Empty

      Dim sb As New System.Text.StringBuilder(value.Length)
      For Each b As Byte In System.Text.Encoding.UTF8.GetBytes(value)
        If (b >= AscW("A"c) AndAlso b <= AscW("Z"c)) OrElse (b >= AscW("a"c) AndAlso b <= AscW("z"c)) OrElse
            (b >= AscW("0"c) AndAlso b <= AscW("9"c)) OrElse b = AscW("-"c) OrElse b = AscW("."c) OrElse b = AscW("_"c) OrElse b = AscW("~"c) Then
          sb.Append(ChrW(b))
        Else
          sb.Append("%"c).Append(b.ToString("X2", System.Globalization.CultureInfo.InvariantCulture))
        End If
      Next
      Return sb.ToString()
    End Function

    ''' <summary>
    ''' §3.4.1.2: scheme and host in lower case, the port only when it is not the default one of
    ''' the scheme, and the path; no query or fragment. For example,
    ''' "HTTP://Example.com:80/r%20v/X?id=1" gives "http://example.com/r%20v/X".
    ''' </summary>
    Private Shared Function NormalizeUrl(url As Uri) As String
      Dim scheme As String = url.Scheme.ToLowerInvariant()
      Dim result As String = scheme & "://" & url.Host.ToLowerInvariant()
      If Not ((scheme = "http" AndAlso url.Port = 80) OrElse (scheme = "https" AndAlso url.Port = 443)) Then
        result &= ":" & url.Port.ToString(System.Globalization.CultureInfo.InvariantCulture)
      End If
      ' AbsolutePath is still percent-encoded, as the path is sent.
      Return result & url.AbsolutePath
    End Function

    ''' <summary>
    ''' §3.4.1.3.1: the query is decoded as application/x-www-form-urlencoded, so "+" is a space.
    ''' A pair without "=" has an empty value.
    ''' </summary>
    Private Shared Function GetQueryParameters(query As String) As List(Of KeyValuePair(Of String, String))
      Dim result As New List(Of KeyValuePair(Of String, String))
      If String.IsNullOrEmpty(query) Then Return result
      If query(0) = "?"c Then query = query.Substring(1)

      For Each pair As String In query.Split("&"c)
        If pair.Length = 0 Then Continue For
        Dim pos As Integer = pair.IndexOf("="c)
        Dim name As String = If(pos < 0, pair, pair.Substring(0, pos))
        Dim value As String = If(pos < 0, String.Empty, pair.Substring(pos + 1))
        result.Add(New KeyValuePair(Of String, String)(FormDecode(name), FormDecode(value)))
      Next
      Return result
    End Function

    Private Shared Function FormDecode(value As String) As String
      Return Uri.UnescapeDataString(value.Replace("+"c, " "c))
    End Function

    ''' <summary>
    ''' §3.4.1.3.2: names and values are encoded, sorted by name and then by value in byte order,
    ''' and joined as name=value pairs with "&amp;". oauth_signature is left out; repeated names
    ''' are all kept.
    ''' </summary>
    Private Shared Function NormalizeParameters(parameters As IEnumerable(Of KeyValuePair(Of String, String))) As String
      Dim encoded As New List(Of KeyValuePair(Of String, String))
      For Each kvp As KeyValuePair(Of String, String) In parameters
        If String.Equals(kvp.Key, SignatureParameter, StringComparison.Ordinal) Then Continue For
        encoded.Add(New KeyValuePair(Of String, String)(UrlEncode(kvp.Key), UrlEncode(kvp.Value)))
      Next

      ' The encoded text is ASCII, so ordinal order is byte order.
      encoded.Sort(Function(x, y)
                     Dim res As Integer = String.CompareOrdinal(x.Key, y.Key)
                     Return If(res <> 0, res, String.CompareOrdinal(x.Value, y.Value))
                   End Function)

      Return String.Join("&", encoded.Select(Function(kvp) kvp.Key & "=" & kvp.Value))
    End Function

  End Class

End Namespace
