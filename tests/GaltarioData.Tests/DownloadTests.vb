Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' The web jobs: download, web conversion, task lists, clean-html, show-html-tables, del-if-html
''' and del-if-empty, against pages served on 127.0.0.1 by the test itself.
''' </summary>
Public Class DownloadTests

    ''' <summary>
    ''' The table leaves td and tr unclosed, the script holds a &lt;b&gt; inside a string, and the
    ''' comment holds the word note; the cleaning tests check each of these, and the download test
    ''' compares the saved file to this text exactly.
    ''' </summary>
    Private Const PageHtml As String =
        "<!DOCTYPE html><html><head><title>T</title><style>td{color:red}</style>" &
        "<script>var s = ""<b>"";</script></head><body><!-- note -->" &
        "<table><tr><th>id</th><th>name</th></tr><tr><td>1<td>Anna<tr><td>2<td>Bob</table></body></html>"

    ''' <summary>
    ''' A page whose bigger table sits in an element with id "ad", so only cleaning picks the
    ''' smaller one.
    ''' </summary>
    Private Const AdHtml As String =
        "<html><body><div id=""ad""><table><tr><th>a</th><th>b</th><th>c</th></tr>" &
        "<tr><td>1</td><td>2</td><td>3</td></tr><tr><td>4</td><td>5</td><td>6</td></tr>" &
        "<tr><td>7</td><td>8</td><td>9</td></tr></table></div>" &
        "<table><tr><th>id</th><th>name</th></tr><tr><td>1<td>Anna<tr><td>2<td>Bob</table></body></html>"

    ''' <summary>
    ''' Served as /data.csv and also written to c.html, where it stands for a file that is not a
    ''' page.
    ''' </summary>
    Private Const DataCsv As String = "id,name" & vbLf & "1,Anna" & vbLf & "2,Bob" & vbLf

    ''' <summary>
    ''' Kept in UTC with whole seconds, since the Last-Modified header carries only seconds; that
    ''' lets the saved file time equal this value exactly.
    ''' </summary>
    Private Shared ReadOnly DataModified As New DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc)

    ''' <summary>
    ''' Serves the test pages on a free port of 127.0.0.1: /page.html, /ad.html, /data.csv (with a
    ''' Last-Modified date), /data.json, /page?p=N ("page N"), and POST /post, which answers with
    ''' the body and content type it received. Any other path is 404.
    ''' </summary>
    Private NotInheritable Class PageServer
        Implements IDisposable

        Private ReadOnly Listener As New HttpListener()

        ''' <summary>
        ''' Ends in a slash, as HttpListener prefixes require, so tests append page names directly.
        ''' </summary>
        Friend ReadOnly Property Url As String

        Friend Sub New()
            ' Binding to port 0 lets the system pick a free port; the probe is stopped so
            ' HttpListener can take that port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Url = "http://127.0.0.1:" & port & "/"
            Listener.Prefixes.Add(Url)
            Listener.Start()
            ' The serve loop runs in the background so the constructor returns once the listener
            ' is started.
            Task.Run(AddressOf Serve)
        End Sub

        Private Async Function Serve() As Task
            Do
                Dim context As HttpListenerContext
                Try
                    ' GetContextAsync fails once Dispose closes the listener, and returning here
                    ' is the loop's only exit.
                    context = Await Listener.GetContextAsync()
                Catch ex As Exception
                    Return
                End Try
                ' Each request is answered before the next is taken, so requests are served one at
                ' a time.
                Answer(context)
            Loop
        End Function

        Private Shared Sub Answer(context As HttpListenerContext)
            Dim request = context.Request, response = context.Response
            ' body stays Nothing for an unknown path, which selects the 404 answer below; the type
            ' defaults to HTML.
            Dim body As String = Nothing, type = "text/html"
            Select Case request.Url.AbsolutePath
                Case "/page.html"
                    body = PageHtml
                Case "/ad.html"
                    body = AdHtml
                Case "/data.csv"
                    body = DataCsv
                    type = "text/csv"
                    ' The R format writes the RFC 1123 form the header needs; it does not convert
                    ' the time, which is why DataModified is UTC.
                    response.Headers.Add("Last-Modified", DataModified.ToString("R"))
                Case "/data.json"
                    body = "[{""id"":1,""name"":""Anna""},{""id"":2,""name"":""Bob""}]"
                    type = "application/json"
                Case "/page"
                    ' The p query value is echoed, so ?p=7 answers page 7.
                    body = "page " & request.QueryString("p")
                    type = "text/plain"
                Case "/post"
                    ' A GET to /post leaves body Nothing and gets the 404 answer.
                    If request.HttpMethod = "POST" Then
                        Using reader As New StreamReader(request.InputStream)
                            ' Echoing the body and content type lets the tests check how the tool
                            ' encoded the posted data.
                            body = "POSTED:" & reader.ReadToEnd() & " TYPE:" & request.ContentType
                        End Using
                        type = "text/plain"
                    End If
            End Select
            If body Is Nothing Then
                response.StatusCode = 404
                body = "<html><body>Not here</body></html>"
            End If
            Dim bytes = Encoding.UTF8.GetBytes(body)
            ' The length is the UTF-8 byte count, not the character count, and is set before the
            ' body is written.
            response.ContentType = type & "; charset=utf-8"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
            ' Close ends the response so the client's read completes.
            response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener makes the pending GetContextAsync fail, which ends Serve.
            Listener.Close()
        End Sub
    End Class

    <Fact>
    Public Sub DownloadSavesThePageAndKeepsItsTimestamp()
        ' Each test disposes its own server, so every test gets its own port.
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            Dim r = Program.Run(folder, "download", server.Url & "page.html", "out.html")
            Assert.Equal(0, r.ExitCode)
            ' The page is saved byte for byte, with no cleaning.
            Assert.Equal(PageHtml, File.ReadAllText(Path.Combine(folder, "out.html")))

            r = Program.Run(folder, "download", server.Url & "data.csv", "data.csv", "-KeepTimestamp")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal(DataCsv, File.ReadAllText(Path.Combine(folder, "data.csv")))
            ' -KeepTimestamp sets the file's last write time from the Last-Modified header.
            Assert.Equal(DataModified, File.GetLastWriteTimeUtc(Path.Combine(folder, "data.csv")))

            ' With no output file the page goes to the console, and there is no time to keep.
            r = Program.Run(folder, "download", server.Url & "data.csv", "-KeepTimestamp")
            Assert.Equal(0, r.ExitCode)
            ' The console gets exactly the body, with no added line end.
            Assert.Equal(DataCsv, r.Output)
        End Using
    End Sub

    <Fact>
    Public Sub MissingPageGivesItsStatusAndNoFile()
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            Dim r = Program.Run(folder, "download", server.Url & "nothere.html", "out.html")
            ' The HTTP status shows in the output, and the failed page leaves no file.
            Assert.Contains("404", r.Output)
            Assert.False(File.Exists(Path.Combine(folder, "out.html")))
        End Using
    End Sub

    <Fact>
    Public Sub PagesSaveNumberedFiles()
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            ' {$page} is filled with 1 to 3, and each file name gets -N before its extension, so
            ' pg.txt becomes pg-1.txt to pg-3.txt.
            Dim r = Program.Run(folder, "download", server.Url & "page?p={$page}", "pg.txt", "-Pages=3")
            Assert.Equal(0, r.ExitCode)
            For n = 1 To 3
                Assert.Equal("page " & n, File.ReadAllText(Path.Combine(folder, "pg-" & n & ".txt")))
            Next
            Assert.False(File.Exists(Path.Combine(folder, "pg-4.txt")))
            ' A page file that cannot be written shows its error.
            r = Program.Run(folder, "download", server.Url & "page?p={$page}", "none/pg.txt", "-Pages=2")
            Assert.Contains(Path.Combine(folder, "none"), r.Output)
        End Using
    End Sub

    <Fact>
    Public Sub PostDataIsPostedAsFormOrJson()
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            ' A key=value body goes out as a form post.
            Dim r = Program.Run(folder, "download", server.Url & "post", "form.txt", "-PostData=a=1&b=2")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("POSTED:a=1&b=2 TYPE:application/x-www-form-urlencoded", File.ReadAllText(Path.Combine(folder, "form.txt")))
            ' A body in braces goes out as JSON; StartsWith allows for anything the tool adds
            ' after the content type.
            Program.Run(folder, "download", server.Url & "post", "json.txt", "-PostData={""a"":1}")
            Assert.StartsWith("POSTED:{""a"":1} TYPE:application/json", File.ReadAllText(Path.Combine(folder, "json.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertReadsCsvJsonAndCleanedHtmlFromUrls()
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            For Each name In {"data.csv", "data.json"}
                ' The same two rows come out of the CSV and the JSON answer alike.
                Dim r = Program.Run(folder, "convert", server.Url & name, "out.csv")
                Assert.Equal(0, r.ExitCode)
                Dim lines = File.ReadAllLines(Path.Combine(folder, "out.csv"))
                Assert.Equal(3, lines.Length)
                ' The name column may or may not be quoted, so both forms are accepted.
                Assert.Matches("^id,""?name""?$", lines(0))
                Assert.Matches("^2,""?Bob""?$", lines(2))
            Next

            ' The bigger table is read unless cleaning cuts the element that holds it.
            Assert.StartsWith("a b c", Program.Run(folder, "convert", server.Url & "ad.html").Output)
            ' -CutIDs=ad removes the element with that id before the tables are read, leaving the
            ' id,name table.
            Dim cleaned = Program.Run(folder, "convert", server.Url & "ad.html", "-CleanHtml", "-CutIDs=ad")
            Assert.Matches("^id\s+name\s+1\s+Anna\s+2\s+Bob\s*$", cleaned.Output)

            ' A 404 source gives its status and a nonzero exit code.
            Dim missing = Program.Run(folder, "convert", server.Url & "nothere.csv", "out2.csv")
            Assert.Contains("404", missing.Output)
            Assert.NotEqual(0, missing.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub TaskListsRunEachTask()
        Using server As New PageServer()
            Dim folder = Program.NewFolder()
            ' Each line is a URL and an output name separated by a space, and the list is named
            ' with a leading @.
            File.WriteAllText(Path.Combine(folder, "list.txt"),
                              server.Url & "page?p=7 a.txt" & vbLf & server.Url & "data.csv b.csv" & vbLf)
            Dim r = Program.Run(folder, "download", "@list.txt")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("page 7", File.ReadAllText(Path.Combine(folder, "a.txt")))
            Assert.Equal(DataCsv, File.ReadAllText(Path.Combine(folder, "b.csv")))
            ' A list may start with an empty line, or end in a lone Cr.
            File.WriteAllText(Path.Combine(folder, "list.txt"), vbLf & server.Url & "page?p=8 c.txt" & vbLf & server.Url & "page?p=9 d.txt")
            Assert.Equal(0, Program.Run(folder, "download", "@list.txt").ExitCode)
            Assert.Equal("page 8", File.ReadAllText(Path.Combine(folder, "c.txt")))
            Assert.Equal("page 9", File.ReadAllText(Path.Combine(folder, "d.txt")))
            File.WriteAllText(Path.Combine(folder, "list.txt"), server.Url & "page?p=6 e.txt" & vbCr)
            Assert.Equal(0, Program.Run(folder, "download", "@list.txt").ExitCode)
            Assert.Equal("page 6", File.ReadAllText(Path.Combine(folder, "e.txt")))

            ' -TaskFile gives the values that fill the URL and output name of each task.
            File.WriteAllText(Path.Combine(folder, "values.csv"), "p" & vbLf & "4" & vbLf & "5" & vbLf)
            ' Each row of values.csv is one task, its p column filling {p} in both the URL and the
            ' output name.
            r = Program.Run(folder, "download", server.Url & "page?p={p}", "y{p}.txt", "-TaskFile=values.csv")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("page 4", File.ReadAllText(Path.Combine(folder, "y4.txt")))
            Assert.Equal("page 5", File.ReadAllText(Path.Combine(folder, "y5.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub CleanHtmlCutsScriptsStylesAndCommentsAndKeepsTables()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "page.html"), PageHtml)
        Dim r = Program.Run(folder, "clean-html", "page.html", "out.html", "-CutScripts", "-CutStyles", "-CutComments")
        Assert.Equal(0, r.ExitCode)
        ' Line ends are removed so the check does not depend on where the cleaned page breaks
        ' lines; the unclosed td and tr tags come back closed.
        Dim html = File.ReadAllText(Path.Combine(folder, "out.html")).Replace(vbCr, "").Replace(vbLf, "")
        ' Checking the bare words covers both the tags and their contents.
        Assert.DoesNotContain("script", html)
        Assert.DoesNotContain("style", html)
        Assert.DoesNotContain("note", html)
        Assert.Contains("<table><tr><th>id</th><th>name</th></tr><tr><td>1</td><td>Anna</td></tr><tr><td>2</td><td>Bob</td></tr></table>", html)

        ' The flags take an explicit false. With no output name the page prints, and with no
        ' -CutComments the comment is kept as well.
        Dim kept = Program.Run(folder, "clean-html", "page.html", "-CutScripts=false", "-CutStyles=false").Output
        Assert.Contains("<script>var s = ""<b>"";</script>", kept)
        Assert.Contains("<style>td{color:red}</style>", kept)
        Assert.Contains("<!-- note -->", kept)
    End Sub

    <Fact>
    Public Sub ShowHtmlTablesPrintsPlainTables()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "page.html"), AdHtml)
        Dim r = Program.Run(folder, "show-html-tables", "page.html")
        Assert.Equal(0, r.ExitCode)
        Dim text = r.Output.Replace(vbCr, "")
        ' Tables are numbered in page order, each after a Table N paragraph, with one tag per line
        ' indented two spaces per level; the div wrapper is dropped.
        Assert.Contains("<p>Table 1</p>" & vbLf & "<table id=""t1"">" & vbLf & "  <tr>" & vbLf & "    <th>a</th>", text)
        Assert.Contains("<p>Table 2</p>" & vbLf & "<table id=""t2"">", text)
        Assert.Contains("  <tr>" & vbLf & "    <td>2</td>" & vbLf & "    <td>Bob</td>" & vbLf & "  </tr>" & vbLf & "</table>", text)
        Assert.DoesNotContain("div", text)
    End Sub

    <Fact>
    Public Sub DelIfHtmlDeletesOnlyPages()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.html"), "<!DOCTYPE html><html><body>x</body></html>")
        File.WriteAllText(Path.Combine(folder, "b.html"), "<HTML><body>x</body></HTML>")
        File.WriteAllText(Path.Combine(folder, "c.html"), DataCsv)
        ' The exit code is the number of files deleted. a.html and b.html are pages, and the
        ' uppercase tag still counts; c.html holds CSV, so it stays.
        Assert.Equal(2, Program.Run(folder, "del-if-html", "*.html").ExitCode)
        Assert.Equal({"c.html"}, Directory.GetFiles(folder, "*.html").Select(AddressOf Path.GetFileName))
        ' A second run finds no pages and returns 0.
        Assert.Equal(0, Program.Run(folder, "del-if-html", "*.html").ExitCode)
    End Sub

    <Fact>
    Public Sub DelIfEmptyDeletesOnlyBlankFiles()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.txt"), "")
        ' Spaces, a line break and a tab count as blank, so b.txt is deleted like the zero-length
        ' a.txt.
        File.WriteAllText(Path.Combine(folder, "b.txt"), " " & vbCrLf & vbTab)
        File.WriteAllText(Path.Combine(folder, "c.txt"), " x ")
        ' As with del-if-html, the exit code counts the deleted files.
        Assert.Equal(2, Program.Run(folder, "del-if-empty", "*.txt").ExitCode)
        Assert.Equal({"c.txt"}, Directory.GetFiles(folder, "*.txt").Select(AddressOf Path.GetFileName))
        Assert.Equal(0, Program.Run(folder, "del-if-empty", "*.txt").ExitCode)
    End Sub

End Class
