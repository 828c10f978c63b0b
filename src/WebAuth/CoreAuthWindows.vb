Imports System.Net
Imports System.Security.Principal
Imports System.Text
Imports Galtario.Helpers

Namespace WebAuth
	''' <summary>
	''' Получение параметров авторизации для интегрированной аутентификации Windows
	''' </summary>
	Friend Class CoreAuthWindows

		''' <summary>
		''' Подготовка запроса с заголовком авторизации на основе аутентификационных данных
		''' </summary>
		Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest, ByVal username As String, ByVal password As String, ByVal useBasic As Boolean) As Boolean
			' Basic sends the pair with the first request and is skipped only when both are empty.
			' Example: 'u' and 'p' encode 'u:p' as 'dTpw'.
			If useBasic Then
				If Not String.IsNullOrEmpty(username) OrElse Not String.IsNullOrEmpty(password) Then
					request.Headers(HttpRequestHeader.Authorization) =
						"Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(username + ":" + password))
				End If
			Else
				' Both empty means the current Windows identity is sent.
				If String.IsNullOrEmpty(username) AndAlso String.IsNullOrEmpty(password) Then
					request.UseDefaultCredentials = True
				Else
					request.Credentials = New NetworkCredential(username, password, Nothing)
				End If
				request.PreAuthenticate = True
			End If
			Return True
		End Function

		''' <summary>
		''' Получение данных аутентификации с проверкой подлинности для интегрированной аутентификации Windows
		''' </summary>
		''' <param name="url">URL, для которого выполняется попытка установить аутентификацию</param>
		''' <param name="username">Проверяемое имя пользователя</param>
		''' <param name="password">Проверяемый пароль</param>
		''' <returns>True: аутентификация выполнена; False: аутентификация отменена или не выполнена</returns>
		''' <remarks>
		''' На случай блокировки аккаунта следует ограничиться несколькими запросами
		''' </remarks>
		Friend Shared Function GetAuthData(ByVal url As String, ByRef username As String, ByRef password As String, useBasic As Boolean) As Boolean
			' Cleared so the first prompt starts blank.
			username = String.Empty
			password = String.Empty
			Dim targetName As String = NetHelper.GetTargetName(url)
			For i As Integer = 3 To 1 Step -1
				If CredentialsUI.PromptForPassword(targetName, username, password) = MsgBoxResult.Cancel Then Return False
				If TestCredentials(url, username, password, useBasic) Then Return True
			Next
			Return False
		End Function

		Private Shared Function TestCredentials(ByVal url As String, ByVal username As String, ByVal password As String, ByVal useBasic As Boolean) As Boolean
			Return TestCredentials(url, username, password, useBasic, HttpMethod.HEAD)
		End Function

		Private Shared Function TestCredentials(ByVal url As String, ByVal username As String, ByVal password As String, ByVal useBasic As Boolean, ByVal method As HttpMethod) As Boolean
			Dim parameters As New DownloadParameters(url, DownloadResult.Contents)
			parameters.Method = method
			parameters.AllowAutoRedirect = True
			parameters.SetRequestAuth = Function(request As HttpWebRequest, ByRef message As String) SetRequestAuth(request, username, password, useBasic)
			Select Case NetHelper.Download(parameters)
				' 405 and 501 come from a method the server does not handle rather than from the
				' credentials, so they count as success, as does 302.
				Case 200, 302, 405, 501 ' все в порядке
					Return True
				Case 401 ' неверный пароль
					Return False
				' HEAD answered with 404 or 500 is retried once with GET; a 404 or 500 from that
				' GET is a failure.
				Case 404, 500
					If method = HttpMethod.HEAD Then
						Return TestCredentials(url, username, password, useBasic, HttpMethod.GET)
					Else
						Return False
					End If
				Case Else
					Return False
			End Select
		End Function

		Friend Shared Function GetDomainUserName() As String
			Dim s As String = Nothing
			Try
				If OperatingSystem.IsWindows() Then
					s = WindowsIdentity.GetCurrent().Name.ToString
				End If
			Catch ex As Exception
			End Try
			If String.IsNullOrEmpty(s) Then
				Try
					s = Environment.UserDomainName & "\" & Environment.UserName
				Catch ex As Exception
				End Try
			End If
			Return s
		End Function

	End Class
End Namespace
