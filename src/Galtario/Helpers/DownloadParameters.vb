Namespace Global.Galtario.Helpers

''' <summary>
''' One web request and its result, as NetHelper.Download fills it. The same object is reused for
''' the retries, redirects and pages of a download, so results hold those of the last response.
''' </summary>
Friend Class DownloadParameters

    ''' <summary>
    ''' The least time in milliseconds between the starts of two requests made with the same
    ''' parameters. Zero or less sends them without waiting.
    ''' </summary>
    Friend Shared Property NextRequestDelay As Integer

#Region "Constructors"

    ''' <summary>
    ''' An empty url leaves Url as Nothing, which the download reports instead of requesting.
    ''' </summary>
    Friend Sub New(url As String, result As DownloadResult)
        Me.Url = If(String.IsNullOrEmpty(url), Nothing, New Uri(url))
        ReturnResult = result
    End Sub

    Friend Sub New(url As Uri, result As DownloadResult)
        Me.Url = url
        ReturnResult = result
    End Sub

#End Region

#Region "Request"

    ''' <summary>
    ''' The address to request. A followed redirect replaces it with the new location.
    ''' </summary>
    Friend Property Url As Uri

    ''' <summary>
    ''' The address actually requested: Url as text, as the SetUrlAuth hook changed it.
    ''' </summary>
    Friend Property ActualUrl As String

    Friend Property Method As HttpMethod

    ''' <summary>
    ''' The verb sent for Method. GET and HEAD become POST when there is post data, since a body
    ''' cannot go with them.
    ''' </summary>
    Friend ReadOnly Property RequestMethod As String
        Get
            Select Case Method
                Case HttpMethod.POST, HttpMethod.PostAction
                    Return "POST"
                Case HttpMethod.PutAction
                    Return "PUT"
                Case HttpMethod.PatchAction
                    Return "PATCH"
                Case HttpMethod.MergeAction
                    Return "MERGE"
                Case Else
                    If Not String.IsNullOrEmpty(PostData) Then Return "POST"
                    Return If(Method = HttpMethod.HEAD, "HEAD", "GET")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The request body, sent as UTF-8. A body in braces goes as JSON, any other as form data,
    ''' unless ContentType is set.
    ''' </summary>
    Friend Property PostData As String

    ''' <summary>The Content-Type of the post data; Nothing picks it from the body.</summary>
    Friend Property ContentType As String

    Friend Property Accept As String

    ''' <summary>
    ''' The Accept-Encoding header. Responses in gzip or deflate are decompressed by the download.
    ''' </summary>
    Friend Property AcceptEncoding As String

    Friend Property Referer As String

    ''' <summary>Nothing or empty sends no User-Agent header.</summary>
    Friend Property UserAgent As String

    ''' <summary>
    ''' The Cookie header to send. A response with Set-Cookie replaces it with that value.
    ''' </summary>
    Friend Property Cookie As String

    ''' <summary>More headers for every request; Cookie replaces a Cookie header here.</summary>
    Friend Property Headers As New System.Net.WebHeaderCollection()

    ''' <summary>
    ''' Whether redirects are followed. Off by default, so a 301, 302 or 307 comes back with its
    ''' Location, which tells login redirects apart.
    ''' </summary>
    Friend Property AllowAutoRedirect As Boolean

    ''' <summary>
    ''' Whether a send or secure-channel failure is retried. The retry clears it, so it happens
    ''' once.
    ''' </summary>
    Friend Property Retry As Boolean = True

    ''' <summary>Set when an authentication hook refused the request.</summary>
    Friend Property Canceled As Boolean

    ''' <summary>
    ''' Only the status and headers are read, and Echo writes the status line to FileName.
    ''' </summary>
    Friend Property CheckOnly As Boolean

    ''' <summary>HTML pages are cleaned before they are parsed or saved.</summary>
    Friend Property CleanHtml As Boolean

    ''' <summary>Network errors are thrown instead of being kept in StatusCode and Message.</summary>
    Friend Property ThrowExceptions As Boolean

    ''' <summary>The body is read into memory before it is decompressed and kept.</summary>
    Friend Property UseMemoryStream As Boolean

    ''' <summary>A saved file gets the Last-Modified time of the response.</summary>
    Friend Property KeepTimestamp As Boolean

    ''' <summary>Whether the RenewAuth hook may ask the user for credentials.</summary>
    Friend Property InteractiveRenewalSupported As Boolean

    ''' <summary>The request timeout in milliseconds; zero or less keeps the default.</summary>
    Friend Property Timeout As Integer

    ''' <summary>The redirects followed so far.</summary>
    Friend Property RedirectCount As Integer

    ''' <summary>The most redirects followed for one download.</summary>
    Friend Property MaxRedirects As Integer = 50

    ''' <summary>The most pages read through paging; 1 or less reads one page.</summary>
    Friend Property Pages As Integer

    ''' <summary>The zero-padded width of page numbers in page file names.</summary>
    Friend Property PageNumberDigits As Integer

