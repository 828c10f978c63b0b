' Applies user-supplied URL parameters, an Authorization header and a Cookie header to outgoing
' requests exactly as given. Each of these values is kept in plain and protected form, the same
' way as the user/password password. UpdateCookie replaces the stored cookie when a response sets
' one with the same name, and SetCookie can also write it to CookieFileName. ReadyToTest requires
' at least one of the three values.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Galtario.Helpers

Namespace WebAuth
    Friend Class AuthDataCustom
        Inherits AuthDataBase

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return If(String.IsNullOrEmpty(Name), AuthMethod.ToString(), $"{AuthMethod} - {Name}")
            End Get
        End Property

        Public Overrides ReadOnly Property ReadyToTest As Boolean
            Get
                ' For example, with only Cookie set the object is ready. With all three empty it
                ' is not, whatever the base class says.
                Return Not (String.IsNullOrEmpty(UrlParameters) AndAlso String.IsNullOrEmpty(AuthorizationHeader) AndAlso String.IsNullOrEmpty(Cookie)) AndAlso
                       MyBase.ReadyToTest
            End Get
        End Property

        Friend Property UrlParameters As String
            Get
                Return _UrlParameters
            End Get

            Set(value As String)
                ' Uses the same plain-or-protected detection as the user/password password.
                _UrlParameters = AuthSecurity.GetUnprotectedValue.Invoke(value)
                _UrlParametersEncrypted = If(_UrlParameters = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
            End Set
        End Property
        Private _UrlParameters As String
        Private _UrlParametersEncrypted As String

        Friend Property AuthorizationHeader As String
            Get
                Return _AuthorizationHeader
            End Get

            Set(value As String)
                _AuthorizationHeader = AuthSecurity.GetUnprotectedValue.Invoke(value)
                _AuthorizationHeaderEncrypted = If(_AuthorizationHeader = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
            End Set
        End Property
        Private _AuthorizationHeader As String
        Private _AuthorizationHeaderEncrypted As String

        Friend Property Cookie As String
            Get
                Return _Cookie
            End Get

            Set(value As String)
                _Cookie = AuthSecurity.GetUnprotectedValue.Invoke(value)
                _CookieEncrypted = If(_Cookie = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
            End Set
        End Property
        Private _Cookie As String
        Private _CookieEncrypted As String

        ''' <summary>
        ''' Not saved by GetParams or restored by SetParams. It only controls where SetCookie writes
        ''' the cookie.
        ''' </summary>
        Friend Property CookieFileName As String

#Region "Constructors"

        Friend Sub New()
            MyBase.New(HttpAuthenticationMethod.Custom)
        End Sub

        Friend Sub New(urlParameters As String, authorizationHeader As String, cookie As String)
            MyBase.New(HttpAuthenticationMethod.Custom)
            Me.UrlParameters = urlParameters
            Me.AuthorizationHeader = authorizationHeader
            Me.Cookie = cookie
        End Sub

#End Region


        ''' <summary>
        ''' Empty keys are removed before the base copies Parameters, so values loaded earlier do
        ''' not appear. Non-empty values are written only into the returned copy, so Parameters
        ''' keeps the loaded form.
        ''' </summary>
        Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
            If String.IsNullOrEmpty(UrlParameters) Then
                Parameters.Remove("url_parameters")
            End If
            If String.IsNullOrEmpty(AuthorizationHeader) Then
                Parameters.Remove("authorization_header")
            End If
            If String.IsNullOrEmpty(Cookie) Then
                Parameters.Remove("cookie")
            End If

            Dim res = MyBase.GetParams(encrypted)

            If Not String.IsNullOrEmpty(UrlParameters) Then
                res("url_parameters") = If(encrypted, _UrlParametersEncrypted, _UrlParameters)
            End If
            If Not String.IsNullOrEmpty(AuthorizationHeader) Then
                res("authorization_header") = If(encrypted, _AuthorizationHeaderEncrypted, _AuthorizationHeader)
            End If
            If Not String.IsNullOrEmpty(Cookie) Then
                res("cookie") = If(encrypted, _CookieEncrypted, _Cookie)
            End If

            Return res
        End Function

        Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
            MyBase.SetParams(values)

            Dim value As Object = Nothing

            UrlParameters = If(values?.TryGetValue("url_parameters", value), value, Nothing)
            AuthorizationHeader = If(values?.TryGetValue("authorization_header", value), value, Nothing)
            Cookie = If(values?.TryGetValue("cookie", value), value, Nothing)
        End Sub

        Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
            ' Only Nothing is skipped.
            If UrlParameters Is Nothing Then Return True

            If url.IndexOf("?"c) > 0 Then

                url += "&" + UrlParameters

            Else

                url += "?" + UrlParameters

            End If

            Return True
        End Function

        Friend Overrides Function SetRequestAuth(request As Net.HttpWebRequest, ByRef message As String) As Boolean
            If Not String.IsNullOrEmpty(AuthorizationHeader) Then
                ' The enum name "Authorization" is used as the header name, and the indexer
                ' replaces any value already set.
                request.Headers(System.Net.HttpRequestHeader.Authorization.ToString()) = AuthorizationHeader
            End If

            If Not String.IsNullOrEmpty(Cookie) Then
                request.Headers.Add("Cookie", Cookie)
            End If

            Return True
        End Function

        Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
            If String.IsNullOrEmpty(cookie) Then Return True

            ' Keeps only the name=value pair. For example, "SID=abc; path=/; HttpOnly" becomes
            ' "SID=abc".
            If cookie.IndexOf(";"c) > 0 Then
                cookie = cookie.Substring(0, cookie.IndexOf(";"c))
            End If

            ' The name is taken from the stored cookie up to the "=", so "SID=123" gives "SID".
            ' With no cookie, or no "=" after the first character, ".ASPXFORMSAUTH" is used.
            Dim cookieName = If(Me.Cookie?.IndexOf("="c) > 0, Me.Cookie.Substring(0, Me.Cookie.IndexOf("="c)), ".ASPXFORMSAUTH")

            ' This is a case-sensitive substring match anywhere in the text, so "XSID=1" also
            ' matches "SID". A cookie that does not match is ignored.
            If cookie.IndexOf(cookieName) >= 0 Then
                SetCookie(cookie)
            End If

            Return True
        End Function

        ''' <summary>
        ''' The LastUpdate setter marks the object as changed. If writing the file fails, the error
        ''' is swallowed and the in-memory cookie stays updated.
        ''' </summary>
        Private Sub SetCookie(cookie As String)
            Me.Cookie = cookie
            Me.LastUpdate = DateTime.Now
            If Not String.IsNullOrEmpty(CookieFileName) AndAlso Not String.IsNullOrEmpty(cookie) Then
                Try
                    File.WriteAllText(CookieFileName, cookie, New UTF8Encoding(False))
                Catch ex As Exception
                End Try
            End If
        End Sub

    End Class
End Namespace
