' Downloads HTTP resources through HttpWebRequest, driven by a DownloadParameters object that
' carries both the request settings and every result. Download stamps the start time and calls
' DownloadInternal, which builds the request with CreateRequest, runs it with ProcessRequest, and
' then calls itself again for retries, redirects and authentication renewals. The same parameters
' object is mutated on every pass, so a status code, cookie, location, retry flag or timing tick
' written by one attempt is read by the next. Small string helpers derive file names, display
' names and URL checks.
Imports Galtario.Data
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace Global.Galtario.Helpers
''' <summary>
''' Holds only shared members, and the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class NetHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tries HttpStatusCode first, then WebExceptionStatus, then falls back to invariant decimal
    ''' text, so 404 gives "NotFound" and 999 gives "999".
    ''' </summary>
    Public Shared Function GetWebErrorMessage(statusCode As Integer) As String
        Dim contents As String
        If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then
            contents = CType(statusCode, HttpStatusCode).ToString()
        ElseIf [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then
            contents = CType(statusCode, WebExceptionStatus).ToString()
        Else
            contents = statusCode.ToString(CultureInfo.InvariantCulture)
        End If
        Return contents
    End Function

    ''' <summary>
    ''' The string must be an absolute URI because New Uri is given it alone; only null or empty
    ''' input short-circuits to Nothing.
    ''' </summary>
    Friend Shared Function GetFileName(url As String) As String
        If String.IsNullOrEmpty(url) Then Return Nothing

        url = New Uri(url).PathAndQuery
        Dim index As Integer = url.IndexOf("?"c)

        ' PathAndQuery always starts with "/", so a '?' can never sit at position 0 and a positive
        ' index means a query exists.
        If index > 0 Then
            Dim patterns As String() = {
                "?symbols="
            }

            For Each pattern As String In patterns
                ' The search starts at the '?' and the pattern includes it, so this matches only
                ' when symbols is the first query parameter.
                index = url.IndexOf(pattern, index, StringComparison.Ordinal)

                If index > 0 Then
                    index += pattern.Length

                    ' For "/quote?symbols=%7BABC%7D&x=1", the text after the pattern is cut at
                    ' '&', the escaped braces are removed and "ABC" is returned.
                    Dim name As String = url.Substring(index)
                    index = name.IndexOf("&"c)
                    If index > 0 Then name = name.Substring(0, index)

                    name = name.Replace("%7B", String.Empty).Replace("%7D", String.Empty)
                    If name.IndexOf("="c) > 0 Then name = name.Substring(name.IndexOf("="c) + 1)
                    If name.IndexOf(";"c) > 0 Then name = name.Substring(0, name.IndexOf(";"c))
                    Return name
                End If
            Next

            ' When no pattern matched, the query is dropped and the name comes from the path
            ' alone.
            url = url.Substring(0, url.IndexOf("?"c))
        End If

        If url.EndsWith("/", StringComparison.Ordinal) Then url = url.Substring(0, url.Length - 1)
        ' Drops any path parameters after ';' before the path is split into segments.
        If url.IndexOf(";"c) > 0 Then url = url.Substring(0, url.IndexOf(";"c))
        Dim parameters As String() = url.Split(New [Char]() {"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
        If parameters.Length = 0 Then
            Return "index.htm"
        Else
            Return parameters(parameters.Length - 1)
        End If
    End Function

    Friend Shared Function GetTargetName(url As String) As String
        Return GetTargetName(New Uri(url))
    End Function

    ''' <summary>
    ''' The Path component excludes its leading slash, so "/" is inserted, and a line break goes
    ''' before the path when server and path together exceed 60 characters.
    ''' </summary>
    Friend Shared Function GetTargetName(url As Uri) As String
        Dim server As String = url.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
        Dim path As String = url.GetComponents(UriComponents.Path, UriFormat.Unescaped)
        Return server & "/" & If(server.Length + path.Length > 60, vbCrLf, Nothing) & path
    End Function

    Friend Shared Function IsUrl(value As String) As Boolean
        If String.IsNullOrEmpty(value) OrElse value.Length < 11 Then Return False
        ' Position 6 is '/' in both prefixes, so it is tested once before the two forms are told
        ' apart by position 4.
        If value(6) <> "/"c OrElse value(0) <> "h"c OrElse value(1) <> "t"c OrElse value(2) <> "t"c OrElse value(3) <> "p"c Then Return False
        Return If(value(4) = "s"c, value(5) = ":"c AndAlso value(7) = "/"c, value(4) = ":"c AndAlso value(5) = "/"c)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no URL, when an auth hook refuses, or when writing the body
    ''' fails; in the latter cases StatusCode and Message are set, which DownloadInternal returns
    ''' directly.
    ''' </summary>
    Friend Shared Function CreateRequest(p As DownloadParameters) As HttpWebRequest
        If p?.Url Is Nothing Then Return Nothing

        ' These fields are reset on each attempt because retries and redirects call this again
        ' with the same object; clearing Location keeps an earlier redirect target from leaking
        ' into this one.
        p.WebRequestStartTicks = Now.Ticks
        p.ActualUrl = p.Url.ToString()
        p.Location = Nothing

        Dim message As String = Nothing
        ' With no hook the comparison yields Nothing and the request proceeds; a refusal marks the
        ' download canceled with 401 and the hook's message or the enum name.
        If p.SetUrlAuth?.Invoke(p.ActualUrl, message) = False Then
            p.Canceled = True
            p.StatusCode = CInt(HttpStatusCode.Unauthorized)
            p.Message = If(message, [Enum].GetName(GetType(HttpStatusCode), CInt(HttpStatusCode.Unauthorized)))
            Return Nothing
        End If

        Dim request As HttpWebRequest = CType(HttpWebRequest.Create(p.ActualUrl), HttpWebRequest)
        request.AllowAutoRedirect = p.AllowAutoRedirect

        If Not String.IsNullOrEmpty(p.Accept) Then request.Accept = p.Accept
        If Not String.IsNullOrEmpty(p.UserAgent) Then request.UserAgent = p.UserAgent

        ' An explicit referer wins; otherwise a fixed referer is sent only for one finance host.
        If Not String.IsNullOrEmpty(p.Referer) Then
            request.Referer = p.Referer
        ElseIf p.ActualUrl.IndexOf("finance-services.msn.com", StringComparison.Ordinal) > 0 Then
            request.Referer = "https://www.msn.com/en-us/money/"
        End If

        If p.Timeout > 0 Then request.Timeout = p.Timeout
        If Not String.IsNullOrEmpty(p.AcceptEncoding) Then request.Headers.Add("Accept-Encoding", p.AcceptEncoding)

        ' Decompression is done by hand in ProcessRequest from the Content-Encoding header, so the
        ' automatic handling is switched off here.
        request.AutomaticDecompression = DecompressionMethods.None

        request.Headers.Add(p.Headers)

        ' The cookie may have been captured from a Set-Cookie header on an earlier attempt with
        ' the same parameters.
        If p.Cookie IsNot Nothing Then request.Headers("Cookie") = p.Cookie
        request.Method = p.RequestMethod
        ' Runs after every header and the method are set, so the hook sees the final request and
        ' can override it.
        If p.SetRequestAuth?.Invoke(request, message) = False Then
            p.Canceled = True
            p.StatusCode = CInt(HttpStatusCode.Unauthorized)
            p.Message = If(message, [Enum].GetName(GetType(HttpStatusCode), CInt(HttpStatusCode.Unauthorized)))
            Return Nothing
        End If

        If Not String.IsNullOrEmpty(p.PostData) Then
            Dim buffer As Byte() = New UTF8Encoding().GetBytes(p.PostData)
            ' An explicit ContentType wins; otherwise a body like {"a":1}, starting with '{' and
            ' ending with '}', is sent as UTF-8 JSON and anything else as form data.
            request.ContentType = If(p.ContentType, If(p.PostData(0) = "{"c AndAlso p.PostData(p.PostData.Length - 1) = "}"c, "application/json;charset=utf-8", "application/x-www-form-urlencoded"))
            ' The length is the UTF-8 byte count, not the character count, so "é" counts as two.
            request.ContentLength = buffer.Length

            Try
                Using requestStream As Stream = request.GetRequestStream()
                    requestStream.Write(buffer, 0, buffer.Length)
                End Using
            Catch ex As WebException
                Select Case ex.Status
                    Case WebExceptionStatus.SendFailure, WebExceptionStatus.SecureChannelFailure
                        ' A send or secure-channel failure gets exactly one retry, because Retry
                        ' is cleared before the recursive call.
                        If p.Retry Then
                            p.Retry = False
                            Return CreateRequest(p)
                        End If
                End Select

                ' Other failures store the WebExceptionStatus value, whose small numbers do not
                ' overlap real HTTP codes.
                p.StatusCode = CInt(ex.Status)
                p.Message = ex.Message
                Return Nothing
            End Try
        Else
            ' Without a body, methods that normally carry one still declare an explicit zero
            ' length.
            Select Case p.Method
                Case HttpMethod.PostAction, HttpMethod.PutAction, HttpMethod.PatchAction, HttpMethod.MergeAction
                    request.ContentLength = 0
            End Select
        End If

        Return request
    End Function

    Friend Shared Sub ProcessRequest(request As HttpWebRequest, p As DownloadParameters)
        ' Spaces successive GetResponse calls on the same parameters by NextRequestDelay
        ' milliseconds; with a 500 ms delay and 200 ms elapsed since the last start, the thread
        ' sleeps 300 ms.
        If p.StartGetResponseTicks > 0 AndAlso DownloadParameters.NextRequestDelay > 0 Then
            Dim prevTime As Integer = CInt((Now.Ticks - p.StartGetResponseTicks) \ TimeSpan.TicksPerMillisecond)
            Dim delay As Integer = DownloadParameters.NextRequestDelay - prevTime

            If prevTime > 0 AndAlso delay > 0 Then
                Thread.Sleep(delay)
            End If
        End If

        Try
            Dim response As HttpWebResponse = Nothing, ms As MemoryStream = Nothing

            Try
                p.StartGetResponseTicks = Now.Ticks

                Try
                    response = CType(request.GetResponse(), HttpWebResponse)
                    p.FinishGetResponseTicks = Now.Ticks
                Catch ex As WebException
                    p.FinishGetResponseTicks = Now.Ticks

                    If p.ThrowExceptions Then
                        ' With ThrowExceptions set, everything rethrows except a send or
                        ' secure-channel failure while a retry is still allowed, which falls
                        ' through so DownloadInternal can retry.
                        If Not p.Retry OrElse ex.Status <> WebExceptionStatus.SendFailure AndAlso ex.Status <> WebExceptionStatus.SecureChannelFailure Then Throw
                    End If

                    ' A protocol error carries the server's response, such as a 404 page, and is
                    ' processed like a success so its status and body are captured.
                    If ex.Status = WebExceptionStatus.ProtocolError Then
                        response = CType(ex.Response, HttpWebResponse)

                        If response Is Nothing Then
                            p.StatusCode = CInt(ex.Status)
                            p.Message = ex.Message
                            Return
                        End If
                    Else
                        p.StatusCode = CInt(ex.Status)
                        p.Message = ex.Message
                        Return
                    End If
                End Try

                p.StatusCode = CInt(response.StatusCode)
                p.Message = If(response.StatusDescription, response.StatusCode.ToString())
                p.LastModified = response.LastModified

                If Not String.IsNullOrEmpty(response.Headers("Set-Cookie")) Then
                    p.Cookie = response.Headers("Set-Cookie")
                    Dim message As String = Nothing

                    ' When the hook is absent or returns False with a message, that message
                    ' replaces the status description.
                    If Not If(p.UpdateCookie?.Invoke(request.RequestUri.ToString(), p.Cookie, message), False) AndAlso Not String.IsNullOrEmpty(message) Then
                        p.Message = message
                    End If
                End If

                p.Authenticate = response.Headers("WWW-Authenticate")
                p.ResponseODataVersion = response.Headers("OData-Version")
                p.ResponseDataServiceVersion = response.Headers("DataServiceVersion")
                p.ResponseDBGateVersion = response.Headers("DBGate-Version")

                Select Case p.StatusCode
                    ' Only these three redirects save Location and skip the body; DownloadInternal
                    ' decides whether to follow.
                    Case 301, 302, 307
                        p.Location = response.GetResponseHeader("Location")
                        Return
                End Select

                p.ResponseContentLength = response.ContentLength
                ' A zero length means there is nothing to read, while -1 for an unknown length
                ' still proceeds.
                If p.ResponseContentLength = 0 Then Return

                p.ResponseCharacterSet = response.CharacterSet

                If Not String.IsNullOrEmpty(p.ResponseCharacterSet) Then
                    ' An unrecognized charset name is ignored, leaving the reader to its default
                    ' encoding.
                    Try
                        p.ResponseEncoding = System.Text.Encoding.GetEncoding(p.ResponseCharacterSet)
                    Catch ex As ArgumentException
                    End Try
                End If

                p.ResponseContentType = response.ContentType
                p.ResponseContentEncoding = response.ContentEncoding

                ' CheckOnly stops after the headers, so status, type and length are filled without
                ' reading the body.
                If p.CheckOnly Then Return

                Dim responseStream As Stream = response.GetResponseStream()
                Dim csStream As Stream = responseStream

                ' Buffering the whole body makes ResponseContentLength the actual count of
                ' received, still compressed bytes.
                If p.UseMemoryStream Then
                    ms = New MemoryStream()
                    responseStream.CopyTo(ms)
                    ms.Seek(0L, SeekOrigin.Begin)
                    csStream = ms
                    p.ResponseContentLength = ms.Length
                End If

                Dim zipStream As Stream = csStream

                If String.Equals(p.ResponseContentEncoding, "gzip", StringComparison.OrdinalIgnoreCase) Then
                    zipStream = New GZipStream(csStream, CompressionMode.Decompress)
                ElseIf String.Equals(p.ResponseContentEncoding, "deflate", StringComparison.OrdinalIgnoreCase) Then
                    ' These two bytes are the zlib header that HTTP deflate bodies usually carry,
                    ' which DeflateStream cannot read.
                    csStream.ReadByte()
                    csStream.ReadByte()
                    zipStream = New DeflateStream(csStream, CompressionMode.Decompress)
                End If

                ' None resolves to File when a file name is given, otherwise to Contents.
                If p.ReturnResult = DownloadResult.None Then
                    p.ReturnResult = If(String.IsNullOrEmpty(p.FileName), DownloadResult.Contents, DownloadResult.File)
                End If

                Select Case p.ReturnResult
                    Case DownloadResult.Contents, DownloadResult.Data
                        Using responseReader As StreamReader = If(p.ResponseEncoding Is Nothing, New StreamReader(zipStream), New StreamReader(zipStream, p.ResponseEncoding))
                            p.Content = responseReader.ReadToEnd
                            ' This counts decoded characters, not bytes.
                            p.ActualContentLength = p.Content.Length
                        End Using
                    Case DownloadResult.File
                        ' An error page is not saved as the download: its status tells the failure.
                        If p.StatusCode >= 400 Then Return
                        p.OutputFileName = p.FileName

                        If Not String.IsNullOrEmpty(p.FileName) Then
                            ' GetFullPath resolves a relative name against the current directory,
                            ' so the parent folder can be created before writing.
                            Dim directoryName As String = Path.GetDirectoryName(Path.GetFullPath(p.FileName))

                            If Not String.IsNullOrEmpty(directoryName) Then
                                If Not Directory.Exists(directoryName) Then Directory.CreateDirectory(directoryName)
                            End If
                        End If

                        ' An empty file name writes the body to standard output, whose length
                        ' cannot be measured, hence -1.
                        Using outputStream As Stream = If(String.IsNullOrEmpty(p.FileName), Console.OpenStandardOutput(), New FileStream(p.FileName, FileMode.Create))
                            zipStream.CopyTo(outputStream)
                            If TypeOf outputStream Is FileStream Then p.ActualContentLength = outputStream.Length Else p.ActualContentLength = -1
                            outputStream.Flush()
                        End Using

                        ' The file either takes the server's Last-Modified time or the current
                        ' time cut to whole seconds, so 12:00:05.734 becomes 12:00:05.
                        If p.KeepTimestamp Then
                            If Not String.IsNullOrEmpty(p.FileName) Then File.SetLastWriteTime(p.FileName, p.LastModified)
                        Else
                            If Not String.IsNullOrEmpty(p.FileName) Then
                                Dim dtNow As Date = Date.Now
                                dtNow = dtNow.AddTicks(-(dtNow.Ticks Mod TimeSpan.TicksPerSecond))
                                File.SetLastWriteTime(p.FileName, dtNow)
                            End If
                        End If
                End Select

                ' Returning here skips the UnknownError status assigned after the outer Try.
                Return
            Finally
                ' Runs on every exit, including early returns, so the buffer and the response are
                ' always closed.
                If ms IsNot Nothing Then ms.Close()
                If response IsNot Nothing Then response.Close()
            End Try
        Catch ex As WebException When p.ThrowExceptions
            Throw
        Catch ex As Exception
            p.Message = ex.Message
        End Try

        ' Reached only after a caught exception, since every path inside the Try returns.
        p.StatusCode = CInt(WebExceptionStatus.UnknownError)
    End Sub

    Friend Shared Sub SetSecurityProtocol()
    End Sub

    Friend Shared Function Download(p As DownloadParameters) As Integer
        If p Is Nothing Then Throw New ArgumentNullException("p")

        SetSecurityProtocol()
        ' A start time already set by the caller is kept.
        If p.StartTicks = 0 Then p.StartTicks = Now.Ticks

        Return DownloadInternal(p)
    End Function

    ''' <summary>
    ''' Each pass recurses for a retry, redirect or renewal, and FinishTicks is overwritten on every
    ''' pass.
    ''' </summary>
    Friend Shared Function DownloadInternal(p As DownloadParameters) As Integer
        Dim request As HttpWebRequest = CreateRequest(p)
        If request Is Nothing Then Return p.StatusCode

        ProcessRequest(request, p)
        p.FinishTicks = Now.Ticks

        Select Case p.StatusCode
            Case HttpStatusCode.OK
                Return p.StatusCode
            Case CInt(WebExceptionStatus.SendFailure), CInt(WebExceptionStatus.SecureChannelFailure)
                ' As in CreateRequest, Retry is cleared first, so a transport failure is retried
                ' once.
                If p.Retry Then
                    p.Retry = False
                    Return DownloadInternal(p)
                End If

                Return p.StatusCode
            Case HttpStatusCode.MovedPermanently, HttpStatusCode.Found, HttpStatusCode.TemporaryRedirect
                If p.StatusCode <> HttpStatusCode.MovedPermanently AndAlso p.Location.IndexOf("?"c) > 0 Then
                    p.IsAuthenticationRedirect = (p.Location.IndexOf(Uri.EscapeDataString(request.Address.AbsolutePath), p.Location.IndexOf("?"c), StringComparison.OrdinalIgnoreCase) > 0)
                End If

                If p.IsAuthenticationRedirect Then
                    Dim message As String = Nothing
                    ' A successful renewal retries the same Url, not the redirect target, after
                    ' clearing any partial content.
                    If p.RenewAuth?.Invoke(p.Url.ToString(), p.Location, p.Authenticate, p.StatusCode, p.InteractiveRenewalSupported, message) Then
                        p.Content = Nothing
                        Return DownloadInternal(p)
                    End If

                    If Not String.IsNullOrEmpty(message) Then p.Message = message
                    Return p.StatusCode
                End If

                ' When redirects are not allowed, the 3xx status goes back to the caller with
                ' Location filled.
                If Not p.AllowAutoRedirect Then Return p.StatusCode

                ' The count persists across recursive calls, so with MaxRedirects at 3 the fourth
                ' redirect stops and returns its status.
                p.RedirectCount += 1
                If p.RedirectCount > p.MaxRedirects Then Return p.StatusCode

                ' An absolute Location replaces the URL, while a relative one is resolved against
                ' the current URL.
                If IsUrl(p.Location) Then
                    p.Url = New Uri(p.Location)
                Else
                    p.Url = New Uri(p.Url, p.Location)
                End If

                p.Content = Nothing
                Return DownloadInternal(p)
            Case HttpStatusCode.Unauthorized
                ' A 401 is retried only if the renewal hook succeeds; otherwise its message, if
                ' any, is kept.
                Dim message As String = Nothing

                If p.RenewAuth?.Invoke(p.Url.ToString(), p.Location, p.Authenticate, p.StatusCode, p.InteractiveRenewalSupported, message) Then
                    p.Content = Nothing
                    Return DownloadInternal(p)
                End If

                If Not String.IsNullOrEmpty(message) Then p.Message = message
        End Select

        Return p.StatusCode
    End Function

    Friend Shared Function Download(method As HttpMethod, url As String, postData As String, ByRef contents As String) As Integer
        Dim p As New DownloadParameters(url, DownloadResult.Contents) With {
            .Method = method,
            .PostData = postData
        }

        Download(p)
        ' Receives the body, or the message when there is no body, while the return value carries
        ' the status.
        contents = p.ContentOrMessage
        Return p.StatusCode
    End Function

    Friend Shared Function Download(method As HttpMethod, url As Uri, postData As String, ByRef contents As String) As Integer
        Dim p As New DownloadParameters(url, DownloadResult.Contents) With {
            .Method = method,
            .PostData = postData
        }

        Download(p)
        contents = p.ContentOrMessage
        Return p.StatusCode
    End Function

    ''' <summary>
    ''' Succeeds only on status 200; any other outcome leaves the reason in message.
    ''' </summary>
    Friend Shared Function DownloadFile(url As String, fileName As String, ByRef message As String) As Boolean
        Dim p As New DownloadParameters(url, DownloadResult.File) With {
            .FileName = fileName
        }

        Download(p)
        message = p.Message
        Return p.StatusCode = 200
    End Function
End Class
End Namespace
