' Runs one OAuth operation (get an authorization code, get, refresh or revoke a token) from
' command-line parameters and writes either the resulting JSON or an error. It builds the auth
' data from the parameters and picks the OAuth1 or OAuth2 helper by its runtime type. Both
' branches jump to a shared result section. On failure that section writes the error message to
' the output and sets exit code 3. On success it sends the JSON to the token JSON file if one is
' named, otherwise to the output.
Option Strict On

Imports Galtario.Data
Imports System.Text
Imports Galtario.Data.WebAuth
Imports Galtario.Helpers

Namespace Global.Galtario.gsqlcmd
Friend NotInheritable Class GetTokens

    Friend Enum TokenOperation
        GetAuthCode
        GetToken
        RefreshToken
        RevokeToken
    End Enum


    ''' <summary>
    ''' A private constructor keeps this shared-only class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub


    Friend Shared Sub ExecTokenOperation(p As CommandLineParameters, mode As TokenOperation)
        ' This must run before p.AuthData is read, because the type checks below depend on it.
        p.CreateAuthData()
        Dim authData As AuthDataBase = p.AuthData

        ' A refresh request with no refresh token falls back to a full token request.
        If mode = GetTokens.TokenOperation.RefreshToken AndAlso String.IsNullOrEmpty(p.RefreshToken) Then
            mode = GetTokens.TokenOperation.GetToken
        End If

        Dim ret As IDictionary(Of String, Object)
        Dim json As String = Nothing
        Dim errorMessage As String = Nothing
        Dim success As Boolean = True

        If TypeOf p.AuthData Is AuthDataOAuth1 Then
            ' The same parameter dictionary is passed first to the helper call and then to the
            ' JSON builder.
            ret = p.AuthData.GetParams(False)
            Select Case mode
                Case TokenOperation.GetAuthCode
                    success = CoreOAuth1.MakeAuthorizationRequest(ret, errorMessage)
                    ' On failure json stays Nothing, so ParseResult reports only errorMessage.
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth1.GetAuthJson(ret)

                Case TokenOperation.GetToken
                    success = CoreOAuth1.GetToken(ret, errorMessage)
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth1.GetTokenJson(ret)

                Case TokenOperation.RefreshToken
                    success = CoreOAuth1.RefreshToken(ret, False, errorMessage)
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth1.GetTokenJson(ret)

                ' RevokeToken has no OAuth1 case and ends here with exit code 3.
                Case Else
                    CommandLine.WriteAllText(p.Output, String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.UnknownMode, mode.ToString), p.OutputEncoding)
                    Environment.ExitCode = 3
                    Return

            End Select
            GoTo ParseResult
        End If

        If TypeOf p.AuthData Is AuthDataOAuth2 Then
            ret = p.AuthData.GetParams(False)
            Select Case mode
                Case TokenOperation.GetAuthCode
                    success = CoreOAuth2.MakeAuthorizationRequest(ret, errorMessage)
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth2.GetAuthJson(ret)

                Case TokenOperation.GetToken
                    success = CoreOAuth2.GetToken(ret, errorMessage)
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth2.GetTokenJson(ret)

                Case TokenOperation.RefreshToken
                    success = CoreOAuth2.RefreshToken(ret, False, errorMessage)
                    If Not success Then GoTo ParseResult
                    json = CoreOAuth2.GetTokenJson(ret)

                Case TokenOperation.RevokeToken
                    ' Revoking builds no JSON, so a successful revoke writes nothing.
                    success = CoreOAuth2.RevokeToken(ret, errorMessage)
            End Select
            GoTo ParseResult
        End If

        ' Reached only when the auth data is neither OAuth1 nor OAuth2.
        CommandLine.WriteAllText(p.Output, My.Resources.UnknownOAuthVersion, p.OutputEncoding)
        Environment.ExitCode = 3
        Return
ParseResult:
        If Not success Then
            CommandLine.WriteAllText(p.Output, errorMessage, p.OutputEncoding)
            Environment.ExitCode = 3
            Return
        End If

        If Not String.IsNullOrEmpty(json) Then
            If Not String.IsNullOrEmpty(p.TokenJson) Then
                ' The token file is always UTF-8 without a byte order mark, whatever
                ' OutputEncoding is set to.
                CommandLine.WriteAllText(p.TokenJson, json, New UTF8Encoding(False))
            Else
                CommandLine.WriteAllText(p.Output, json, p.OutputEncoding)
            End If
        End If
    End Sub

End Class
End Namespace
