Imports System.Net
Imports Galtario.Helpers
Imports Galtario.Helpers.NetHelper

Namespace WebAuth

  ''' <summary>
  ''' Static helpers that share one values dictionary holding settings, flow state and token fields.
  ''' Each step builds its request from templates in it and writes results back into it.
  ''' </summary>
  Friend Class CoreOAuth2
    '-------------------------------------------------------
    'VARIOUS URI
    '-------------------------------------------------------
    '
    'Client
    'authorization_url:{authorization_url}?scope={scope}&client_id={client_id}&response_type=token&redirect_uri={redirect_uri}
    'get_token_url:{get_token_url}&grant_type=client_credentials&client_id={client_id}&client_secret={client_secret}&scope=read nodes groups
    Friend Enum Field
      ''' <summary>
      ''' Member names serve as dictionary keys and as template variable names such as {client_id},
      ''' so renaming a member changes both what is stored and what templates resolve.
      ''' </summary>
      authorization_url_format
      get_token_url_format
      get_token_body_format
      refresh_token_url_format
      refresh_token_body_format
      revoke_token_url_format
      revoke_token_body_format
      authorization_url
      get_token_url
      refresh_token_url
      revoke_token_url
      response_type 'code: for Api Flow, token: for Client Flow
      grant_type
      client_id
      client_secret
      redirect_uri
      redirect_uris
      scope
      [error]
      code
      access_token
      refresh_token
      token_type
      expires_in
      valid_to
      authorization_fields 'list of fields retured in the authorization process
      token_fields 'list of fields retured in getToken process
    End Enum

    '-------------------------------------------------------
    Friend Shared Function SetRequestAuth(request As HttpWebRequest, values As IDictionary(Of String, Object)) As Boolean
      'set oauth2.0 authorization header
      If values Is Nothing Then Return True
      Dim accessToken As Object = Nothing
      Dim tokenType As Object = Nothing
      ' The header is set only when an access_token is held and is not Nothing. Otherwise the
      ' request is left unchanged and True is still returned.
      If AuthParams.TryGetValue(Of Field)(values, Field.access_token, accessToken) AndAlso Not accessToken Is Nothing Then
        ' The token type falls back to Bearer only when the token_type key is absent.
        If Not AuthParams.TryGetValue(Of Field)(values, Field.token_type, tokenType) Then
          tokenType = "Bearer"
        End If
        request.Headers(HttpRequestHeader.Authorization) = tokenType.ToString & " " & accessToken.ToString
      End If
      Return True
    End Function

    Friend Shared Function GetToken(values As IDictionary(Of String, Object), ByRef message As String) As Boolean 'may be few consecutive requests: authorization, get_token, refresh_token
      ' The authorization step runs only when no code is held yet and an authorization URL or
      ' format is configured. Without those, the token request goes out directly.
      If Not AuthParams.HasNonEmptyValue(Of Field)(values, Field.code) AndAlso (AuthParams.HasNonEmptyValue(Of Field)(values, Field.authorization_url) OrElse AuthParams.HasNonEmptyValue(Of Field)(values, Field.authorization_url_format)) Then
        If Not MakeAuthorizationRequest(values, message) Then Return False
      End If
      Return MakeGetTokenRequest(values, message)
    End Function

    Friend Shared Function TokenExpired(values As IDictionary(Of String, Object)) As Boolean
      Dim refreshTokenValue As String = Nothing
      ' Without a refresh token there is nothing to renew, so the token counts as not expired.
      If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token, refreshTokenValue) Then Return False
      'token expiration
      '.Net Date		- "General Date"
      'JSON Date		- "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ"
      Dim validTo As Object = Nothing
      ' A missing or Nothing valid_to counts as expired.
      If Not AuthParams.TryGetValue(Of Field)(values, Field.valid_to, validTo) OrElse validTo Is Nothing Then Return True
      If TypeOf validTo Is Date Then
        ' The ten-second margin renews a token that is about to lapse before it is used.
        If Date.Now.AddSeconds(10) < CDate(validTo) Then Return False
        Return True
      ElseIf TypeOf validTo Is String Then
        Dim value As Date
        ' Only strings in the exact format that UpdateValidTo writes are read. Any other string,
        ' or any other type, counts as expired.
        If Date.TryParseExact(CStr(validTo), "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, value) AndAlso Date.Now.AddSeconds(10) < value Then Return False
      End If
      Return True
    End Function

    Friend Shared Function RefreshToken(values As IDictionary(Of String, Object), expiredOnly As Boolean, ByRef message As String) As Boolean
      If expiredOnly Then
        ' With expiredOnly set, a token that has not expired is not refreshed and False is
        ' returned.
        If Not TokenExpired(values) Then Return False
      ElseIf Not AuthParams.HasNonEmptyValue(Of Field)(values, Field.refresh_token) Then
        Return False
      End If
      Return MakeRefreshTokenRequest(values, message)
    End Function

    Friend Shared Function RevokeToken(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      'if possible then revoke token
      If Not MakeRevokeTokenRequest(values, message) Then Return False
      Return True
    End Function

    Friend Shared Function MakeAuthorizationRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      'params:
      '  authorization_url[_format] [Server=ODBC;Driver=...; url={authorization_url}?scope={scope}&client_id={client_id}&response_type=token&redirect_uri={redirect_uri}]
      '  response_type [code: for Api Flow, token: for Client Flow]
      '  scope
      '  client_id
      '  [redirect_uri || {redirect_uris}]
      '  
      '  
      'result:
      '  scope
      '  client_id
      '  code | error
      'protocol per RFC 6749
      'E.g.:
      '  response_type: code
      'requests:
      '  GET {authorization_url}?
      '        response_type=code
      '        &client_id={client_id}
      '        &redirect_uri={redirect_uri}
      '        &scope={scope}
      'result
      '  {redirect_uri}?code={code}
      '  {redirect_uri}?error={error}

      'set default fields to remove registry after use
      Dim removeFields As New List(Of Field)(New Field() {Field.code, Field.error})

      '[redirect_uri || {redirect_uris}]
      GetRedirectUri(values, removeFields)

      'authorization_url[_format]
      Dim authorizationUrl As String = Nothing
      Dim responseType As String = Nothing

      If Not AuthParams.TryGetValue(Of Field)(values, Field.authorization_url_format, authorizationUrl) OrElse String.IsNullOrEmpty(authorizationUrl) Then authorizationUrl = "{authorization_url}?scope={scope}&client_id={client_id}&response_type={response_type}&redirect_uri={redirect_uri}"
      ' response_type defaults to code. The default is stored so the template can resolve it, then
      ' queued for removal so it is not kept.
      If Not AuthParams.TryGetValue(Of Field)(values, Field.response_type, responseType) Then
        responseType = "code"
        removeFields.Add(Field.response_type)
        AuthParams.SetValue(Of Field)(values, Field.response_type, responseType)
      End If

      Dim variables As New HashSet(Of String)
      ' The built URL is discarded here. The call only collects the variable names that could not
      ' be resolved.
      AuthParams.BuildRequest(authorizationUrl, values, variables)
      If variables.Count > 0 Then
        message = "Not specified variables: " & String.Join(", ", variables)
        Return False
      End If

      'there is no cleanup method specified
      'we can remove registry entries because there are identified by token
      For Each removeField As Field In removeFields
        ' Removal happens after the template is built, so the template can still use these
        ' temporary values.
        AuthParams.RemoveValue(Of Field)(values, removeField)
      Next

      'open flow for user input
      Dim url As String = Nothing
      Dim title As String = Nothing
      message = "Interactive mode not supported"
      Return False
    End Function

    Friend Shared Function MakeGetTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      'params:
      '  get_token_url[_format] [get_token_url]
      '  get_token_body[_format] [grant_type={grant_type}&client_id={client_id}&redirect_uri={redirect_uri}&code={code}]
      '  grant_type [authorization_code]
      '  client_id
      '  client_secret [client_secret]
      '  [redirect_uri || {redirect_uris}]
      '  code
      'result
      '  access_token
      '  expires_in
      '  [other fields]

      'set default fields to remove registry after use
      Dim removeFields As New List(Of Field)(New Field() {Field.access_token, Field.refresh_token, Field.error, Field.valid_to, Field.expires_in})

      '[redirect_uri || {redirect_uris}]
      GetRedirectUri(values, removeFields)

      Dim getTokenUrl As String = Nothing
      Dim getTokenBody As String = Nothing
      Dim grantType As String = Nothing
      Dim tmp As Object = Nothing

      'grant_type [client_credentials]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.grant_type, grantType) AndAlso AuthParams.TryGetValue(Of Field)(values, Field.code, tmp) Then 'code is not empty
        ' grant_type defaults to authorization_code only when a code is held. The default is
        ' queued for removal so it is not kept.
        grantType = "authorization_code"
        removeFields.Add(Field.grant_type)
        AuthParams.SetValue(Of Field)(values, Field.grant_type, grantType)
      End If

      'get_token_url[_format]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.get_token_url_format, getTokenUrl) OrElse String.IsNullOrEmpty(getTokenUrl) Then
        ' Without a format, the URL is just the get_token_url value.
        getTokenUrl = "{get_token_url}"
      End If

      'get_token_body[_format]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.get_token_body_format, getTokenBody) AndAlso getTokenUrl.IndexOf("?"c) < 0 Then
        ' A URL containing '?' is taken to carry its own parameters, so no default body is built.
        ' An explicit body format always wins.
        getTokenBody = "grant_type={grant_type}&client_id={client_id}&client_secret={client_secret}&redirect_uri={redirect_uri}&code={code}"
      End If

      Dim variables As New HashSet(Of String)
      Dim getTokenRequest As String = AuthParams.BuildRequest(getTokenUrl, values, variables)
      ' Both templates report into one set, so every missing name is listed in a single message.
      Dim getTokenContent As String = AuthParams.BuildRequest(getTokenBody, values, variables)
      If variables.Count > 0 Then
        message = "Not specified variables: " & String.Join(", ", variables)
        Return False
      End If

      'there is no cleanup method specified
      'we can remove registry entries because there are identified by token
      For Each removeField As Field In removeFields
        ' Old token, error and expiry fields are dropped after the templates are built, so they
        ' can still appear in them. They are dropped before the request, so a failed request
        ' leaves no stale token behind.
        AuthParams.RemoveValue(Of Field)(values, removeField)
      Next

      'make request
      Dim json As String = Nothing
      ' On any status other than 200, the response text becomes the message.
      If Download(HttpMethod.POST, getTokenRequest, getTokenContent, json) <> 200 Then
        message = json
        Return False
      End If

      'copy result to values
      Dim result As New Dictionary(Of String, Object)
      ' The response is parsed into its own dictionary so that an error or a missing access_token
      ' leaves values without a partial result.
      AuthParams.AppendJsonValues(result, json)

      'check for error
      If AuthParams.TryGetValue(Of Field)(result, Field.error, tmp) Then
        message = tmp.ToString
        Return False
      End If

      'check for required values
      If Not AuthParams.TryGetValue(Of Field)(result, Field.access_token, tmp) Then
        message = json
        Return False
      End If

      'remove code from values
      AuthParams.RemoveValue(Of Field)(values, Field.code)

      ' Records which keys make up the token, in order. GetTokenJson serializes in this order and
      ' ClearToken removes these keys.
      Dim tokenFields As New List(Of String)

      'process authorization_fields
      If AuthParams.TryGetValue(Of Field)(values, Field.authorization_fields, tmp) AndAlso TypeOf tmp Is IList(Of String) Then
        Dim listAuthFields As IList(Of String) = CType(tmp, IList(Of String))
        For Each item In listAuthFields
          ' Authorization fields that the response did not return are kept in the token list. code
          ' is excluded because it was removed above.
          If Not AuthParams.ContainsKey(Of String)(result, item) AndAlso Not String.Equals(item, "code", StringComparison.OrdinalIgnoreCase) Then tokenFields.Add(item)
        Next
      End If

      'update valid_to
      UpdateValidTo(result)
      ' valid_to is listed even when the response had no expires_in and so none was set.
      tokenFields.Add(Field.valid_to.ToString)

      'copy result to values
      For Each item In result
        ' valid_to is listed already.
        If Not tokenFields.Contains(item.Key) Then tokenFields.Add(item.Key)
        ' Response values overwrite existing keys of the same name.
        values(item.Key) = item.Value
      Next

      'process token_fields
      If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, tmp) AndAlso Not tmp Is Nothing AndAlso TypeOf tmp Is IList(Of String) Then
        Dim listTokenFields As IList(Of String) = CType(tmp, IList(Of String))
        For Each item In listTokenFields
          ' Previously listed token fields that the response did not return stay in the list.
          If Not AuthParams.ContainsKey(Of String)(result, item) AndAlso Not String.Equals(item, "code", StringComparison.OrdinalIgnoreCase) AndAlso Not tokenFields.Contains(item) Then tokenFields.Add(item)
        Next
      End If

      'update token_fields
      AuthParams.SetValue(Of Field)(values, Field.token_fields, tokenFields)

      Return True
    End Function

    Friend Shared Function MakeRefreshTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      'params:
      '  refresh_token_url[_format] [get_token_url]
      '  refresh_token_body[_format] [client_id={client_id}&client_secret={client_secret}&grant_type=refresh_token&refresh_token={refresh_token}]
      '  grant_type [refresh_token] [client_credentials]
      '  refresh_token
      '  client_id
      '  client_secret
      'result
      '  access_token
      '  expires_in
      '  valid_to
      '  refresh_token [optional]
      'protocol per RFC 6749
      'https://accounts.google.com/o/oauth2/token
      'Content-Type: application/x-www-form-urlencoded
      '  refresh_token={refresh_token}
      ' &client_id={client_id}
      ' &client_secret={client_secret}
      ' &grant_type=refresh_token

      'set default fields to remove registry after use
      Dim removeFields As New List(Of Field)()
      Dim refreshTokenUrl As String = Nothing
      Dim refreshTokenBody As String = Nothing
      Dim grantType As String = Nothing

      'grant_type [refresh_token] [client_credentials]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.grant_type, grantType) OrElse String.Equals(grantType, "authorization_code", StringComparison.OrdinalIgnoreCase) Then
        ' A missing or authorization_code grant type becomes refresh_token only for building the
        ' request. It is queued for removal, so the stored grant_type is gone afterwards.
        grantType = "refresh_token"
        removeFields.Add(Field.grant_type)
        AuthParams.SetValue(Of Field)(values, Field.grant_type, grantType)
      End If

      'refresh_token_url[_format]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token_url_format, refreshTokenUrl) OrElse String.IsNullOrEmpty(refreshTokenUrl) Then
        refreshTokenUrl = "{refresh_token_url}"
      End If

      'refresh_token_body[_format]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token_body_format, refreshTokenBody) AndAlso refreshTokenUrl.IndexOf("?"c) < 0 Then
        ' The default body is used only when no body format is set and the URL has no '?'.
        refreshTokenBody = "refresh_token={refresh_token}&client_id={client_id}&client_secret={client_secret}&grant_type={grant_type}"
      End If

      Dim variables As New HashSet(Of String)
      Dim refreshTokenRequest As String = AuthParams.BuildRequest(refreshTokenUrl, values, variables)
      Dim refreshTokenContent As String = AuthParams.BuildRequest(refreshTokenBody, values, variables)
      If variables.Count > 0 Then
        message = "Not specified variables: " & String.Join(", ", variables)
        Return False
      End If

      'there is no cleanup method specified
      'we can remove registry entries because there are identified by token
      For Each removeField As Field In removeFields
        ' Removal happens after building, so the templates could still use the temporary
        ' grant_type.
        AuthParams.RemoveValue(Of Field)(values, removeField)
      Next

      'make request
      Dim json As String = Nothing
      ' On 200, the response is written straight into values and valid_to is recomputed from its
      ' expires_in.
      If Download(HttpMethod.POST, refreshTokenRequest, refreshTokenContent, json) <> 200 Then
        message = json
        Return False
      End If

      'copy result to values
      AuthParams.AppendJsonValues(values, json)

      'update valid_to
      UpdateValidTo(values)

      Return True
    End Function

    Friend Shared Function MakeRevokeTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      'params:
      '  revoke_token_url[_format] [https://.../revoke?token={refresh_token}]
      '  refresh_token
      '  client_id
      '  client_secret
      Dim revokeTokenUrl As String = Nothing
      Dim revokeTokenBody As String = Nothing
      ' Only revoke_token_url_format is checked, so a bare revoke_token_url alone sends nothing.
      ' False is returned with message unchanged.
      If Not AuthParams.TryGetValue(Of Field)(values, Field.revoke_token_url_format, revokeTokenUrl) OrElse String.IsNullOrEmpty(revokeTokenUrl) Then
        revokeTokenUrl = "{revoke_token_url}"
        Return False 'Revoke url is not defined
      End If
      'revoke_token_body[_format]
      If Not AuthParams.TryGetValue(Of Field)(values, Field.revoke_token_body_format, revokeTokenBody) AndAlso revokeTokenUrl.IndexOf("?"c) < 0 Then
        ' The default body sends the refresh token, not the access token.
        revokeTokenBody = "token={refresh_token}"
      End If
      Dim variables As New HashSet(Of String)
      Dim revokeTokenRequest As String = AuthParams.BuildRequest(revokeTokenUrl, values, variables)
      Dim revokeTokenContent As String = AuthParams.BuildRequest(revokeTokenBody, values, variables)
      If variables.Count > 0 Then
        message = "Not specified variables: " & String.Join(", ", variables)
        Return False
      End If
      Dim json As String = Nothing
      If Download(HttpMethod.POST, revokeTokenRequest, revokeTokenContent, json) <> 200 Then
        message = json
        Return False
      End If
      ' Token fields are cleared only after the server answers 200.
      ClearToken(values)
      Return True
    End Function

    Friend Shared Function PackConnectionString(values As IDictionary(Of String, Object)) As String
      If values Is Nothing Then Return Nothing
      ' The copy uses case-insensitive keys, so the caller's dictionary keeps its fields and
      ' removals match any key casing.
      Dim temp As New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
      'remove runtime fields, tokens and other long fields to make connection string shorter
      For Each debugField As Field In GetDebugFields()
        AuthParams.RemoveValue(Of Field)(temp, debugField)
      Next
      ' Per-flow state and the field lists are left out of the connection string.
      For Each removeField As Field In {Field.code, Field.error, Field.authorization_fields, Field.token_fields}
        AuthParams.RemoveValue(Of Field)(temp, removeField)
      Next
      Return AuthParams.PackConnectionString(temp)
    End Function

    Friend Shared Function GetAuthJson(values As IDictionary(Of String, Object)) As String
      'return json with authorization parameters (authorization_url, client_id...)
      'use values in sequence of authorization_fields
      Dim authFields As Object = Nothing
      ' Returns Nothing when no authorization field list is held.
      If AuthParams.TryGetValue(Of Field)(values, Field.authorization_fields, authFields) AndAlso TypeOf authFields Is IList(Of String) Then
        Return AuthParams.SerializeToJson(Of String)(values, CType(authFields, IList(Of String)))
      End If
      Return Nothing
    End Function

    Friend Shared Function GetTokenJson(values As IDictionary(Of String, Object)) As String
      'return json with token (access_token, expires_in...)
      'use values in sequence of token_fields
      Dim tokenFields As Object = Nothing
      If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, tokenFields) AndAlso TypeOf tokenFields Is IList(Of String) Then
        Return AuthParams.SerializeToJson(Of String)(values, CType(tokenFields, IList(Of String)))
      End If
      'default fields for serialization
      Return AuthParams.SerializeToJson(Of Field)(values, New Field() {Field.access_token, Field.refresh_token, Field.scope, Field.token_type, Field.expires_in, Field.valid_to})
    End Function

    Private Shared Function GetRedirectUri(values As IDictionary(Of String, Object), removeFields As IList(Of Field)) As String
      'E.g.:
      '  redirect_uris: urn:ietf:wg:oauth:2.0:dbgate, https://www.googleapis.com/oauth2/v3/userinfo
      '  redirect_uri : urn:ietf:wg:oauth:2.0:dbgate
      'get one redirect_uri from union redirect_uris+redirect_uri fields

      Dim redirectUri As String = Nothing
      ' An explicit redirect_uri wins over the list and is never queued for removal.
      If AuthParams.TryGetValue(Of Field)(values, Field.redirect_uri, redirectUri) Then Return redirectUri

      'get first in redirect_uris
      Dim tmp As Object = Nothing
      If AuthParams.TryGetValue(Of Field)(values, Field.redirect_uris, tmp) AndAlso TypeOf tmp Is IList(Of String) Then
        Dim listRedirectUris As IList(Of String) = CType(tmp, IList(Of String))
        If listRedirectUris.Count > 0 Then
          ' The first listed URI is stored for template use and queued for removal, so it is not
          ' kept.
          redirectUri = listRedirectUris(0)
          removeFields.Add(Field.redirect_uri)
          'add redirect_uri to connection string
          AuthParams.SetValue(Of Field)(values, Field.redirect_uri, redirectUri)
          Return redirectUri
        End If
      End If

      'there is no redirect_uris
      Return redirectUri
    End Function

    Private Shared Sub ParseAuthorizationUrl(url As String, title As String, values As IDictionary(Of String, Object))
      'result
      '  scope
      '  client_id
      '  code | error
      'E.g.:
      'Protocol per RFC 6749
      'url generated in authorization request E.g.:
      '  response_type: code
      'have a format: 
      '  {redirect_uri}?code={code}
      Dim index As Integer = url.IndexOf("?")
      ' With no '?', index is -1 and the whole URL is parsed as query text.
      Dim pairs As String() = url.Substring(index + 1).Split("&"c)
      Dim code As String = Nothing
      Dim listAuthorizationFields As New List(Of String)
      For Each item In pairs
        If String.IsNullOrEmpty(item) Then Continue For
        Dim parts() As String = item.Split({"="c}, 2)
        If parts.Length = 2 Then
          ' Keys are stored as they appear in the URL, with values unescaped. Each key is recorded
          ' in authorization_fields in order.
          values(parts(0)) = Uri.UnescapeDataString(parts(1))
          listAuthorizationFields.Add(parts(0))
          If String.Equals(parts(0), "code", StringComparison.OrdinalIgnoreCase) Then code = parts(1)
        End If
      Next
      'update list of authorization fields
      AuthParams.SetValue(Of Field)(values, Field.authorization_fields, listAuthorizationFields)

      'get code from title if not present in url
      If String.IsNullOrEmpty(code) Then
        If Not String.IsNullOrEmpty(title) Then
          ' When the URL carries no code, the title text is searched for code=.
          code = AuthParams.GetUrlEncodedValue(title, "code=")
          If Not String.IsNullOrEmpty(code) Then
            AuthParams.SetValue(Of Field)(values, Field.code, code)
          End If
        End If
        ' valid_to changes only if expires_in was among the parsed fields.
        UpdateValidTo(values)
      End If
    End Sub

    ''' <summary>
    ''' Sets valid_to only when expires_in is present. For example, expires_in 3600 at 12:00:00 UTC
    ''' gives valid_to ending T13:00:00.000Z, in the format TokenExpired reads back.
    ''' </summary>
    Private Shared Sub UpdateValidTo(values As IDictionary(Of String, Object))
      Dim expiresIn As Object = Nothing
      'expires_in in seconds (default: 10min=600s)
      If values.TryGetValue(Field.expires_in.ToString, expiresIn) Then
        Dim expires As Integer = 600
        ' NumberStyles.None accepts plain digits only. "3600" parses, but "-1", " 3600" or
        ' "3600.0" fall back to 600 seconds.
        If Not Integer.TryParse(CStr(expiresIn), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, expires) Then
          expires = 600
        End If
        'set valid_to date
        values(Field.valid_to.ToString) = Date.UtcNow.AddSeconds(expires).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", Globalization.CultureInfo.InvariantCulture)
      End If
    End Sub

    Private Shared Sub ClearToken(values As IDictionary(Of String, Object))
      Dim tmp As Object = Nothing
      ' A stored token_fields list replaces the default set, so every key recorded by
      ' MakeGetTokenRequest is removed.
      If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, tmp) AndAlso TypeOf tmp Is IList(Of String) Then
        'if token_fields is defined then it is used to clear token
        For Each item In CType(tmp, IList(Of String))
          AuthParams.RemoveValue(Of String)(values, item)
        Next
      Else
        'else use default fields
        For Each item In {Field.access_token, Field.refresh_token, Field.expires_in, Field.valid_to}
          AuthParams.RemoveValue(Of Field)(values, item)
        Next
      End If
    End Sub

    Private Shared Function GetDebugFields() As IList(Of Field)
      'field not containing long text
      Dim lst As New List(Of Field)
      Return lst
    End Function

  End Class
End Namespace
