' Signs HTTP requests with OAuth 1.0 HMAC-SHA1 Authorization headers and runs token exchanges
' against a provider. Settings and tokens live in one dictionary keyed by Field names, which every
' method reads and updates. GetToken chains MakeAuthorizationRequest and
' MakeGetAccessTokenRequest, and the second runs only when the first succeeds. RefreshToken
' re-posts the session handle unless valid_to is still comfortably ahead. AcquireToken performs
' every signed POST, while AddToken and UpdateValidTo merge replies and compute expiry.
' PackConnectionString, GetAuthJson and GetTokenJson serialize the dictionary for storage or
' output.
Imports Galtario.Helpers

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net
Imports System.Text

Namespace WebAuth
	''' <summary>
	''' Авторизация с помощью протокола OAuth1
	''' </summary>
	Friend Class CoreOAuth1

		''' <summary>
		''' Поля параметров авторизации из документации oAuth
		''' </summary>
		Friend Enum Field
			''' <summary>
			''' Member names double as dictionary keys, as AddToken's use of Field.valid_to.ToString
			''' shows, so renaming a member changes the stored keys.
			''' </summary>
			[consumer_key]
			[consumer_secret]
			[callback]
			[request_token_url]
			[authorization_url]
			[access_token_url]
			[oauth_token]
			[oauth_token_secret]
			[oauth_expires_in]
			[oauth_session_handle]
			[oauth_verifier]
			[valid_to]
			''' <summary>
			''' This is the internal list of reply keys built by AddToken. GetTokenJson uses it to
			''' pick which keys to serialize, and PackConnectionString strips it.
			''' </summary>
			[token_fields]
		End Enum

		Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest, ByVal values As IDictionary(Of String, Object)) As Boolean
			' Without values the request goes out unsigned, yet True is still returned.
			If values Is Nothing Then Return True
			Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
			Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
			Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
			Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
			Return SetRequestAuth(request, consumerKey, consumerSecret, token, tokenSecret)
		End Function

		Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest, ByVal consumerKey As String, ByVal consumerSecret As String) As Boolean
			' Two-legged signing uses an empty token and no token secret.
			Return SetRequestAuth(request, consumerKey, consumerSecret, "", Nothing)
		End Function

		Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest, ByVal consumerKey As String, ByVal consumerSecret As String, ByVal token As String, ByVal tokenSecret As String) As Boolean
			If request Is Nothing Then Return False

			' сначала сгенерируем раздел Authorization для цифровой подписи
			Dim normalizedUrl As String = Nothing
			Dim normalizedRequestParameters As String = Nothing

			Dim oauthParams As New OAuth1Parameters
			With oauthParams
				.OAuthConsumerKey = consumerKey
				.OAuthToken = If(token, "")
			End With

			' The signature covers the request's current URI and method, so changing either after
			' this call would invalidate it. The two normalized outputs are not used here.
			Dim signature As String = OAuthBase.GenerateSignature(request.RequestUri, request.Method, consumerSecret, tokenSecret, oauthParams.Parameters, normalizedUrl, normalizedRequestParameters)
			Dim realm As String = GetRealm(request.RequestUri)

			Dim sb As StringBuilder = New StringBuilder
			' The timestamp and nonce come from the same oauthParams that were signed, so the
			' header matches the signature. The consumer key is written as is, while the token is
			' URL-encoded.
			sb.AppendFormat(CultureInfo.InvariantCulture, "OAuth realm=""{0}""", realm)
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_consumer_key=""{0}""", consumerKey)
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_token=""{0}""", OAuthBase.UrlEncode(token))
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_signature_method=""{0}""", "HMAC-SHA1")
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_signature=""{0}""", Uri.EscapeDataString(signature))
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_timestamp=""{0}""", oauthParams.OAuthTimestamp)
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_nonce=""{0}""", oauthParams.OAuthNonce)
			sb.AppendFormat(CultureInfo.InvariantCulture, ",oauth_version=""{0}""", "1.0")
			request.Headers.Add("Authorization", sb.ToString)
			Return True
		End Function

		''' <summary>
		''' Получение данных авторизации
		''' </summary>
		Friend Shared Function GetToken(ByVal values As IDictionary(Of String, Object), ByRef message As String) As Boolean

			' запрос на авторизацию
			If Not MakeAuthorizationRequest(values, message) Then Return False

			Return MakeGetAccessTokenRequest(values, message)
		End Function

		''' <summary>
		''' Обновление токена (при необходимости)
		''' </summary>
		Friend Shared Function RefreshToken(ByVal values As IDictionary(Of String, Object), ByVal expiredOnly As Boolean, ByRef message As String) As Boolean
			' The parsed string comes back as local time, so both branches compare against
			' DateTime.Now. Example: valid_to 60 s ahead gives Now+10 s < valid_to, so the method
			' returns False without refreshing. A missing value, a value of another type or an
			' unparseable value leads to a refresh.
			If expiredOnly Then ' обновить только в случае истечения срока действия токена
				Dim tokenExpired As Object = Nothing
				If AuthParams.TryGetValue(Of Field)(values, Field.valid_to, tokenExpired) AndAlso tokenExpired IsNot Nothing Then
					Dim dt As Date
					Dim validTo As Date
					If TypeOf tokenExpired Is Date Then
						dt = DateTime.Now
						If dt.AddSeconds(10) < CDate(tokenExpired) Then Return False
					ElseIf TypeOf tokenExpired Is String AndAlso Date.TryParseExact(CStr(tokenExpired),
						"yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ",
						CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, validTo) Then
						dt = DateTime.Now
						If dt.AddSeconds(10) < validTo Then Return False
					End If
				End If
			End If
			Return MakeRefreshTokenRequest(values, message)
		End Function


		' Обработка: временный токен получен
		Friend Shared Function MakeAuthorizationRequest(ByVal values As IDictionary(Of String, Object), ByRef message As String) As Boolean

			' параметры используемого сервиса
			Dim requestTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.request_token_url)
			Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
			Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
			Dim callback As String = AuthParams.GetStringValue(Of Field)(values, Field.callback)

			' получим временный код запроса. код действителен для последующего запроса токена
			Dim context As String = Nothing
			' The request-token step sends only the consumer credentials and the callback, with no
			' token, secret, verifier or session handle. On failure, the reply body or Nothing
			' becomes the message.
			If Not AcquireToken(requestTokenUrl, consumerKey, consumerSecret, Nothing, Nothing, Nothing, callback, Nothing, context) Then
				message = context
				Return False
			End If

			' The reply is a URL-encoded body. A reply without oauth_token returns False without
			' setting any message.
			Dim token As String = AuthParams.GetUrlEncodedValue(context, "oauth_token=")
			Dim tokenSecret As String = AuthParams.GetUrlEncodedValue(context, "oauth_token_secret=")
			If String.IsNullOrEmpty(token) Then Return False
			AuthParams.SetValue(Of Field)(values, Field.oauth_token, token)
			AuthParams.SetValue(Of Field)(values, Field.oauth_token_secret, tokenSecret)

			Dim authorizeUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.authorization_url) & "?oauth_token=" & token

			Dim verifier As String = Nothing
			' интерактивная авторизация не поддерживается
			message = "Interactive mode not supported"
			' After the request token is stored, the method reports failure with this message, so
			' GetToken does not go on to the access-token exchange.
			Return False
		End Function

		' Обработка: окончательный токен получен
		Friend Shared Function MakeGetAccessTokenRequest(ByVal values As IDictionary(Of String, Object), ByRef message As String) As Boolean

			Dim accessTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.access_token_url)
			Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
			Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
			Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
			Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
			Dim verifier As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_verifier)
			Dim callback As String = AuthParams.GetStringValue(Of Field)(values, Field.callback)
			' This exchange posts the request token, its secret and the verifier that are stored
			' in values.
			Dim context As String = Nothing

			' получение идентификатора сеанса и токена доступа
			If Not AcquireToken(accessTokenUrl, consumerKey, consumerSecret, token, tokenSecret, verifier, callback, Nothing, context) Then
				message = context
				Return False
			End If

			' The temporary token, secret and verifier are removed before the merge, and AddToken
			' writes the reply's oauth_token back. If the reply has no oauth_token, values is left
			' without a token and the result is False.
			AuthParams.RemoveValue(Of Field)(values, Field.oauth_token)
			AuthParams.RemoveValue(Of Field)(values, Field.oauth_token_secret)
			AuthParams.RemoveValue(Of Field)(values, Field.oauth_verifier)
			Return AddToken(values, context)
		End Function

		' Обработка: обновление основного токена OAuth
		Friend Shared Function MakeRefreshTokenRequest(ByVal values As IDictionary(Of String, Object), ByRef message As String) As Boolean
			' Refresh reuses access_token_url and posts the current token with the session handle
			' in place of a verifier.
			Dim refreshTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.access_token_url)
			Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
			Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
			Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
			Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
			Dim oauthSessionHandle As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_session_handle)

			Dim context As String = Nothing
			If Not AcquireToken(refreshTokenUrl, consumerKey, consumerSecret, token, tokenSecret, Nothing, Nothing, oauthSessionHandle, context) Then
				message = context
				Return False
			End If

			' обновление токенов
			AuthParams.AppendUrlEncodedValues(values, context)
			UpdateValidTo(values)
			Return True
		End Function

		' Добавление значений из кодированной строки запроса url к значениям авторизации (для перезаписи существующих ключей)
		Private Shared Function AddToken(ByVal values As IDictionary(Of String, Object), ByVal contents As String) As Boolean
			If String.IsNullOrEmpty(contents) Then Return False

			' Проверка наличия токена для возможного случая ошибки
			Dim response As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
			AuthParams.AppendUrlEncodedValues(response, contents)
			If Not AuthParams.ContainsKey(Of Field)(response, Field.oauth_token) Then Return False

			Dim list As Object = Nothing
			' Computing valid_to inside the reply dictionary means it is copied into values and
			' listed with the other reply keys.
			UpdateValidTo(response)
			' добавление ключей ответа в строку подключения для сохранения
			Dim tokens As New List(Of String)
			For Each kvp As KeyValuePair(Of String, Object) In response
				' сохранение имени ключа в списке полей токена
				tokens.Add(kvp.Key)
				values(kvp.Key) = kvp.Value
			Next
			' token_fields lists every response key, then valid_to unless the response holds it,
			' then keys from the previous list not listed yet, so GetTokenJson keeps serializing them.
			If Not response.ContainsKey(Field.valid_to.ToString) Then tokens.Add(Field.valid_to.ToString)

			'Добавление полей из существующего списка полей
			If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, list) AndAlso list IsNot Nothing AndAlso TypeOf list Is IList(Of String) Then
				For Each key As String In DirectCast(list, IList(Of String))
					If Not response.ContainsKey(key) AndAlso Not tokens.Contains(key) Then tokens.Add(key)
				Next
			End If
			AuthParams.SetValue(Of Field)(values, Field.token_fields, tokens)
			Return True
		End Function

		' Передача значений строки запроса url с запросом токенов
		Friend Shared Function AcquireToken(ByVal url As String, ByVal consumerKey As String, ByVal consumerSecret As String, ByVal token As String, ByVal tokenSecret As String, ByVal verifier As String,
										ByVal callback As String, ByVal oauthSessionHandle As String, ByRef contents As String) As Boolean
			' This returns False with contents unchanged, so callers copy Nothing into message.
			If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(consumerKey) Then Return False

			' Получение значения Authorization
			Dim oauthParams As New OAuth1Parameters
			With oauthParams
				.OAuthConsumerKey = consumerKey
				.OAuthToken = token
				.OAuthCallback = callback
				.OAuthVerifier = verifier
				.OAuthSessionHandle = oauthSessionHandle
			End With
			Dim normalizedUrl As String = Nothing
			Dim normalizedRequestParameters As String = Nothing
			' The signature is always computed for POST so that it matches the request actually
			' sent.
			Dim signature As String = OAuthBase.GenerateSignature(New Uri(url), "POST", consumerSecret, tokenSecret, oauthParams.Parameters, normalizedUrl, normalizedRequestParameters)
			' The signed parameter string plus the escaped signature forms the POST body.
			normalizedRequestParameters &= "&oauth_signature=" & Uri.EscapeDataString(signature)
			' Only status 200 counts as success. Callers use contents as the token reply on
			' success and as the error message on failure.
			Return NetHelper.Download(HttpMethod.POST, url, normalizedRequestParameters, contents) = 200
		End Function

		''' <summary> 
		''' Подготовка строки подключения
		''' </summary>
		Friend Shared Function PackConnectionString(ByVal values As IDictionary(Of String, Object)) As String
			If values Is Nothing Then Return Nothing
			' удаление внутренних токенов
			Dim package As New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
			For Each fld As Field In {Field.token_fields} ' внутренние токены
				AuthParams.RemoveValue(Of Field)(package, fld)
			Next
			Return AuthParams.PackConnectionString(package)
		End Function

		''' <summary> 
		''' Получение Json-объекта с аутентификационными параметрами только для чтения
		''' </summary>
		Friend Shared Function GetAuthJson(ByVal values As IDictionary(Of String, Object)) As String
			Return AuthParams.SerializeToJson(values,
				New Field() {Field.oauth_token, Field.oauth_token_secret, Field.oauth_verifier}) ' только для чтения
		End Function

		''' <summary> 
		''' Получение Json-объекта с аутентификационными параметрами для токена
		''' </summary>
		''' <remarks>
		''' Не включать oauth_verifier в скрытые переменные, чтобы избежать повторного использования
		''' </remarks>
		Friend Shared Function GetTokenJson(ByVal values As IDictionary(Of String, Object)) As String
			Dim fields As Object = Nothing
			' Without a token_fields list, serialization falls back to five fixed fields;
			' oauth_verifier is not among them.
			If Not AuthParams.TryGetValue(Of Field)(values, Field.token_fields, fields) OrElse Not TypeOf fields Is IList(Of String) Then
				Return AuthParams.SerializeToJson(values,
					New Field() {Field.oauth_token, Field.oauth_token_secret, Field.oauth_session_handle, Field.oauth_expires_in, Field.valid_to})
			Else
				Return AuthParams.SerializeToJson(values, CType(fields, IList(Of String)))
			End If
		End Function

		Friend Shared Function GetRealm(ByVal uri As Uri) As String
			Dim realm As String = String.Format(CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)
			If realm.EndsWith("yahooapis.com", StringComparison.OrdinalIgnoreCase) Then
				Return "yahooapis.com"
			Else
				If (uri.Scheme = "http" And uri.Port = 80) Or (uri.Scheme = "https" And uri.Port = 443) Then
					Return realm
				Else
					Return realm & ":" & uri.Port.ToString("G", CultureInfo.InvariantCulture)
				End If
			End If
		End Function

		Private Shared Sub UpdateValidTo(ByVal values As IDictionary(Of String, Object))
			Dim length As Object = Nothing
			If AuthParams.TryGetValue(Of Field)(values, Field.oauth_expires_in, length) Then
				' A value that is not a plain unsigned integer, including Nothing, falls back to
				' 600 seconds. Example: "3600" sets valid_to to UTC now plus one hour, in the same
				' Z pattern that RefreshToken parses. When oauth_expires_in is absent, valid_to is
				' left unchanged.
				Dim i As Integer = 600
				If Not Integer.TryParse(CStr(length), NumberStyles.None, CultureInfo.InvariantCulture, i) Then i = 600
				AuthParams.SetValue(Of Field)(values, Field.valid_to,
					Date.UtcNow.AddSeconds(i).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", CultureInfo.InvariantCulture))
			End If
		End Sub

	End Class
End Namespace
