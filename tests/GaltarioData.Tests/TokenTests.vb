Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' The token modes (get-auth-code, get-token, refresh-token, revoke-token) against the OAuth
''' stand-ins in stubs/, and a download that uses the authentication given by -Auth.
''' </summary>
Public Class TokenTests
    Implements IClassFixture(Of TokenTests.Servers)

    ''' <summary>One OAuth 2.0 and one OAuth 1.0 stand-in for the class, stopped when it ends.</summary>
    Public Class Servers
        Implements IDisposable

        ''' <summary>
        ''' Each fixture field is set once, in the constructor, and shared by every test in the
        ''' class.
        ''' </summary>
        Friend ReadOnly OAuth2 As Process
        Friend ReadOnly OAuth2Url As String
        Friend ReadOnly OAuth1 As Process
        Friend ReadOnly OAuth1Url As String
        ''' <summary>The session the OAuth 1.0 stand-in opened for consumer ck: token, secret, handle.</summary>
        Friend ReadOnly OAuth1Session As Dictionary(Of String, String)

        ''' <summary>
        ''' Each stub's first output line gives its port, after five leading characters that are
        ''' skipped. Reading this line waits until the stub has printed it. The OAuth1 stub prints a
        ''' second line: a leading word, then space-separated key=value pairs. Each pair is split at
        ''' its first "=" only, so values may contain "=".
        ''' </summary>
        Public Sub New()
            OAuth2 = StartStub("oauth2_server.py", "cid:csecret")
            OAuth2Url = "http://127.0.0.1:" & OAuth2.StandardOutput.ReadLine().Substring(5)
            OAuth1 = StartStub("oauth1_server.py", "ck:cs")
            OAuth1Url = "http://127.0.0.1:" & OAuth1.StandardOutput.ReadLine().Substring(5)
            OAuth1Session = OAuth1.StandardOutput.ReadLine().Split(" "c).Skip(1).
                Select(Function(s) s.Split("="c, 2)).ToDictionary(Function(a) a(0), Function(a) a(1))
        End Sub

        ''' <summary>
        ''' Standard output is redirected so the constructor can read the port lines. This needs
        ''' UseShellExecute off.
        ''' </summary>
        Private Shared Function StartStub(name As String, arg As String) As Process
            ' The build copies the stand-ins beside the program.
            Dim script = Path.Combine(AppContext.BaseDirectory, name)
            Dim info As New ProcessStartInfo("python3") With {.RedirectStandardOutput = True, .UseShellExecute = False}
            info.ArgumentList.Add(script)
            info.ArgumentList.Add(arg)
            Return Process.Start(info)
        End Function

        ''' <summary>
        ''' Both Python processes are ended once the class's tests are done.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            OAuth2.Kill()
            OAuth1.Kill()
        End Sub
    End Class

    Private ReadOnly S As Servers

    ''' <summary>
    ''' xUnit passes the one shared Servers instance, built before the first test of the class.
    ''' </summary>
    Public Sub New(servers As Servers)
        S = servers
    End Sub

    ''' <summary>OAuth 2.0 client settings for the stand-in, with the given client secret.</summary>
    Private Function OAuth2Auth(Optional secret As String = "csecret") As String
        ' Settings inside the single -Auth value are separated by ";". The {client_id},
        ' {client_secret} and {refresh_token} placeholders are filled in by the program. Refresh
        ' and get-token use the same /token endpoint.
        Return "-Auth=auth_method=OAuth2;client_id=cid;client_secret=" & secret &
            ";get_token_url=" & S.OAuth2Url & "/token" &
            ";get_token_body_format=grant_type=client_credentials&client_id={client_id}&client_secret={client_secret}" &
            ";refresh_token_url=" & S.OAuth2Url & "/token" &
            ";revoke_token_url_format=" & S.OAuth2Url & "/revoke" &
            ";revoke_token_body_format=token={refresh_token}&client_id={client_id}&client_secret={client_secret}"
    End Function

    ''' <summary>
    ''' Parses the JSON and returns one string property. It throws if the property is missing or is
    ''' not a string, which fails the test.
    ''' </summary>
    Private Shared Function Field(json As String, name As String) As String
        Using doc = Text.Json.JsonDocument.Parse(json)
            Return doc.RootElement.GetProperty(name).GetString()
        End Using
    End Function

    <Fact>
    Public Sub GetTokenWritesTheTokenJsonToTheConsoleOrTheTokenFile()
        Dim folder = Program.NewFolder()
        Dim r = Program.Run(folder, "get-token", OAuth2Auth())
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("Bearer", Field(r.Output, "token_type"))
        Assert.NotEmpty(Field(r.Output, "access_token"))
        Assert.NotEmpty(Field(r.Output, "refresh_token"))
        ' valid_to, listed before the response's fields, is not written a second time.
        Assert.Single(Text.RegularExpressions.Regex.Matches(r.Output, """valid_to"""))

        ' With -TokenJson, the response goes to the file and nothing is printed. Each call returns
        ' a fresh access token, so the file's token differs from the first run's.
        Dim toFile = Program.Run(folder, "get-token", OAuth2Auth(), "-TokenJson=token.json")
        Assert.Equal(0, toFile.ExitCode)
        Assert.Equal("", toFile.Output.Trim())
        Assert.NotEqual(Field(r.Output, "access_token"), Field(File.ReadAllText(Path.Combine(folder, "token.json")), "access_token"))

        ' A scope with a quote and a backslash comes back as it was asked for.
        Dim scoped = Program.Run(folder, "get-token", OAuth2Auth() & ";get_token_body_format=grant_type=client_credentials&client_id={client_id}&client_secret={client_secret}&scope=a%22b%5Cc")
        Assert.Equal("a""b\c", Field(scoped.Output, "scope"))
    End Sub

    <Fact>
    Public Sub RefreshTokenRenewsTheGivenTokenOrElseGetsOne()
        Dim folder = Program.NewFolder()
        Dim first = Program.Run(folder, "get-token", OAuth2Auth())
        Dim refresh = Field(first.Output, "refresh_token")

        ' -RefreshToken supplies the token to renew. Both the access token and the refresh token
        ' change.
        Dim renewed = Program.Run(folder, "refresh-token", OAuth2Auth(), "-RefreshToken=" & refresh)
        Assert.Equal(0, renewed.ExitCode)
        Assert.NotEqual(Field(first.Output, "access_token"), Field(renewed.Output, "access_token"))
        Assert.NotEqual(refresh, Field(renewed.Output, "refresh_token"))
        ' The stand-in rotates refresh tokens, so the used one is refused with its error.
        Dim again = Program.Run(folder, "refresh-token", OAuth2Auth(), "-RefreshToken=" & refresh)
        ' Exit code 3 marks a server refusal, and its error text is printed.
        Assert.Equal(3, again.ExitCode)
        Assert.Contains("invalid_grant", again.Output)

        ' Without -RefreshToken, a new token is still obtained and the run exits with 0.
        Dim fallback = Program.Run(folder, "refresh-token", OAuth2Auth())
        Assert.Equal(0, fallback.ExitCode)
        Assert.NotEmpty(Field(fallback.Output, "access_token"))
    End Sub

    <Fact>
    Public Sub RevokeTokenRevokesTheRefreshToken()
        Dim folder = Program.NewFolder()
        Dim refresh = Field(Program.Run(folder, "get-token", OAuth2Auth()).Output, "refresh_token")

        ' A successful revoke prints nothing. Refreshing with the revoked token afterwards fails
        ' with invalid_grant.
        Dim r = Program.Run(folder, "revoke-token", OAuth2Auth(), "-RefreshToken=" & refresh)
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("", r.Output.Trim())
        Dim after = Program.Run(folder, "refresh-token", OAuth2Auth(), "-RefreshToken=" & refresh)
        Assert.Equal(3, after.ExitCode)
        Assert.Contains("invalid_grant", after.Output)
    End Sub

    <Fact>
    Public Sub WrongClientSecretWritesTheServerError()
        ' The server's JSON error body is printed as is, so Field can read its "error" property.
        Dim r = Program.Run(Program.NewFolder(), "get-token", OAuth2Auth("wrong"))
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("invalid_client", Field(r.Output, "error"))
    End Sub

    <Fact>
    Public Sub GetAuthCodeNeedsInteractiveMode()
        ' get-auth-code needs a browser step, so in this test run it ends with 3 and the
        ' interactive-mode message.
        Dim r = Program.Run(Program.NewFolder(), "get-auth-code",
            OAuth2Auth() & ";authorization_url=" & S.OAuth2Url & "/authorize;scope=read;redirect_uri=http://127.0.0.1/callback")
        Assert.Equal(3, r.ExitCode)
        Assert.Contains("Interactive mode not supported", r.Output)
    End Sub

    <Fact>
    Public Sub OAuth1RefreshTokenIsSignedAndAWrongSecretIsRefused()
        Dim folder = Program.NewFolder()
        Dim session = S.OAuth1Session
        ' The string ends with "consumer_secret=", so each run appends its own secret: "bad" or
        ' "cs".
        Dim auth = "-Auth=auth_method=OAuth1;consumer_key=ck;access_token_url=" & S.OAuth1Url & "/access_token" &
            ";oauth_token=" & session("oauth_token") & ";oauth_token_secret=" & session("oauth_token_secret") & ";consumer_secret="
        Dim handle = "-RefreshToken=" & session("oauth_session_handle")

        ' The signature is built with the wrong secret, so the server reports signature_invalid
        ' and the run exits with 3.
        Dim wrong = Program.Run(folder, "refresh-token", auth & "bad", handle)
        Assert.Equal(3, wrong.ExitCode)
        Assert.Contains("oauth_problem=signature_invalid", wrong.Output)

        ' With the right secret, a new oauth_token is issued under the same session handle, with a
        ' lifetime of 3600.
        Dim r = Program.Run(folder, "refresh-token", auth & "cs", handle)
        Assert.Equal(0, r.ExitCode)
        Assert.NotEqual(session("oauth_token"), Field(r.Output, "oauth_token"))
        Assert.Equal(session("oauth_session_handle"), Field(r.Output, "oauth_session_handle"))
        Assert.Equal("3600", Field(r.Output, "oauth_expires_in"))
    End Sub

    <Fact>
    Public Sub OAuth1DownloadIsSignedForItsMethod()
        Dim folder = Program.NewFolder()
        Dim auth = "-Auth=auth_method=OAuth1;consumer_key=ck;consumer_secret=cs"
        ' A GET and a POST with -PostData both have to be signed correctly for their method to get
        ' the consumer's body back.
        Assert.Equal(0, Program.Run(folder, "download", S.OAuth1Url & "/resource", "get.txt", auth).ExitCode)
        Assert.Equal("consumer=ck", File.ReadAllText(Path.Combine(folder, "get.txt")))
        Assert.Equal(0, Program.Run(folder, "download", S.OAuth1Url & "/resource", "post.txt", "-PostData={""a"":1}", auth).ExitCode)
        Assert.Equal("consumer=ck", File.ReadAllText(Path.Combine(folder, "post.txt")))
    End Sub

    <Fact>
    Public Sub OAuth1RevokeTokenIsAnUnknownMode()
        ' OAuth1 has no revoke step, so the mode is refused with exit code 3.
        Dim r = Program.Run(Program.NewFolder(), "revoke-token", "-Auth=auth_method=OAuth1;consumer_key=ck;consumer_secret=cs")
        Assert.Equal(3, r.ExitCode)
        Assert.Contains("Unknown mode: RevokeToken", r.Output)
    End Sub

    <Fact>
    Public Sub DownloadSendsTheBasicCredentials()
        Dim port As Integer
        ' Binding to port 0 lets the system choose a free port. The listener is stopped at once so
        ' HttpListener can take that port.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' Requests are answered on a background task. Each one is checked for the Basic header
            ' made from "user:pa ss", with the space kept. Without a match, the reply is 401 with
            ' a challenge. When End Using disposes the listener, GetContext throws one of the
            ' caught exceptions, which ends the loop.
            Dim serve = Task.Run(
                Sub()
                    Try
                        Do
                            Dim context = listener.GetContext()
                            Dim ok = context.Request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("user:pa ss"))
                            Dim body = Encoding.UTF8.GetBytes(If(ok, "a,b" & vbLf & "1,2" & vbLf, "denied"))
                            context.Response.StatusCode = If(ok, 200, 401)
                            If Not ok Then context.Response.AddHeader("WWW-Authenticate", "Basic realm=""test""")
                            context.Response.OutputStream.Write(body, 0, body.Length)
                            context.Response.Close()
                        Loop
                    Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                    End Try
                End Sub)

            Dim folder = Program.NewFolder()
            ' The password contains a space and is passed inside -Auth. It must reach the header
            ' unchanged for the CSV body to be saved.
            Dim r = Program.Run(folder, "download", $"http://127.0.0.1:{port}/data.csv", "data.csv", "-Auth=auth_method=Basic;username=user;password=pa ss")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("a,b" & vbLf & "1,2" & vbLf, File.ReadAllText(Path.Combine(folder, "data.csv")))
        End Using
    End Sub

End Class
