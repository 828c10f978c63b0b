' Downloads a URL into a DownloadParameters object and either returns the response as it is or
' walks through several pages. When walking pages, it parses each page into the shared
' two-dimensional Data array and saves each page's text to a file. GetWebData drives the work: it
' fills a "={$page}" template with 1, picks a parser from the first page's content, and loops
' while a new next URL turns up. SaveFile writes each page, and GetPageFileName numbers the file
' names. The DownloadParameters object carries all state between steps, including Url, Content,
' StatusCode, Message and Data.
Imports System.Globalization
Imports System.Net
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Helpers

Namespace Converters
    ''' <summary>
    ''' Gets data from web
    ''' </summary>
    Friend NotInheritable Class WebDataClient
        ''' <summary>
        ''' Private constructor, so no instance can be made outside the class; all members are
        ''' shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A plain single download, with no paging, parsing or saving added here.
        ''' </summary>
        Friend Shared Sub GetWebText(ByVal parameters As DownloadParameters)
            NetHelper.Download(parameters)
        End Sub

        ''' <summary>
        ''' Fills d according to its settings. parserParameters is passed to the parser, and
        ''' "QuotedColumns" is added to it after the first CSV parse. On failure the status and
        ''' message stay in d.
        ''' </summary>
        Friend Shared Sub GetWebData(ByVal d As DownloadParameters, ByVal parserParameters As IDictionary(Of String, Object))
            Dim dataLength As Integer

            ' Data is reset so that rows from an earlier call are not mixed into this one.
            d.Data = Nothing

            If d.Url Is Nothing Then
                d.StatusCode = DownloadCode.UrlEmpty
                d.Message = "Empty URL"
                Return
            End If

            Dim url As String = d.Url.ToString()
            Dim pageNumber As Integer = 1
            Dim objectCount As Integer = 0
            Dim iPaging As Integer = If(url.IndexOf("{$", StringComparison.Ordinal) < 0, -1, url.IndexOf("={$page}", StringComparison.OrdinalIgnoreCase))

            If iPaging > 0 Then
                iPaging += 1
                d.Url = New Uri(url.Remove(iPaging, 7).Insert(iPaging, "1"))
            End If

            ' CheckOnly downloads and reports the first page only, with no parsing or saving.
            If d.CheckOnly Then
                NetHelper.Download(d)
                d.Echo()

                Return
            End If

            ' Cleaned HTML has to go through the parser, so a File result is switched to Contents.
            If d.ReturnResult = DownloadResult.File AndAlso d.CleanHtml Then
                d.ReturnResult = DownloadResult.Contents
            End If

            ' With one page and no cleaning, Auto, Contents and File results are downloaded as
            ' they are. Data results fall through to the parsing loop.
            If d.Pages <= 1 AndAlso Not d.CleanHtml Then
                If d.ReturnResult = DownloadResult.Auto OrElse
                        d.ReturnResult = DownloadResult.Contents OrElse
                        d.ReturnResult = DownloadResult.File Then
                    'Direct download
                    NetHelper.Download(d)
                    d.Echo()

                    Return
                End If
            End If

            ' objectsDetected holds every URL already requested, so a next-page link back to a
            ' visited page ends the loop instead of repeating it.
            Dim objectsDetected As New HashSet(Of String)
            Dim p As IParser = Nothing
            Dim quotedColumns As IList(Of String) = Nothing
            Dim hasCrossTab As Boolean = False
            Dim nextUrl As String = d.Url.ToString()
            Dim page As Integer = 0

            ' Several pages cannot go into one downloaded file, so the result becomes Contents,
            ' which SaveFile writes page by page.
            If d.Pages > 1 AndAlso d.ReturnResult = DownloadResult.File Then
                d.ReturnResult = DownloadResult.Contents
            End If

            Do While Not String.IsNullOrEmpty(nextUrl) AndAlso Not objectsDetected.Contains(nextUrl)
                objectsDetected.Add(nextUrl)
                d.Url = New Uri(nextUrl)
                NetHelper.Download(d)

                'Remove temp files
                If page = 0 AndAlso Not String.IsNullOrEmpty(d.FileName) AndAlso IO.File.Exists(d.FileName) Then
                    IO.File.Delete(d.FileName)
                End If

                ' A failed first page returns with its failing status. A failure on a later page
                ' keeps the pages already read and reports OK.
                If d.StatusCode <> HttpStatusCode.OK AndAlso d.StatusCode <> HttpStatusCode.Created Then
                    If pageNumber > 1 Then
                        d.StatusCode = HttpStatusCode.OK
                        d.Message = Nothing

                        Exit Do
                    Else
                        Return
                    End If
                End If

                ' The parser is chosen once, from the first page's content, and reused for later
                ' pages. If none fits, nothing is parsed or saved. hasCrossTab marks an HTML
                ' parser, which changes how the next URL is found.
                If p Is Nothing Then
                    p = InputConverter.GetParser(d.Content, parserParameters)
                    If p Is Nothing Then Return
                    hasCrossTab = TypeOf p Is ParserHTML
                End If

                ' Cleaning errors are ignored and the uncleaned content is kept.
                If d.CleanHtml AndAlso hasCrossTab Then
                    Try
                        d.Content = Galtario.Data.Converters.Parsers.HtmlCleaner.GetPageHtml(d.Content)
                    Catch ex As Exception
                    End Try
                End If

                Dim hasData As Boolean = True

                If d.ReturnResult = DownloadResult.Data Then
                    ' Comparing the column counts before and after parsing gives the columns this
                    ' page added; an empty Data counts as 1. Nothing before and 11 after gives 11
                    ' - 1 = 10, and 11 before and 21 after gives 10 again.
                    Dim objectsBefore As Integer = If(d.Data Is Nothing, 1, d.Data.GetLength(1))
                    ' nextPage keeps the URL from before parsing. For an HTML parser, GetNextUrl
                    ' then starts from it again rather than from whatever ParseText left in
                    ' nextUrl.
                    Dim nextPage As String = nextUrl

                    Try
                        p.ParseText(d.Content, d.Data, nextUrl)
                    Catch ex As System.Xml.XmlException
                        'Try parse as HTML - result is sometimes a HTML page
                        p = New ParserHTML(parserParameters)
                        ' The HTML parser also replaces the first parser for all later pages.
                        p.ParseText(d.Content, d.Data, nextUrl)
                        hasCrossTab = TypeOf p Is ParserHTML
                    End Try

                    ' Quoted columns are taken from the first CSV parse and stored in
                    ' parserParameters, so later pages and CleanArray use the same set.
                    If quotedColumns Is Nothing AndAlso TypeOf p Is ParserCsv Then
                        quotedColumns = DirectCast(p, ParserCsv).QuotedColumns
                        parserParameters("QuotedColumns") = quotedColumns
                    End If

                    dataLength = If(d.Data Is Nothing, 1, d.Data.GetLength(1)) - objectsBefore

                    ' objectCount holds the first page's column count; each later page is compared
                    ' with it to tell whether that page was full.
                    If objectCount = 0 Then objectCount = dataLength
                    hasData = dataLength > 0

                    If d.Pages <= 1 Then
                        nextUrl = Nothing
                    ElseIf hasCrossTab Then
                        nextUrl = nextPage
                        p.GetNextUrl(d.Content, nextUrl)
                    End If
                ElseIf d.Pages <= 1 Then
                    nextUrl = Nothing
                Else
                    p.GetNextUrl(d.Content, nextUrl)
                End If

                ' A next URL found in the page turns template paging off for good. Otherwise, with
                ' Pages > 1, the template gets the next number only while this page's count equals
                ' the first page's, so a shorter page ends paging. Outside Data mode both counts
                ' stay 0, so the template keeps advancing until Pages is reached.
                If Not String.IsNullOrEmpty(nextUrl) Then
                    iPaging = -1
                ElseIf d.Pages > 1 AndAlso iPaging > 0 AndAlso dataLength = objectCount Then
                    pageNumber += 1
                    nextUrl = url.Remove(iPaging, 7).Insert(iPaging, pageNumber.ToString(CultureInfo.InvariantCulture))
                End If

                ' page stays 0 for a lone page, so its file keeps the plain name. Once another
                ' page follows, numbering starts at 1 with the first page.
                If page > 0 OrElse Not String.IsNullOrEmpty(nextUrl) Then page += 1

                SaveFile(d, page)
                d.Echo()

                ' The loop ends after a lone page, once Pages pages are read, or when a page added
                ' no columns.
                If page = 0 OrElse page >= d.Pages OrElse Not hasData Then
                    Exit Do
                End If
            Loop

            ' Cleanup runs once over the data of all pages, unless the parser already cleaned it.
            If d.ReturnResult = DownloadResult.Data AndAlso p IsNot Nothing AndAlso Not p.DataCleaned Then
                InputConverter.CleanArray(parserParameters, quotedColumns, d.Data)
            End If
        End Sub

        ''' <summary>
        ''' Writes the current Content only when FileName is set: page 0 goes to FileName itself,
        ''' and higher pages go to numbered names. The encoding, once chosen, stays on the
        ''' parameters for later pages. The choice order is an explicit one, then the response's,
        ''' then one detected from the content, and UTF-8 as a last resort.
        ''' </summary>
        Private Shared Sub SaveFile(ByVal parameters As DownloadParameters, ByVal page As Integer)
            If Not String.IsNullOrEmpty(parameters.FileName) Then
                parameters.OutputFileName = If(page > 0, GetPageFileName(parameters.FileName, page, parameters.PageNumberDigits), parameters.FileName)

                If IO.File.Exists(parameters.OutputFileName) Then IO.File.Delete(parameters.OutputFileName)

                If parameters.OutputEncoding Is Nothing Then
                    If parameters.ResponseEncoding IsNot Nothing Then
                        parameters.OutputEncoding = parameters.ResponseEncoding
                    Else
                        parameters.OutputEncoding = InputConverter.DetectTextEncoding(parameters.Content)
                    End If
                End If

                ' A write error is kept as the status and message, as a failed request is. It does
                ' not stop the download of later pages.
                Try
                    IO.File.WriteAllText(parameters.OutputFileName, parameters.Content, If(parameters.OutputEncoding, Text.Encoding.UTF8))

                    If parameters.KeepTimestamp Then
                        IO.File.SetLastWriteTime(parameters.OutputFileName, parameters.LastModified)
                    End If
                Catch ex As Exception
                    parameters.StatusCode = CInt(WebExceptionStatus.UnknownError)
                    parameters.Message = ex.Message
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Inserts the page number, zero-padded to pageNumberDigits, before the extension. For
        ''' example, "data.csv", 3 and 2 give "data-03.csv". An empty or Nothing name is returned
        ''' unchanged.
        ''' </summary>
        Friend Shared Function GetPageFileName(ByVal fileName As String, ByVal pageNumber As Integer, ByVal pageNumberDigits As Integer) As String
            If String.IsNullOrEmpty(fileName) Then Return fileName

            Dim dotPos As Integer = fileName.LastIndexOf("."c)
            Dim format As String

            ' With no dot, or a dot before the last backslash or slash, the number is appended at
            ' the end. For example, "out" gives "out-002".
            If dotPos < 0 OrElse dotPos < fileName.LastIndexOfAny({"\"c, "/"c}) Then
                'Insert on end
                format = "{0}-{1:D" & pageNumberDigits.ToString(CultureInfo.InvariantCulture) & "}"

                Return String.Format(CultureInfo.InvariantCulture, format, fileName, pageNumber)
            Else
                'Insert on extension
                format = "-{0:D" & pageNumberDigits.ToString(CultureInfo.InvariantCulture) & "}"

                Return fileName.Insert(dotPos, String.Format(CultureInfo.InvariantCulture, format, pageNumber))
            End If
        End Function

    End Class
End Namespace
