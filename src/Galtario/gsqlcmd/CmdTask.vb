' Builds and runs the list of command tasks, each holding a URL, input and output file names, post
' data and substitution values. Initialize stores the command-line parameters and base names in
' shared fields, and GetTasks derives the tasks from a query, URL, input file, task file or a
' database query whose rows become tasks. ExecuteTasks calls both in that order, then for each
' task calls CalculateValues to expand templates before handing the task to the caller's
' processor. Because the constructor copies the shared parameters, tasks must be created only
' after Initialize.
Imports Galtario.Data
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports Galtario.Data.Converters.Output.CommandLineFunctions
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper

Namespace Global.Galtario.gsqlcmd
Class CmdTask

    ''' <summary>
    ''' Sample server names that GetDatabaseTaskFile accepts without the enterprise registration
    ''' check.
    ''' </summary>
    Friend Const SaveToDbSamples1 As String = "samples1.example"

    Friend Const SaveToDbSamples2 As String = "mssql.samples.example"

    Friend Const SaveToDbSamples3 As String = "pgsql.samples.example"

    Friend Const SaveToDbSamples4 As String = "db.samples.example"

    ''' <summary>
    ''' Set by Initialize and copied into each new task by the constructor.
    ''' </summary>
    Private Shared _CmdParameters As CommandLineParameters

    ''' <summary>
    ''' Each Base field is set only for a non-empty argument that does not start with "@", and
    ''' Initialize never clears them, so a value from an earlier call stays when a later call passes
    ''' nothing.
    ''' </summary>
    Private Shared BaseQuery As String

    Private Shared BaseUrl As String

    Private Shared BaseInputFileName As String

    ''' <summary>
    ''' Mask fields hold names with "*" or "?" that CalcFileName turns into a per-task name.
    ''' </summary>
    Private Shared BaseInputFileMask As String

    Private Shared BaseOutputFileName As String

    Private Shared BaseOutputFileMask As String

    ''' <summary>
    ''' Values parsed from the Set parameter; CalculateValues merges them into tasks that have their
    ''' own values.
    ''' </summary>
    Private Shared BaseCommandValues As IDictionary(Of String, Object)

    Friend Shared Sub ExecuteTasks(
            query As String,
            url As String,
            inputFileName As String,
            outputFileName As String,
            p As CommandLineParameters,
            processor As Func(Of CmdTask, Boolean))

        Initialize(query, url, inputFileName, outputFileName, p)

        Dim tasks = New Queue(Of CmdTask)(GetTasks(query, url, inputFileName, p))

        If tasks.Count = 0 Then Return

        ' Tells the output layer whether exactly one task will run.
        p.OutputParameters.IsSingleTask = (tasks.Count = 1)

        ' Deletes an existing output file once before any task runs, so the first task writes a
        ' fresh file.
        If Not _CmdParameters.OutputParameters.Append AndAlso
           Not String.IsNullOrEmpty(BaseOutputFileName) AndAlso File.Exists(BaseOutputFileName) Then
            ' We want to override an existing file only for the first task.
            File.Delete(BaseOutputFileName)
        End If

        Do While tasks.Count > 0
            Dim task = tasks.Dequeue()

            Try
                task.CalculateValues()

                ' A task the processor rejects does not switch on Append, so the next task still
                ' overwrites.
                If Not processor(task) Then Continue Do

                ' After the first accepted task, Append is set on the shared parameters so later
                ' tasks add to the same file instead of replacing it.
                If Not _CmdParameters.OutputParameters.Append AndAlso
                   Not String.IsNullOrEmpty(BaseOutputFileName) Then
                    ' We want to override an existing file only for the first task.
                    _CmdParameters.OutputParameters.Append = True
                End If
            Catch ex As Exception
                ' A failing task is reported and the loop moves on to the next task.
                CmdEcho.EchoError(task, ex)
            End Try
        Loop
    End Sub

    Friend Shared Function GetTasks(
            query As String,
            url As String,
            inputFileName As String,
            p As CommandLineParameters) As IList(Of CmdTask)

        ' The input source is chosen in priority order: query, then URL, then input file name.
        Dim inputParam As String = Nothing

        If Not String.IsNullOrEmpty(query) Then
            inputParam = query
        ElseIf Not String.IsNullOrEmpty(url) Then
            ' A URL starting with "@" is a task file reference, and it is cleared so it is not
            ' used as a URL. A real URL or a select statement needs no input parameter; any other
            ' text becomes a reference, e.g. "tasks.txt" becomes "@tasks.txt".
            If url.StartsWith("@", StringComparison.Ordinal) Then
                inputParam = url
                url = Nothing
            ElseIf HttpParser.StartsAsUrl(url) Then
                inputParam = Nothing
            ElseIf IsSelect(url) Then
                inputParam = Nothing
            Else
                inputParam = "@" & url
            End If
        ElseIf Not String.IsNullOrEmpty(inputFileName) Then
            inputParam = inputFileName
        End If

        ' With no input and no task file, a single task built from the base values is returned.
        If String.IsNullOrEmpty(inputParam) AndAlso
           String.IsNullOrEmpty(p.TaskFile) Then Return {New CmdTask()}

        ' A task file option together with an "@" reference is a conflict: a message, exit code 3
        ' and no tasks.
        If Not String.IsNullOrEmpty(p.TaskFile) AndAlso
           Not String.IsNullOrEmpty(inputParam) AndAlso
           inputParam.StartsWith("@", StringComparison.Ordinal) Then
            Console.WriteLine(My.Resources.TaskFileConfict)
            Environment.ExitCode = 3
            Return Array.Empty(Of CmdTask)()
        End If

        If Not String.IsNullOrEmpty(p.TaskFile) Then
            ' "connection::query" form; k > 0 requires a non-empty name before "::", e.g.
            ' "db1::q.sql" gives k = 3, connection "db1" and query source "q.sql".
            Dim k = If(String.IsNullOrEmpty(p.TaskFile), -1, p.TaskFile.IndexOf("::", StringComparison.Ordinal))

            If k > 0 Then
                Dim query2 = SqlExec.GetQueryOrFileContents(p.TaskFile.Substring(k + 2), p.InputEncoding)
                Return GetDatabaseTaskFile(p.TaskFile.Substring(0, k), query2, p.Set)
            End If

            ' Without "::" the task file is read as an option task file.
            Return CmdTaskReader.ReadOptionTaskFile(p.TaskFile)
        End If

        Dim x = If(String.IsNullOrEmpty(inputParam), -1, inputParam.IndexOf("::", StringComparison.Ordinal))

        ' "@conn::query" loads tasks from a database; the same form without "@" yields one default
        ' task.
        If x > 0 Then
            Dim q = SqlExec.GetQueryOrFileContents(inputParam.Substring(x + 2), p.InputEncoding)
            Dim connectionName = inputParam.Substring(0, x)
            If connectionName.StartsWith("@", StringComparison.Ordinal) Then
                connectionName = connectionName.Substring(1)
                Return GetDatabaseTaskFile(connectionName, q, p.Set)
            End If
            Return {New CmdTask()}
        End If

        ' Anything else is read as a positional task file or mask.
        Dim tasks = CmdTaskReader.ReadPositionalTaskFile(inputParam)
        ' A query read as a mask that matches no file, such as "...; select * from t", runs as
        ' the base query.
        If tasks.Count = 0 AndAlso inputParam = query AndAlso inputParam = BaseQuery Then Return {New CmdTask()}
        Return tasks
    End Function

    Private Shared Function GetDatabaseTaskFile(
            connectionName As String,
            query As String,
            params As String) As IList(Of CmdTask)

        ' An empty query gives no tasks.
        If String.IsNullOrEmpty(query) Then Return Array.Empty(Of CmdTask)()

        Dim dbIn As DbProvider = Nothing
        Dim connectionString As String = Nothing
        SqlExec.ParseConnectionString(connectionName, dbIn, connectionString, True)

        Dim server = DbConnectionStrings.Server(connectionString)
        ' Unless the registered product equals the enterprise code, only the four sample servers
        ' are accepted; otherwise exit code 3 and no tasks.
        If Galtario.RegisterProduct.RegFunctions.Configuration.RegisteredProduct <> Galtario.RegisterProduct.RegFunctions.Configuration.EnterpriseCode AndAlso
           String.Equals(server, SaveToDbSamples1, StringComparison.OrdinalIgnoreCase) = False AndAlso
           String.Equals(server, SaveToDbSamples2, StringComparison.OrdinalIgnoreCase) = False AndAlso
           String.Equals(server, SaveToDbSamples3, StringComparison.OrdinalIgnoreCase) = False AndAlso
           String.Equals(server, SaveToDbSamples4, StringComparison.OrdinalIgnoreCase) = False Then
            Console.WriteLine(My.Resources.EnterpriseEditionRequired)
            Environment.ExitCode = 3
            Return Array.Empty(Of CmdTask)()
        End If

        Dim dic = GetCommandValues(params, Nothing, Nothing)

        ' Placeholders in the query are expanded for the target server using the values parsed
        ' from the Set parameter.
        query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(dbIn.Server, query, dic)

        Dim result = New List(Of CmdTask)()

        ' ReadScripts receives the result list as context and fills it row by row; a failed
        ' execution sets exit code 4.
        If Not DbSqlConnect.ExecuteReader(Of Object)(dbIn, connectionString, query, AddressOf ReadScripts, CObj(result)) Then
            Console.WriteLine(My.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
            Environment.ExitCode = 4
            Return Array.Empty(Of CmdTask)()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Turns each result row into a task, mapping columns by case-insensitive name.
    ''' </summary>
    Private Shared Sub ReadScripts(reader As IDataReader, ByRef context As Object)
        Dim result = DirectCast(context, List(Of CmdTask))
        Dim urlIndex = -1
        Dim inputFileNameIndex = -1, outputFileNameIndex = -1, postDataIndex = -1, addIndex = -1
        Dim pagesIndex = -1
        ' Only indices of the six recognized column names reach this list, because Case Else skips
        ' the Add below. A duplicated name keeps its last index.
        Dim notKnownFields = New List(Of Integer)()
        For index = 0 To reader.FieldCount - 1
            Select Case reader.GetName(index).ToUpperInvariant()
                Case "URL"
                    urlIndex = index
                Case "FILENAME"
                    inputFileNameIndex = index
                Case "CSVFILENAME"
                    outputFileNameIndex = index
                Case "POSTDATA"
                    postDataIndex = index
                Case "ADD"
                    addIndex = index
                Case "PAGES"
                    pagesIndex = index
                Case Else
                    Continue For
            End Select
            notKnownFields.Add(index)
        Next

        ' With a URL column but no CSVFILENAME, FILENAME names the output file, as the page is
        ' downloaded rather than read from disk.
        If inputFileNameIndex >= 0 AndAlso
            outputFileNameIndex < 0 AndAlso
           urlIndex >= 0 Then
            outputFileNameIndex = inputFileNameIndex
            inputFileNameIndex = -1
        End If

        Do While reader.Read()
            Dim item = New CmdTask()

            For Each index In notKnownFields
                Dim value As String = CStr(If(reader.IsDBNull(index), Nothing, reader.Item(index)))

                ' Unset indices are -1 and never match a real column index, so missing columns are
                ' simply not assigned.
                Select Case index
                    Case urlIndex
                        item.Url = value
                    Case inputFileNameIndex
                        item.InputFileName = value
                    Case outputFileNameIndex
                        item.OutputFileName = value
                    Case postDataIndex
                        item.PostData = value
                    Case addIndex
                        item.Add = value
                    Case pagesIndex
                        Dim pages As Integer
                        ' A non-numeric value leaves Pages at 0, which falls back to the
                        ' command-line value.
                        If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, pages) Then _
                            item.Pages = pages
                End Select
            Next

            ' Every column, recognized or not, is copied into CommandValues (DBNull as Nothing),
            ' so templates can refer to any column by name.
            For index = 0 To reader.FieldCount - 1
                item.CommandValues(reader.GetName(index)) = If(reader.IsDBNull(index), Nothing, reader.Item(index))
            Next

            result.Add(item)
        Loop
    End Sub

    Friend Sub New()
        ' Captures the shared parameters current at creation time.
        CommandLineParameters = _CmdParameters
    End Sub

    Friend ReadOnly Property CommandLineParameters As CommandLineParameters

    Friend ReadOnly Property InputEncoding As Text.Encoding
        Get
            Return CommandLineParameters.InputEncoding
        End Get
    End Property

    Friend ReadOnly Property OutputEncoding As Text.Encoding
        Get
            Return CommandLineParameters.OutputEncoding
        End Get
    End Property

    Friend ReadOnly Property DownloadParameters As Helpers.DownloadParameters
        Get
            Return CommandLineParameters.DownloadParameters
        End Get
    End Property

    Friend ReadOnly Property ParserParameters As IDictionary(Of String, Object)
        Get
            Return CommandLineParameters.ParserParameters
        End Get
    End Property

    Friend ReadOnly Property OutputParameters As Galtario.Data.Converters.Output.OutputParameters
        Get
            Return CommandLineParameters.OutputParameters
        End Get
    End Property

    Friend Shared Sub Initialize(query As String, url As String, inputFileName As String, outputFileName As String, p As CommandLineParameters)

        _CmdParameters = p

        If Not String.IsNullOrEmpty(query) AndAlso
           Not query.StartsWith("@") Then
            BaseQuery = query
        End If

        ' An HTTP command passed as the input file is treated as the URL.
        If String.IsNullOrEmpty(url) AndAlso
           HttpParser.IsHttpCommand(inputFileName) Then

            url = inputFileName
            inputFileName = Nothing
        End If

        If Not String.IsNullOrEmpty(url) AndAlso
           Not url.StartsWith("@") Then
            BaseUrl = url
        End If

        If Not String.IsNullOrEmpty(inputFileName) AndAlso
           Not inputFileName.StartsWith("@") Then

            ' A select statement or a name without wildcards is a fixed input name; a wildcard
            ' name becomes a mask only when a URL is given, otherwise neither field is set.
            If IsSelect(inputFileName) OrElse inputFileName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
                BaseInputFileName = inputFileName
            ElseIf Not String.IsNullOrEmpty(url) Then
                BaseInputFileMask = inputFileName
            End If

        End If

        If Not String.IsNullOrEmpty(outputFileName) AndAlso
           Not outputFileName.StartsWith("@") Then

            ' A wildcard output name becomes a mask resolved per task by CalcFileName.
            If outputFileName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
                BaseOutputFileName = outputFileName
            Else
                BaseOutputFileMask = outputFileName
            End If

        End If

        BaseCommandValues = GetCommandValues(_CmdParameters.Set, Nothing, Nothing)
    End Sub

    Friend Sub CalculateValues()
        CalculateValues(BaseCommandValues)
    End Sub

    ''' <summary>
    ''' Merges values and expands every template of the task; call once per task before processing.
    ''' </summary>
    Friend Sub CalculateValues(values As IDictionary(Of String, Object))

        Dim dictionary As IDictionary(Of String, Object)

        ' Task values win over base values: base keys are added only when missing. If the task has
        ' no values, the base dictionary is used directly and not copied.
        If values.Count = 0 AndAlso CommandValues.Count = 0 Then
            dictionary = CommandValues
        ElseIf CommandValues.Count = 0 Then
            dictionary = values
        Else
            For Each pair In values
                If Not CommandValues.ContainsKey(pair.Key) Then _
                    CommandValues(pair.Key) = pair.Value
            Next
            dictionary = CommandValues
        End If

        ' The task URL falls back to BaseUrl, is expanded with the values, then passed through
        ' CorrectUrl.
        Url = CorrectUrl(HttpParser.ExpandHttpQuery(If(Url, BaseUrl), dictionary, True))

        ' Without a base query, a select statement in the URL is parsed and the URL becomes the
        ' queried object name without brackets.
        If String.IsNullOrEmpty(BaseQuery) AndAlso IsSelect(Url) Then
            SelectParser = New SelectParser(Url)
            Url = NameParser.RemoveNameBrackets(SelectParser.QueryObject)
        End If

        InputFileName = CalcFileName(InputFileName, BaseInputFileName, BaseInputFileMask,
                                     Nothing, Url, dictionary)

        If String.IsNullOrEmpty(BaseQuery) AndAlso
           IsSelect(InputFileName) Then
            ' ** Standart input parameter
            SelectParser = New SelectParser(InputFileName)
            InputFileName = NameParser.RemoveNameBrackets(SelectParser.QueryObject)
        End If

        ' Computed after the input name so an output mask can be built from it.
        OutputFileName = CalcFileName(OutputFileName, BaseOutputFileName, BaseOutputFileMask,
                                      InputFileName, Url, dictionary)
        PostData = TextParser.BuildQuery(If(PostData, _CmdParameters.PostData), dictionary, True)
        Add = TextParser.BuildQuery(If(Add, _CmdParameters.Add), dictionary, True)
        ' Post data and the Add value fall back to the command-line values; Add is also passed on
        ' to the output parameters.
        OutputParameters.Add = Add
    End Sub


    ''' <summary>
    ''' True for text that after leading whitespace is at least 15 characters, starts with SELECT
    ''' followed by a space, tab, CR or LF, and contains FROM; e.g. "select * from t" (15
    ''' characters) passes, "SELECT*FROM t" does not.
    ''' </summary>
    Friend Shared Function IsSelect(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        s = s.TrimStart()
        If s.Length < 15 OrElse Not s.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return False
        Select Case s(6)
            Case ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, " "c
                Return s.IndexOf("FROM", StringComparison.OrdinalIgnoreCase) > 0
        End Select
        Return False
    End Function

    Private Shared Function CalcFileName(
            fileName As String,
            baseFileName As String,
            baseFileMask As String,
            inputFileName As String,
            url As String,
            commandValues As IDictionary(Of String, Object)) As String

        ' Priority: fixed base name, then base mask, then a task name containing "*". A mask is
        ' applied to the input file name or else to the file name taken from the URL.
        Dim result = fileName

        If Not String.IsNullOrEmpty(baseFileName) Then
            result = baseFileName

        ElseIf Not String.IsNullOrEmpty(baseFileMask) Then

            If Not String.IsNullOrEmpty(inputFileName) Then
                result = Helpers.CommandLine.GetOutputFileName(inputFileName, baseFileMask)
            ElseIf Not String.IsNullOrEmpty(url) Then
                result = Helpers.CommandLine.GetOutputFileName(Helpers.NetHelper.GetFileName(url), baseFileMask)
            End If

        ElseIf Not String.IsNullOrEmpty(fileName) AndAlso
           fileName.IndexOf("*"c) >= 0 Then

            If Not String.IsNullOrEmpty(inputFileName) Then
                result = Helpers.CommandLine.GetOutputFileName(inputFileName, fileName)
            ElseIf Not String.IsNullOrEmpty(url) Then
                result = Helpers.CommandLine.GetOutputFileName(Helpers.NetHelper.GetFileName(url), fileName)
            End If

        End If

        ' With no values or no name, the result is returned unexpanded.
        If commandValues.Count = 0 OrElse String.IsNullOrEmpty(result) Then Return result

        Dim dic = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each pair In commandValues
            Dim s = TryCast(pair.Value, String)
            ' Strings up to 255 characters are URL-escaped before substitution, e.g. "a b" becomes
            ' "a%20b"; longer strings and non-string values are inserted as they are.
            If s Is Nothing OrElse s.Length > 255 Then
                dic(pair.Key) = pair.Value
            Else
                dic(pair.Key) = Uri.EscapeDataString(s)
            End If
        Next

        result = TextParser.BuildQuery(result, dic, True)
        Return result
    End Function

    Friend Property Url As String

    Friend Property InputFileName As String

    Friend Property OutputFileName As String

    Friend Property PostData As String

    Friend Property Add As String

    ''' <summary>
    ''' Case-insensitive, so "Url" and "URL" address the same value.
    ''' </summary>
    Friend ReadOnly Property CommandValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Private _Pages As Integer

    Friend Property Pages As Integer
        Get
            ' Zero means not set for this task and falls back to the command-line page count.
            If _Pages <> 0 Then Return _Pages
            Return _CmdParameters.Pages
        End Get
        Set(value As Integer)
            _Pages = value
        End Set
    End Property

    Friend Property SelectParser As SelectParser

    Friend Property Contents As String

    Friend Property Data As Object(,)

    Friend Property CsvData As Galtario.Data.Converters.Parsers.CsvData

    Friend Property OutputContents As String

    Friend Property ZipFileName As String

    Friend Property FileTimeInZip As System.DateTimeOffset

    Friend Property InputProvider As DbProvider

    ''' <summary>
    ''' Shared by all tasks rather than held per task.
    ''' </summary>
    Friend Shared Property ObjectInfo As New DbObjectInfo()

    Friend Shared Fields As New List(Of DbFieldInfo)

    Friend Shared Parameters As New List(Of DbParameterInfo)

    Friend Property QueryBuilder As IDbQueryBuilderTable

    Friend Function GetContents() As String
        ' Without a zip file the input file is read as text; otherwise the zip entry is read.
        If String.IsNullOrEmpty(ZipFileName) Then _
            Return Helpers.CommandLine.ReadAllText(InputFileName, _CmdParameters.InputEncoding)
        Return GetFileNameOrContents()
    End Function

    Friend Function GetFileNameOrContents() As String
        ' Without a zip file this returns the input name, or else the base query, not file
        ' contents. With one it returns the entry text, or Nothing when the entry is missing, and
        ' records the entry's write time.
        If String.IsNullOrEmpty(ZipFileName) Then _
            Return If(Not String.IsNullOrEmpty(InputFileName), InputFileName,
                      If(Not String.IsNullOrEmpty(BaseQuery), BaseQuery, Nothing))

        Using file = IO.Compression.ZipFile.OpenRead(ZipFileName)
            Dim entry = file.GetEntry(InputFileName)
            If entry Is Nothing Then Return Nothing

            FileTimeInZip = entry.LastWriteTime

            ' Without an input encoding, StreamReader's default detection is used.
            If _CmdParameters.InputEncoding Is Nothing Then
                Using reader = New StreamReader(entry.Open())
                    Return reader.ReadToEnd()
                End Using
            End If

            Using reader = New StreamReader(entry.Open(), _CmdParameters.InputEncoding)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' For URLs containing the options path below, rewrites the "date" parameter from yyyyMMdd or
    ''' yyyy-MM-dd form into M/d/yyyy; any other URL, or a date that fails to parse, is returned
    ''' unchanged.
    ''' </summary>
    Friend Shared Function CorrectUrl(url As String) As String

        If String.IsNullOrEmpty(url) Then Return url

        Const ChartsMsn = ".msn.com/en-us/finance/stocks/optionsajax/"

        If url.IndexOf(ChartsMsn, StringComparison.Ordinal) > 0 Then
            Dim k = url.IndexOf("?date=", StringComparison.Ordinal)
            If k < 0 Then Return url
            Dim date1 = url.Substring(k + 6)
            ' The date ends at a quote, "]" or whitespace; if none follows, the rest of the URL is
            ' taken.
            Dim j = date1.IndexOfAny(New Char() {Chr(34), "]"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c})
            If j > 0 Then date1 = date1.Substring(0, j)

            Dim date2 As DateTime

            If DateTime.TryParseExact(date1, {"yyyyMMdd", "yyyy-MM-dd"},
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.NoCurrentDateDefault,
                                      date2) Then _
                url = url.Remove(k + 6, date1.Length).Insert(k + 6, date2.ToString("M/d/yyyy", CultureInfo.InvariantCulture))
        End If

        Return url
    End Function

End Class
End Namespace