#End Region

#Region "Result"

    ''' <summary>What is kept from the response body.</summary>
    Friend Property ReturnResult As DownloadResult

    ''' <summary>The file to save to; empty writes File results to standard output.</summary>
    Friend Property FileName As String

    ''' <summary>The file actually written, which has a page number for paged results.</summary>
    Friend Property OutputFileName As String

    Friend Property OutputEncoding As System.Text.Encoding

    ''' <summary>The encoding named by the response's character set, if known.</summary>
    Friend Property ResponseEncoding As System.Text.Encoding

    ''' <summary>The body text, for Contents and Data results.</summary>
    Friend Property Content As String

    ''' <summary>The parsed data of Data results, with the rows along dimension 1.</summary>
    Friend Property Data As Object(,)

    ''' <summary>The status description or the error message.</summary>
    Friend Property Message As String

    ''' <summary>The body, or the message when there is no body.</summary>
    Friend ReadOnly Property ContentOrMessage As String
        Get
            Return If(String.IsNullOrEmpty(Content), Message, Content)
        End Get
    End Property

    ''' <summary>
    ''' An HTTP status, a WebExceptionStatus value, or a negative DownloadCode.
    ''' </summary>
    Friend Property StatusCode As Integer

    ''' <summary>The Location header of a redirect.</summary>
    Friend Property Location As String

    ''' <summary>The WWW-Authenticate header.</summary>
    Friend Property Authenticate As String

    Friend Property LastModified As DateTime

    ''' <summary>Whether the redirect goes to a login page that returns to the requested path.</summary>
    Friend Property IsAuthenticationRedirect As Boolean

    Friend Property ResponseCharacterSet As String
    Friend Property ResponseContentEncoding As String
    Friend Property ResponseContentType As String
    Friend Property ResponseODataVersion As String
    Friend Property ResponseDataServiceVersion As String
    Friend Property ResponseDBGateVersion As String

    ''' <summary>The Content-Length header, or the bytes received when read into memory.</summary>
    Friend Property ResponseContentLength As Long

    ''' <summary>The characters or bytes kept; -1 when written to standard output.</summary>
    Friend Property ActualContentLength As Long

#End Region

#Region "Timing"

    ''' <summary>When the last request was created, in DateTime ticks.</summary>
    Friend Property WebRequestStartTicks As Long

    ''' <summary>When the first download with these parameters started.</summary>
    Friend Property StartTicks As Long

    ''' <summary>When the last download finished.</summary>
    Friend Property FinishTicks As Long

    ''' <summary>When the last request was sent and its response awaited.</summary>
    Friend Property StartGetResponseTicks As Long

    ''' <summary>When the last response, or its error, arrived.</summary>
    Friend Property FinishGetResponseTicks As Long

    ''' <summary>
    ''' Milliseconds the last request waited for its response, or 0 before one arrived.
    ''' </summary>
    Friend ReadOnly Property ResponseTime As Long
        Get
            If StartGetResponseTicks = 0 OrElse FinishGetResponseTicks < StartGetResponseTicks Then Return 0
            Return (FinishGetResponseTicks - StartGetResponseTicks) \ TimeSpan.TicksPerMillisecond
        End Get
    End Property

#End Region

#Region "Hooks"

    Friend Property SetUrlAuth As SetUrlAuthHandler
    Friend Property SetRequestAuth As SetRequestAuthHandler
    Friend Property UpdateCookie As UpdateCookieHandler
    Friend Property RenewAuth As RenewAuthHandler

#End Region

    ''' <summary>
    ''' Reports the last download as CmdEcho does: the status line in check-only mode, the echo
    ''' options on success, and the status with its message on failure.
    ''' </summary>
    Friend Sub Echo()
        Global.Galtario.gsqlcmd.CmdEcho.Echo(Me)
    End Sub

End Class

End Namespace
