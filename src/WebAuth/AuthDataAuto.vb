' Chooses a concrete authentication scheme the first time the server challenges, then forwards
' every call to it. Until ActualAuthData is set, the URL, request and cookie hooks succeed without
' changing anything, so the first request goes out without credentials. RenewAuth reads the status
' code, redirect location and authenticate header to build a Windows, Forms or Basic object from
' the stored user name and password. It then delegates to that object for the current call and for
' every later one.
Namespace WebAuth
    Friend Class AuthDataAuto
        Inherits AuthDataBaseUserPassword

        ''' <summary>
        ''' Stays Nothing until RenewAuth picks a scheme and is never cleared here, so once a scheme
        ''' is chosen every later challenge goes straight to it.
        ''' </summary>
        Friend Property ActualAuthData As IAuthData

        Friend Sub New()
            MyBase.New(Helpers.HttpAuthenticationMethod.Auto)
        End Sub

        Friend Sub New(username As String, password As String)
            MyBase.New(Helpers.HttpAuthenticationMethod.Auto, username, password)
        End Sub

        Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
            ' With no scheme chosen yet, the URL is left as it is and the call reports success.
            If ActualAuthData Is Nothing Then Return True
            Return ActualAuthData.SetUrlAuth(url, message)
        End Function

        Friend Overrides Function SetRequestAuth(request As Net.HttpWebRequest, ByRef message As String) As Boolean
            If ActualAuthData Is Nothing Then Return True
            Return ActualAuthData.SetRequestAuth(request, message)
        End Function

        Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
            If ActualAuthData Is Nothing Then Return True
            Return ActualAuthData.UpdateCookie(url, cookie, message)
        End Function

        Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer,
                                              interactive As Boolean, ByRef message As String) As Boolean
            If ActualAuthData IsNot Nothing Then
                Return ActualAuthData.RenewAuth(url, location, authenticate, statusCode, interactive, message)
            End If

            ' A 302 whose location starts with "/Error.htm?aspxerrorpath=" selects Windows, for
            ' example "/Error.htm?aspxerrorpath=/app". Any other 302, including one with an empty
            ' location, selects Forms.
            Select Case statusCode
                Case 302
                    If Not String.IsNullOrEmpty(location) AndAlso location.IndexOf("/Error.htm?aspxerrorpath=") = 0 Then
                        ActualAuthData = New AuthDataWindows(UserName, Password)
                    Else
                        ActualAuthData = New AuthDataForms(UserName, Password)
                    End If
                Case 400, 401, 405
                    If Not String.IsNullOrEmpty(authenticate) Then
                        ' NTLM is matched case-sensitively anywhere in the header, so "Negotiate,
                        ' NTLM" selects Windows. "basic realm=x" selects Basic through the
                        ' case-insensitive prefix. Any other value, such as "Bearer", leaves
                        ' ActualAuthData as Nothing.
                        If authenticate.IndexOf("NTLM") >= 0 Then
                            ActualAuthData = New AuthDataWindows(UserName, Password)
                        ElseIf authenticate.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                            ActualAuthData = New AuthDataBasic(UserName, Password)
                        End If
                    End If
            End Select

            ' When neither the status code nor the header is recognised, nothing is chosen and
            ' False is returned, so the next challenge tries the detection again.
            If ActualAuthData Is Nothing Then
                Return False
            Else
                Return ActualAuthData.RenewAuth(url, location, authenticate, statusCode, interactive, message)
            End If
        End Function

    End Class
End Namespace
