' Obtains a forms-authentication cookie by posting credentials as JSON to the
' Authentication_JSON_AppService.axd/Login endpoint, then attaches that cookie to later requests.
' GetAuthCookie works out the service root from the request URL and the login-form location. It
' tries the stored credentials first and, when interactive, falls back to
' GetAuthCookieByServiceInteractive, which prompts up to three times. GetAuthCookieByService makes
' the actual post and cuts the returned cookie at its path attribute, and SetRequestAuth only
' copies that cookie into a Cookie header.
Imports System.Globalization
Imports System.Net
Imports Galtario.Helpers

Namespace WebAuth
	''' <summary>
	''' Извлечение параметров авторизации для получения данных по форме логона
	''' </summary>
	Friend Class CoreAuthForms

		''' <summary>
		''' Подготовка запроса с заголовком авторизации на основе права аутентификации
		''' </summary>
		Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest, ByVal cookie As String) As Boolean
			' An empty cookie leaves the request untouched but still reports success.
			If String.IsNullOrEmpty(cookie) Then Return True
			request.Headers.Add("Cookie", cookie)
			Return True
		End Function

		''' <summary>
		''' Аутентификация на основе логона и пароля с получением cookie-файлов.
		''' </summary>
		Friend Shared Function GetAuthCookie(ByVal url As String, ByVal location As String, ByVal interactive As Boolean,
					ByRef appServiceUrl As String, ByRef username As String, ByRef password As String, ByRef cookie As String) As Boolean
			If String.IsNullOrEmpty(location) Then Return False ' проверка подлинности не требуется
			appServiceUrl = GetAppServiceUrl(url, location)
			cookie = Nothing
			If Not String.IsNullOrEmpty(appServiceUrl) AndAlso Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(password) Then
				' попробуем ранее использованные значения
				If Not GetAuthCookieByService(appServiceUrl, username, password, cookie) Then
					' The stored values are cleared when the service rejects them with 404 or when
					' one of them is empty.
					appServiceUrl = Nothing
					username = Nothing
					password = Nothing
				End If
				' A True result with no cookie, meaning a status other than 200 or 404, falls
				' through to the interactive attempt.
				If Not String.IsNullOrEmpty(cookie) Then Return True
			End If

			If Not interactive Then Return False
			' Success needs a True result and a non-empty cookie, so a cancelled prompt ends as
			' False.
			Return GetAuthCookieByServiceInteractive(appServiceUrl, username, password, cookie) AndAlso Not String.IsNullOrEmpty(cookie)
		End Function

		Friend Shared Function GetAuthCookieByServiceInteractive(ByVal appServiceUrl As String,
					ByRef username As String, ByRef password As String, ByRef cookie As String) As Boolean
			cookie = Nothing
			' A missing username or password is replaced by a fixed placeholder so the first probe
			' can still run; a 200 reply with a cookie ends the method at once.
			Dim auth_username As String = If(username, "user")
			Dim auth_password As String = If(password, "pass")
			If Not GetAuthCookieByService(appServiceUrl, auth_username, auth_password, cookie) Then Return False
			If Not String.IsNullOrEmpty(cookie) Then Return True
			Dim targetName As String = NetHelper.GetTargetName(appServiceUrl)
			' There are at most three prompts. Cancel returns True with cookie still Nothing,
			' which GetAuthCookie turns into False.
			For i As Integer = 3 To 1 Step -1
				If MsgBoxResult.Cancel = CredentialsUI.PromptForPassword(targetName, username, password) Then Return True
				If Not GetAuthCookieByService(appServiceUrl, username, password, cookie) Then Return False
				If Not String.IsNullOrEmpty(cookie) Then Return True
			Next
			Return True
		End Function

		Friend Shared Function GetAuthCookieByService(ByVal appServiceUrl As String,
					ByVal username As String, ByVal password As String, ByRef cookie As String) As Boolean
			If String.IsNullOrEmpty(appServiceUrl) OrElse String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then Return False
			Dim service_url As String = appServiceUrl & If(appServiceUrl(appServiceUrl.Length - 1) = "/", "", "/") & "Authentication_JSON_AppService.axd/Login"
			Dim parameters As New DownloadParameters(service_url, DownloadResult.Cookie)
			parameters.Method = HttpMethod.POST
			parameters.ContentType = "application/json"
			parameters.AllowAutoRedirect = False
			parameters.PostData = String.Format(CultureInfo.InvariantCulture,
				"{{""userName"":""{0}"",""password"":""{1}"",""createPersistentCookie"":false}}", JsonEscape(username), JsonEscape(password))
			' Only 404 returns False. A 200 takes the cookie, and any other status returns True
			' with cookie left as the caller set it.
			Select Case NetHelper.Download(parameters)
				Case 200
					cookie = parameters.Cookie
					' удалим атрибут path, вызывающий ошибки cookie-файла
					If Not String.IsNullOrEmpty(cookie) Then
						For Each s As String In {"path="}
							Dim i As Integer = cookie.IndexOf(s)
							' For "ASPXAUTH=abc; path=/", the index 14 steps back over the space
							' and the semicolon to 12, which leaves "ASPXAUTH=abc". Everything
							' after the match is dropped, and a match at index 0 is left alone.
							If i > 0 Then
								If cookie(i - 1) = " " Then i -= 1
								If i > 0 AndAlso cookie(i - 1) = ";" Then i -= 1
								cookie = cookie.Substring(0, i)
							End If
						Next
					End If
				Case 404
					Return False
			End Select
			Return True
		End Function

		Private Shared Function JsonEscape(ByVal value As String) As String
			If value Is Nothing Then Return value
			' The backslash is escaped first so that the backslashes added for quotes are not
			' doubled.
			Return value.Replace("\", "\\").Replace("""", "\""")
		End Function

		''' <summary>
		''' Определение URL-адреса сайта на основе формы входа и URL-адреса команды
		''' </summary>
		Private Shared Function GetAppServiceUrl(ByVal url As String, ByVal location As String) As String
			If String.IsNullOrEmpty(location) Then Return Nothing
			Dim uri As New Uri(url)
			' A protocol-relative location is resolved against url so that it gains a scheme.
			If location.StartsWith("//", StringComparison.Ordinal) Then location = New Uri(uri, location).ToString()
			If NetHelper.IsUrl(location) Then ' если получен формат URI
				Dim uriLocation As New Uri(location)
				' A login form on another host makes the full request URL the service root.
				If uriLocation.Host <> uri.Host Then Return url
				location = uriLocation.LocalPath
			End If

			Dim parts() As String = uri.LocalPath.Substring(1).Split("/"c)
			Dim partsLocation() As String = location.Substring(1).Split("/"c)
			For i As Integer = 0 To (If(parts.Length < partsLocation.Length, parts.Length, partsLocation.Length) - 1)
				If Not String.Equals(parts(i), partsLocation(i), StringComparison.OrdinalIgnoreCase) Then
					If i = 0 Then Exit For
					Dim path As String = String.Join("/", parts, 0, i) & "/"
					Dim s As String = uri.ToString
					Return s.Substring(0, s.IndexOf(path, StringComparison.Ordinal) + path.Length)
				End If
			Next
			Return uri.GetLeftPart(UriPartial.Authority)
		End Function

	End Class

End Namespace
