Namespace WebAuth

  ''' <summary>
  ''' The protocol parameters of one OAuth 1.0 request (RFC 5849 §3.1). The timestamp and nonce are
  ''' made once, when the object is created, so the signed values and the sent values match.
  ''' </summary>
  Friend Class OAuth1Parameters

    Friend Const SignatureMethod As String = "HMAC-SHA1"
    Friend Const Version As String = "1.0"

    Friend Sub New()
      OAuthTimestamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(System.Globalization.CultureInfo.InvariantCulture)
      ' 32 hex digits: unique per request and safe in a header without encoding.
      OAuthNonce = Guid.NewGuid().ToString("N", System.Globalization.CultureInfo.InvariantCulture)
    End Sub

    Friend Property OAuthConsumerKey As String

    ''' <summary>Nothing leaves oauth_token out; an empty string sends it empty.</summary>
    Friend Property OAuthToken As String

    Friend Property OAuthCallback As String
    Friend Property OAuthVerifier As String
    Friend Property OAuthSessionHandle As String

    ''' <summary>Seconds since 1970-01-01 UTC.</summary>
    Friend Property OAuthTimestamp As String

    Friend Property OAuthNonce As String

    ''' <summary>
    ''' The oauth_* parameters to sign and send. A property that is Nothing is left out.
    ''' </summary>
    Friend ReadOnly Property Parameters As IList(Of KeyValuePair(Of String, String))
      Get
        Dim result As New List(Of KeyValuePair(Of String, String))
        Add(result, "oauth_consumer_key", OAuthConsumerKey)
        Add(result, "oauth_token", OAuthToken)
        Add(result, "oauth_signature_method", SignatureMethod)
        Add(result, "oauth_timestamp", OAuthTimestamp)
        Add(result, "oauth_nonce", OAuthNonce)
        Add(result, "oauth_version", Version)
        Add(result, "oauth_callback", OAuthCallback)
        Add(result, "oauth_verifier", OAuthVerifier)
        Add(result, "oauth_session_handle", OAuthSessionHandle)
        Return result
      End Get
    End Property

    Private Shared Sub Add(list As IList(Of KeyValuePair(Of String, String)), name As String, value As String)
      If value IsNot Nothing Then list.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

  End Class

End Namespace
