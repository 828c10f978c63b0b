' Authenticates with a forms cookie, using a user name and password to obtain it. SetUrlAuth
' fetches a cookie from AppServiceUrl when none is held. RenewAuth asks CoreAuthForms for a new
' cookie after a challenge. UpdateCookie captures a matching cookie from responses. Each new
' cookie goes through SetCookie, which stores it, stamps LastUpdate and may write it to
' CookieFileName. The cookie is kept in plain and protected form like the password.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Galtario.Helpers

Namespace WebAuth
    Friend Class AuthDataForms
        Inherits AuthDataBaseUserPassword

        ''' <summary>
        ''' A two-hex-digit tag derived from the cookie text and recomputed on every set.
        ''' DisplayName shows this tag instead of the cookie itself.
        ''' </summary>
        Private CookieName As String
        Private _Cookie As String
        Private _CookieEncrypted As String

        Public Overrides ReadOnly Property DisplayName As String
            Get
                If Not String.IsNullOrEmpty(UserName) Then
                    Return $"{MyBase.DisplayName} - {UserName}"
                ElseIf Not String.IsNullOrEmpty(Cookie) Then
                    Return $"{MyBase.DisplayName} - Cookie {CookieName}"
                End If
                Return MyBase.DisplayName
            End Get
        End Property

        Friend Property AppServiceUrl As String

        Friend Property Cookie As String
            Get
                Return _Cookie
            End Get

            Set(value As String)
                _Cookie = AuthSecurity.GetUnprotectedValue.Invoke(value)
                _CookieEncrypted = If(_Cookie = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
                ' Computed from the plain value. A Nothing cookie gives "00".
                CookieName = CRC8(_Cookie).ToString("X2", CultureInfo.InvariantCulture)
            End Set
        End Property

        Friend Property CookieFileName As String

#Region "Constructors"

        Friend Sub New()
            MyBase.New(Helpers.HttpAuthenticationMethod.Forms)
        End Sub

        Friend Sub New(username As String, password As String)
            MyBase.New(Helpers.HttpAuthenticationMethod.Forms, username, password)
        End Sub

        Friend Sub New(username As String, password As String, cookie As String, appServiceUrl As String)
            MyBase.New(Helpers.HttpAuthenticationMethod.Forms, username, password)
            Me.Cookie = cookie
            Me.AppServiceUrl = appServiceUrl
        End Sub

#End Region

#Region "Cookie names"

        ''' <summary>
        ''' XORs the ASCII bytes of the string together. For example, "AB" gives &amp;H41 Xor
        ''' &amp;H42 = &amp;H03, shown as "03". Encoding.ASCII turns characters it cannot represent
        ''' into "?" bytes before XORing.
        ''' </summary>
        Private Shared Function CRC8(s As String) As Byte
            Dim res As Byte = 0
            If s Is Nothing Then Return res
            Dim b() As Byte = Encoding.ASCII.GetBytes(s)
            For i = 0 To b.Length - 1
                res = res Xor b(i)
            Next
            Return res
        End Function

#End Region

#Region "Parameters"
        ''' <summary>
        ''' The cookie is stored in Parameters in plain form. Only the returned copy gets the
        ''' protected form when encrypted is True.
        ''' </summary>
        Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
            If String.IsNullOrEmpty(AppServiceUrl) Then
                Parameters.Remove("app_service_url")
            Else
                Parameters("app_service_url") = AppServiceUrl
            End If

            If String.IsNullOrEmpty(Cookie) Then
                Parameters.Remove("cookie")
            Else
                Parameters("cookie") = Cookie
            End If

            Dim res = MyBase.GetParams(encrypted)
            If Not String.IsNullOrEmpty(Cookie) Then
                res("cookie") = If(encrypted, _CookieEncrypted, _Cookie)
            End If

            Return res
        End Function

        Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
            MyBase.SetParams(values)

            Dim value As Object = Nothing

            ' CookieFileName is not restored, so it must be set again after loading.
            AppServiceUrl = If(values?.TryGetValue("app_service_url", value), value, Nothing)
            Cookie = If(values?.TryGetValue("cookie", value), value, Nothing)
        End Sub

#End Region

#Region "Authentication methods"

        Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
            ' A cookie is fetched only when none is held and both AppServiceUrl and Password are
            ' set. The URL is never changed, and True is returned whether or not the fetch worked.
            If Not String.IsNullOrEmpty(Cookie) OrElse String.IsNullOrEmpty(AppServiceUrl) OrElse String.IsNullOrEmpty(Password) Then Return True
            Dim authCookie As String = Nothing

            If CoreAuthForms.GetAuthCookieByService(AppServiceUrl, UserName, Password, authCookie) AndAlso Not String.IsNullOrEmpty(authCookie) Then
                SetCookie(authCookie)
            End If

            Return True
        End Function

        Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
            Return CoreAuthForms.SetRequestAuth(request, Cookie)
        End Function

        Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
            If String.IsNullOrEmpty(cookie) Then Return True

            If cookie.IndexOf(";"c) > 0 Then
                cookie = cookie.Substring(0, cookie.IndexOf(";"c))
            End If

            ' Finds the cookie name the same way as the custom scheme: the text before "=" in the
            ' stored cookie, otherwise ".ASPXFORMSAUTH".
            Dim authCookieName = If(Me.Cookie?.IndexOf("="c) > 0, Me.Cookie.Substring(0, Me.Cookie.IndexOf("="c)), ".ASPXFORMSAUTH")

            If cookie.IndexOf(authCookieName) >= 0 Then
                SetCookie(cookie)
            End If

            Return True
        End Function

        Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer,
                                              interactive As Boolean, ByRef message As String) As Boolean
            ' Throttles renewal. If the cookie was updated 30 seconds ago, False is returned
            ' without trying. An unset LastUpdate is MinValue, so renewal goes ahead.
            If LastUpdate.AddSeconds(60) > DateTime.Now() Then Return False

            ' Starts from the current cookie. Whatever authCookie holds after a successful call is
            ' stored.
            Dim authCookie = Me.Cookie
            If CoreAuthForms.GetAuthCookie(url, location, interactive, AppServiceUrl, UserName, Password, authCookie) Then
                SetCookie(authCookie)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' If writing the file fails, the error is swallowed and the in-memory cookie stays
        ''' updated.
        ''' </summary>
        Private Sub SetCookie(cookie As String)
            Me.Cookie = cookie
            LastUpdate = DateTime.Now()
            If Not String.IsNullOrEmpty(CookieFileName) AndAlso Not String.IsNullOrEmpty(cookie) Then
                Try
                    File.WriteAllText(CookieFileName, cookie, New UTF8Encoding(False))
                Catch ex As Exception
                End Try
            End If
        End Sub

#End Region

    End Class
End Namespace
