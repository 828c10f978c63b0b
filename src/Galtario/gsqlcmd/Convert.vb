' Runs the conversion, download and HTML inspection commands. Each public entry point builds a
' chain of steps and hands it to CmdTask.ExecuteTasks with a url, an input name, an output name
' and the parameters. Every step takes a CmdTask and returns Boolean, and the steps are joined
' with AndAlso, so a step that returns False stops the later steps for that task. Reading steps
' fill t.Contents or t.Data, transforming steps fill t.OutputContents or t.Data, and the write
' steps put the result into t.OutputFileName. ConvertData picks the web path or the text path from
' the shape of the third parameter, first reading an .sql file so that its text can serve as the
' command.
Imports Galtario.Data
Imports System.IO
Imports System.Globalization
Imports System.Collections.Generic
Imports Galtario.Helpers
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Parsers


Namespace Global.Galtario.gsqlcmd

    Friend NotInheritable Class Convert

        Private Sub New()
            ' no instance of this class
        End Sub

        ''' <summary>
        ''' Routes the command. A path to an existing .sql file is replaced by the file's text, read
        ''' with p.InputEncoding when one is set. An HTTP command, or text that starts with a single
        ''' @, goes to ConvertWebData. Anything else goes to ConvertTextData, including text that
        ''' starts with @@.
        ''' </summary>
        Friend Shared Sub ConvertData(ByVal p As CommandLineParameters)

            Dim input As String = p(2)
            If Not String.IsNullOrEmpty(input) AndAlso
                File.Exists(input) AndAlso
                String.Equals(Path.GetExtension(input),
                    ".SQL", StringComparison.OrdinalIgnoreCase) Then

                If p.InputEncoding Is Nothing Then
                    input = File.ReadAllText(input)
                Else
                    input = File.ReadAllText(input, p.InputEncoding)
                End If
            End If

            If Galtario.Data.SqlHelper.HttpParser.IsHttpCommand(input) OrElse
                (Not String.IsNullOrEmpty(input) AndAlso
                    input.StartsWith("@", StringComparison.Ordinal) AndAlso
                    Not input.StartsWith("@@", StringComparison.Ordinal)) Then

                ' When p.Input equals p(2), the third parameter was the command itself, so no
                ' separate input name is passed. Otherwise p.Input becomes the input argument,
                ' which ConvertWebData(t) later uses as the download's file name.
                Dim previous As String =
                   If(p.Input = p(2), Nothing, p.Input)
                ConvertWebData(input, previous, p.Output, p)
                Return
            End If

            ' A fifth parameter is not accepted on the text path. The message is printed and
            ' ExitCode is set to 2, but the conversion below still runs.
            If Not String.IsNullOrEmpty(p(4)) Then
                Console.WriteLine(My.Resources.ParameterIsNotAllowed, 4, p(4))
                Environment.ExitCode = 2
            End If

            ' A leading @@ stands for a literal @: one character is removed, so "@@name" becomes
            ' "@name" and is not taken as a web command.
            If Not String.IsNullOrEmpty(input) AndAlso
               input.StartsWith("@@", StringComparison.Ordinal) Then
                input = input.Substring(1)
            End If

            ConvertTextData(input, p.Output, p)

        End Sub

        Friend Shared Sub ConvertWebData(ByVal url As String, ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)

            ' Asks the download to return parsed data rather than a file; ConvertWebData(t) then
            ' reads that data from p.Data.
            p.DownloadParameters.ReturnResult = DownloadResult.Data
            CmdTask.ExecuteTasks(Nothing, url, input, output, p,
                               Function(t As CmdTask) ConvertWebData(t) AndAlso WriteOutputData(t))

        End Sub

        Friend Shared Sub ConvertTextData(ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)

            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                               Function(t As CmdTask) GetContents(t) AndAlso ConvertFileData(t) AndAlso WriteOutputData(t))
        End Sub

        Friend Shared Sub Download(ByVal p As CommandLineParameters)

            ' Here the download must produce a file. p(2) is the url and p(3) is the output name
            ' that DownloadFile saves to.
            p.DownloadParameters.ReturnResult = DownloadResult.File
            CmdTask.ExecuteTasks(Nothing, p(2), Nothing, p(3), p,
                               Function(t As CmdTask) DownloadFile(t))
        End Sub

        Friend Shared Sub CleanHtml(ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)

            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                Function(t As CmdTask) GetContents(t) AndAlso GetCleanedHtml(t) AndAlso WriteOutputContents(t))

        End Sub

        Friend Shared Sub ShowHtmlTables(ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)

            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                Function(t As CmdTask) GetContents(t) AndAlso GetHtmlTables(t) AndAlso WriteOutputContents(t))

        End Sub

        Friend Shared Sub ShowRoots(ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)

            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                               Function(t As CmdTask) GetContents(t) AndAlso GetRoots(t) AndAlso WriteOutputContents(t))
        End Sub

        ''' <summary>
        ''' Copies the task's url, post data, output file name and pages into the shared
        ''' DownloadParameters, then downloads without parser parameters. Only HTTP status 200
        ''' counts as success, and a task without a url fails at once.
        ''' </summary>
        Private Shared Function DownloadFile(t As CmdTask) As Boolean
            If String.IsNullOrEmpty(t.Url) Then
                Return False
            End If

            Dim p As DownloadParameters = t.DownloadParameters
            p.Url = New Uri(t.Url)
            p.PostData = t.PostData
            p.FileName = t.OutputFileName
            p.Pages = t.Pages
            Galtario.Data.Converters.WebDataClient.GetWebData(p, Nothing)
            Return p.StatusCode = 200

        End Function

        ''' <summary>
        ''' Sets up the download like DownloadFile, but uses the task's input file name and parser
        ''' parameters. On any status other than 200, that status becomes the process exit code and
        ''' is printed with its message.
        ''' </summary>
        Friend Shared Function ConvertWebData(t As CmdTask) As Boolean
            If String.IsNullOrEmpty(t.Url) Then
                Return False
            End If

            Dim p As DownloadParameters = t.DownloadParameters
            p.Url = New Uri(t.Url)
            p.PostData = t.PostData
            p.FileName = t.InputFileName
            p.Pages = t.Pages
            Galtario.Data.Converters.WebDataClient.GetWebData(p, t.ParserParameters)

            If p.StatusCode <> 200 Then
                Environment.ExitCode = p.StatusCode
                Console.WriteLine("{0} {1}", p.StatusCode, p.Message)
                Return False

            End If

            ' Hands the parsed array to the later steps. It also replaces the input name with the
            ' name the download reports, which WriteOutputData passes to
            ' OutputConverter.GetConverter.
            t.Data = p.Data
            t.InputFileName = p.OutputFileName
            Return True
        End Function

        Friend Shared Function GetContents(t As CmdTask) As Boolean

            ' An empty input name fails the task unless the run is a single task; in that case
            ' t.GetContents is still called.
            If String.IsNullOrEmpty(t.InputFileName) Then
                If Not t.OutputParameters.IsSingleTask Then
                    Return False
                End If
            Else
                ' Without a zip file name, the input must exist on disk. A missing name is retried
                ' with every # replaced by a dot, so "data#csv" becomes "data.csv".
                If String.IsNullOrEmpty(t.ZipFileName) AndAlso
                    Not File.Exists(t.InputFileName) Then
                    Dim fileName1 As String = t.InputFileName.Replace("#", ".")
                    If File.Exists(fileName1) Then
                        t.InputFileName = fileName1

                    Else
                        If Not String.IsNullOrEmpty(t.InputFileName) Then
                            Console.WriteLine(My.Resources.NotFound, t.InputFileName)
                        End If
                        ' As for a missing task file (CmdTaskReader): the run goes on, failed.
                        Environment.ExitCode = 3
                        Return False
                    End If

                End If
            End If

            t.Contents = t.GetContents()
            Return True
        End Function

        Friend Shared Function ConvertFileData(t As CmdTask) As Boolean

            ' The row-number flag is taken from the raw text before parsing. GetTextData is then
            ' given t.Data for the parsed result, which WriteOutputData reads.
            t.OutputParameters.HasRowNumber =
                ParserCsv.GetHasRowNum(t.Contents)
            InputConverter.GetTextData(t.Contents, t.ParserParameters, t.Data)

            Return True
        End Function

        Friend Shared Function GetCleanedHtml(t As CmdTask) As Boolean

            t.OutputContents = HtmlCleaner.GetPageHtml(t.Contents)
            Return True
        End Function

        Friend Shared Function GetHtmlTables(t As CmdTask) As Boolean

            t.OutputContents = ParserHtmlTable.GetStandardHtmlTables(t.Contents)
            Return True
        End Function

        Friend Shared Function GetRoots(t As CmdTask) As Boolean

            ' The parser is chosen from the contents and the parser parameters, and the roots it
            ' finds become the output text.
            Dim p As IParser = InputConverter.GetParser(t.Contents, t.ParserParameters)
            t.OutputContents = p.GetRoots(t.Contents)
            Return True
        End Function

        Friend Shared Function WriteOutputContents(t As CmdTask) As Boolean

            ' Unless appending, an existing output file is deleted first, because
            ' CommandLine.AppendAllText always adds to the file.
            If Not t.OutputParameters.Append AndAlso
                File.Exists(t.OutputFileName) Then
                File.Delete(t.OutputFileName)
            End If
            CommandLine.AppendAllText(t.OutputFileName, t.OutputContents, t.OutputEncoding)
            Return True
        End Function

        Private Shared Function WriteOutputData(t As CmdTask) As Boolean

            If Not t.OutputParameters.Append AndAlso
                File.Exists(t.OutputFileName) Then
                File.Delete(t.OutputFileName)
            End If

            Dim value As Object = Nothing
            ' A QuotedColumns entry in the parser parameters is carried over to the output
            ' settings. CType throws if the value is not an IList(Of String).
            If t.ParserParameters.TryGetValue("QuotedColumns", value) Then
                t.OutputParameters.QuotedColumns = CType(value, IList(Of String))
            End If

            ' The overload returns False for empty data, for missing required columns and for
            ' empty output text, and all three are reported with this one message.
            If Not WriteOutputData(t.Data, t.OutputParameters, t.InputFileName, t.OutputFileName, t.SelectParser) Then
                CmdEcho.EchoError(t, "no required columns")
                Return False
            End If

            ' The second dimension counts rows. Unless NoHeaders is set, one of those rows is the
            ' header, so an array of 11 rows is reported as "10 rows".
            Dim rows As Integer =
                If(t.OutputParameters.NoHeaders, t.Data.GetLength(1), t.Data.GetLength(1) - 1)
            CmdEcho.Echo(t,
                String.Format(CultureInfo.InvariantCulture, "{0} rows", rows))

            Return True

        End Function

        ''' <summary>
        ''' Writes a two-dimensional array whose rows lie on the second dimension. It applies the
        ''' select's filter or order, maps output column names to source columns, converts the array
        ''' with the converter chosen from the file names, and writes the text.
        ''' </summary>
        Private Shared Function WriteOutputData(data As Object(,), c As Output.OutputParameters, inputFileName As String, outputFileName As String, s As Galtario.Data.SqlHelper.SelectParser) As Boolean

            If data Is Nothing OrElse data.GetLength(1) = 0 Then
                Return False
            End If

            If Not c.CheckRequiredColumns(data) Then
                Return False
            End If

            ' When WHERE or ORDER BY is present, s.ConvertArray processes the array with the
            ' select. s is then set to Nothing, so the steps below treat the result as select *
            ' and skip ExpandColumns and the alias mapping.
            If s IsNot Nothing AndAlso
                (Not String.IsNullOrEmpty(s.Where) OrElse
                    Not String.IsNullOrEmpty(s.OrderBy)) Then
                s.ConvertArray(data, Nothing)
                s = Nothing
            End If
            ' Loads the current output columns from the output file, using its encoding,
            ' separator, quote and escape characters, before the column choice below.
            c.SetOutputColumnsFromFile(outputFileName, c.OutputEncoding, c.OutputSeparator, c.QuoteChar, c.EscapeChar)
            Dim d As Output.IDataReaderConverter =
                Output.OutputConverter.GetConverter(inputFileName, outputFileName, c)
            s?.ExpandColumns(data)

            ' There are three cases. When both file columns and select columns exist, each file
            ' column name is mapped through the alias table back to its source; with "SELECT a AS
            ' x", output column x reads source a, and names that are not aliases map to
            ' themselves. When only file columns exist, they map to themselves. When only select
            ' columns exist, Columns map to Aliases.
            If c.CurrentOutputColumns.Count > 0 AndAlso
                s IsNot Nothing AndAlso s.Columns.Count > 0 Then

                ' Aliases match case-insensitively; if an alias repeats, the later column wins.
                Dim sourceByAlias As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For n As Integer = 0 To s.Columns.Count - 1
                    sourceByAlias(s.Aliases(n)) = s.Columns(n)
                Next

                Dim sourceColumns As New List(Of String)
                Dim original As String = Nothing
                For Each name In c.CurrentOutputColumns
                    If Not sourceByAlias.TryGetValue(name, original) Then
                        original = name
                    End If
                    sourceColumns.Add(original)
                Next

                d.SetOutputColumns(sourceColumns, c.CurrentOutputColumns)

            ElseIf c.CurrentOutputColumns.Count > 0 Then
                d.SetOutputColumns(c.CurrentOutputColumns, c.CurrentOutputColumns)

            ElseIf s IsNot Nothing AndAlso s.Columns.Count > 0 Then
                d.SetOutputColumns(s.Columns, s.Aliases)
            End If

            d.ConvertArray(data, True)
            Dim outputText As String = d.Result
            ' ToFiles writes its files itself and gives no text.
            If String.IsNullOrEmpty(outputText) AndAlso c.OutputDataFormat <> Output.OutputDataFormat.ToFiles Then
                Return False
            End If
            Output.OutputConverter.WriteOutputText(outputFileName, c, outputText)

            ' For select * with no known output columns, the converter's source column names are
            ' stored in c.CurrentOutputColumns. The caller's output settings then keep the names
            ' that were written.
            If s Is Nothing OrElse s.Columns.Count = 0 Then ' select *
                If c.CurrentOutputColumns.Count = 0 Then
                    Dim base As Output.DataReaderConverterBase =
                        TryCast(d, Output.DataReaderConverterBase)
                    If base IsNot Nothing Then
                        For Each col In base.OutputColumns
                            c.CurrentOutputColumns.Add(col.SourceColumnName)
                        Next
                    End If
                End If
            End If

            Return True

        End Function

    End Class


End Namespace
