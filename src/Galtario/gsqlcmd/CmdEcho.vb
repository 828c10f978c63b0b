' Reports the outcome of download tasks, either to the console or, for check-only downloads, by
' appending lines to the task's file. Shared flags choose which parts of a task are echoed: URL,
' post data, and input or output file name. EchoWidth limits the length of each console line. The
' public overloads all pass through the private six-argument Echo, which prints one line per
' selected part with the status attached. That in turn calls the two-argument Echo, which formats
' and shortens the line.
Option Strict On
Option Explicit On

Imports Galtario.Data
Imports System.IO
Imports System.Globalization
Imports Galtario.Helpers

Namespace Global.Galtario.gsqlcmd
  Friend Class CmdEcho
    Friend Shared Property EchoUrl As Boolean
    Friend Shared Property EchoPostData As Boolean
    Friend Shared Property EchoInputFileName As Boolean
    Friend Shared Property EchoOutputFileName As Boolean
    ''' <summary>
    ''' Zero or negative disables shortening. Otherwise an unshortened line is always shorter than
    ''' this value, and a shortened one is exactly this long.
    ''' </summary>
    Friend Shared Property EchoWidth As Integer

    Friend Shared Sub Echo(p As DownloadParameters)
      Dim id As String = p.Url.ToString()
      ' Check-only mode skips the console and the echo flags, and appends "url code" to
      ' p.FileName. For redirects, the target is added after the code.
      If p.CheckOnly Then
        Dim ct As String
        Select Case p.StatusCode
          Case 301, 302, 307
            Dim location As String = p.Location
            ' A Location starting with "/" is made absolute by resolving it against the request's
            ' address.
            If Not String.IsNullOrEmpty(location) AndAlso location.StartsWith("/") Then
              location = New Uri(p.Url, location).ToString()
            End If
            ct = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}{3}",
                              p.Url, p.StatusCode, location, Environment.NewLine)
          Case Else
            ct = String.Format(CultureInfo.InvariantCulture, "{0} {1}{2}",
                              p.Url, p.StatusCode, Environment.NewLine)
        End Select
        CommandLine.AppendAllText(p.FileName, ct, p.OutputEncoding)
      Else
        Select Case p.StatusCode
          Case 200, 201
            Dim statusText As String = String.Format(CultureInfo.InvariantCulture, "{0} {1}ms", p.StatusCode, p.ResponseTime)
            ' A download has no input file, so that part is passed as Nothing. The status carries
            ' the response time, for example "200 153ms".
            Echo(id, p.PostData, Nothing, p.OutputFileName, False, statusText)
          Case Else
            ' Other status codes ignore the echo flags and EchoWidth, and print the URL, code and
            ' message directly.
            Console.WriteLine("{0} {1} {2}", p.Url, p.StatusCode, p.Message)
        End Select
      End If
    End Sub

    Friend Shared Sub EchoError(t As CmdTask, ex As Exception)
      Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, True, ex.Message)
    End Sub

    Friend Shared Sub EchoError(t As CmdTask, status As String)
      Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, True, status)
    End Sub

    Friend Shared Sub EchoError(url As String, postData As String, inputFileName As String, outputFileName As String, ex As Exception)
      Echo(url, postData, inputFileName, outputFileName, True, ex.Message)
    End Sub

    Friend Shared Sub EchoError(url As String, postData As String, inputFileName As String, outputFileName As String, status As String)
      Echo(url, postData, inputFileName, outputFileName, True, status)
    End Sub

    Friend Shared Sub Echo(t As CmdTask, status As String)
      Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, False, status)
    End Sub

    Friend Shared Sub Echo(url As String, postData As String, inputFileName As String, outputFileName As String, status As String)
      Echo(url, postData, inputFileName, outputFileName, False, status)
    End Sub

    Private Shared Sub Echo(url As String, postData As String, inputFileName As String, outputFileName As String, isError As Boolean, status As String)
      Dim u As String = If(EchoUrl AndAlso Not String.IsNullOrEmpty(url), url, Nothing)
      Dim i As String = If(EchoInputFileName AndAlso Not String.IsNullOrEmpty(inputFileName), Path.GetFileName(inputFileName), Nothing)
      Dim o As String = If(EchoOutputFileName AndAlso Not String.IsNullOrEmpty(outputFileName), Path.GetFileName(outputFileName), Nothing)
      Dim post As String = If(EchoPostData AndAlso Not String.IsNullOrEmpty(postData), postData, Nothing)
      If Not String.IsNullOrEmpty(u) Then
        Echo(u, status)
      End If
      If Not String.IsNullOrEmpty(post) Then
        Echo(post, status)
      End If
      If Not String.IsNullOrEmpty(i) Then
        Echo(i, status)
      End If
      If Not String.IsNullOrEmpty(o) Then
        Echo(o, status)
      End If
      ' When no part was selected, u, post, i and o are all Nothing. The name passed on is then
      ' Nothing, so the status is printed alone and an error still produces a line.
      If isError AndAlso
         String.IsNullOrEmpty(u) AndAlso String.IsNullOrEmpty(post) AndAlso String.IsNullOrEmpty(i) AndAlso String.IsNullOrEmpty(o) Then
        Echo(If(u, If(i, o)), status)
      End If
    End Sub

    ''' <summary>
    ''' Example with EchoWidth 20, a name of 30 characters and status "timeout" (7 characters). The
    ''' untruncated line would be 30 + 10 = 40 characters, which is too long. Since 20 &gt; 11, the
    ''' result is the first 9 characters of the name, then "... ", then "timeout", for exactly 20
    ''' characters. The truncated form drops the " - " separator.
    ''' </summary>
    Private Shared Sub Echo(name As String, status As String)
      Dim statusText As String = If(String.IsNullOrEmpty(status), String.Empty, " - " + status)
      If String.IsNullOrEmpty(name) Then
        name = status
      ElseIf EchoWidth <= 0 OrElse name.Length + statusText.Length < EchoWidth Then
        name = name + statusText
      ElseIf EchoWidth < 4 Then
        name = "..."
      ElseIf String.IsNullOrEmpty(status) Then
        ' The earlier test failed, so name.Length is at least EchoWidth here, which keeps the
        ' Substring call in range.
        name = name.Substring(0, EchoWidth - 3) + "..."
      ElseIf EchoWidth > status.Length + 4 Then
        name = name.Substring(0, EchoWidth - 4 - status.Length) + "... " + status
      Else
        ' When the status leaves no room for any of the name, only the status is shown, cut to
        ' EchoWidth.
        name = status.Substring(0, Math.Min(EchoWidth, status.Length))
      End If
      Console.WriteLine(name)
    End Sub

  End Class
End Namespace
