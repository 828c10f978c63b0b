' Turns input rows into generated SQL insert, update, delete or merge statements, Knex migration
' text, or directly executed commands, depending on the chosen operation and mode. MakeCommands
' works out the target object and the data source. ConfigureConnectionAndObject then loads the
' target's metadata into the shared CmdTask.ObjectInfo, Fields and Parameters, and each task goes
' either through MakeForArray for file, URL or console data, or through MakeForReader for rows
' read by a database query. Both routes build a query builder with GetBuilder, set its output with
' ConfigureBuilder, feed it row by row and end with FinishMake, which writes or executes the
' result. The shared metadata must be loaded before any task runs, because the builders and the
' Knex writer read it instead of receiving it per task.
Imports Galtario.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers

Namespace Global.Galtario.gsqlcmd

    ''' <summary>Defines the structure and commands used in &quot;make&quot; operations, and contains the methods that perform these commands.</summary>
    Public NotInheritable Class Make
        ''' <summary>Contains the commands that can be processed.</summary>
        Friend Enum MakeOperations
            ''' <summary>The operation that creates insert commands.</summary>
            Insert = 0

            ''' <summary>The operation that creates update commands.</summary>
            Update = 1

            ''' <summary>The operation that creates delete commands.</summary>
            Delete = 2

            ''' <summary>The operation that creates commands for a merge upsert command.</summary>
            Merge = 3

            ''' <summary>The operation that creates commands for a Knex.js migration file.</summary>
            Knex = 4
        End Enum

        ''' <summary>Generates insert, update, delete or merge commands + parameters for DbCommand, or text files with SQL commands or JavaScript data.</summary>
        ''' <param name="input">
        ''' <para>It can be the file name of the input data, in CSV, SQL, Excel or XML format.</para> 
        ''' <para>It can be a Url for a website returning data in CSV, SQL or JSON format.</para>
        ''' <para>The contents can be an SQL query that retrieves data for the specific task.</para>
        ''' <para>The contents also can be the name of the database connection, two colons, and an SQL query that retrieves data for the specific task.</para>
        ''' </param>
        ''' <param name="output">The file name where the SqlExec command output will be saved. If it is empty or null, the command will send its output to the console.</param>
        ''' <param name="p">The parameters of this SqlExec execution that do not include the input, the output or the target database server.</param>
        Friend Shared Sub MakeCommands(ByVal input As String, ByVal output As String, ByVal p As CommandLineParameters)
            ' When the table option names an existing .sql file, the file's text replaces the
            ' option, so the target can be SQL code kept in a file; PrepareDatabaseTarget then
            ' treats that text as a query object instead of a table name.
            If (String.IsNullOrEmpty(p.Table) = False AndAlso String.Equals(IO.Path.GetExtension(p.Table), ".SQL", StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(p.Table)) Then
                p.Table = If(p.InputEncoding Is Nothing, IO.File.ReadAllText(p.Table), IO.File.ReadAllText(p.Table, p.InputEncoding))
            End If
            Dim connectionName As String = Nothing
            Dim query As String = Nothing
            ' A "://" after the first character marks a URL, which is left for the tasks to
            ' download; only local inputs are classified here.
            If (String.IsNullOrEmpty(input) = False AndAlso input.IndexOf("://") <= 0) Then
                If (IO.File.Exists(input)) Then
                    ' An existing .sql file becomes its own text; any other existing file is data,
                    ' and its name without extension becomes the table when none was given, e.g.
                    ' orders.csv gives table orders.
                    If (String.Equals(IO.Path.GetExtension(input), ".SQL", StringComparison.OrdinalIgnoreCase)) Then
                        input = If(p.InputEncoding Is Nothing, IO.File.ReadAllText(input), IO.File.ReadAllText(input, p.InputEncoding))
                    ElseIf (String.IsNullOrEmpty(p.Table)) Then
                        p.Table = IO.Path.GetFileNameWithoutExtension(input)
                    End If
                ElseIf (input.IndexOf("::", StringComparison.Ordinal) > 0) Then
                    ' Input such as name::query splits at the first double colon: the left part is
                    ' the connection name and the right part is a query or a file holding one.
                    Dim i As Integer = input.IndexOf("::", StringComparison.Ordinal)
                    connectionName = input.Substring(0, i)
                    query = SqlExec.GetQueryOrFileContents(input.Substring(i + 2), p.InputEncoding)
                ElseIf (String.IsNullOrEmpty(p.Table)) Then
                    ' Any other input, when no table was given, is taken as a query for the
                    ' default connection.
                    connectionName = p.ConnectionName
                    query = input
                End If
            End If
            ' Without a table, the target comes from the object named in the query, or in the raw
            ' input when no query was split out; ConfigureConnectionAndObject throws if this still
            ' leaves it empty.
            If (String.IsNullOrEmpty(p.Table)) Then
                If (String.IsNullOrEmpty(query) = False) Then
                    p.Table = Data.SqlHelper.SqlParser.GetQueryObjectFromCommandText(query)
                ElseIf (String.IsNullOrEmpty(input) = False) Then
                    p.Table = Data.SqlHelper.SqlParser.GetQueryObjectFromCommandText(input)
                End If
            End If
            ' Loads the connection and target metadata once, before any task, into the shared
            ' CmdTask state that every task's builder reads.
            ConfigureConnectionAndObject(p)
            ' The callback runs once per task, and returning False ends that task without the ok
            ' echo. connectionName and query are captured by the lambda, so a value set during one
            ' task stays for the tasks after it.
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p, Function(t As CmdTask)
                                                                         ' Input starting with the uppercase word SELECT (the
                                                                         ' comparison is case sensitive) that is not an
                                                                         ' existing file and has no URL is run as a query
                                                                         ' against the default connection.
                                                                         If (String.IsNullOrEmpty(connectionName) AndAlso String.IsNullOrEmpty(t.Url) AndAlso String.IsNullOrEmpty(input) = False AndAlso input.StartsWith("SELECT", StringComparison.Ordinal) AndAlso String.IsNullOrEmpty(t.InputFileName) = False AndAlso IO.File.Exists(t.InputFileName) = False) Then
                                                                             connectionName = p.ConnectionName
                                                                             query = input
                                                                         End If
                                                                         ' A connection means the rows come from a database
                                                                         ' reader; otherwise they are parsed from the task's
                                                                         ' file, URL or console input.
                                                                         If (String.IsNullOrEmpty(connectionName) = False) Then
                                                                             If (UpdateTaskCommandValues(t) = False) Then Return False
                                                                             If (MakeForReader(t, connectionName, query) = False) Then Return False
                                                                         ElseIf (MakeForArray(t) = False) Then
                                                                             Return False
                                                                         End If
                                                                         If (p.EchoUrl = False) Then
                                                                             ' Each successful task echoes ok unless URL echoing
                                                                             ' is on.
                                                                             CmdEcho.Echo(t, "ok")
                                                                         End If
                                                                         Return True
                                                                     End Function)
        End Sub

        ''' <summary>Filters, formatters and builders using <see cref="CommandLineParameters.Table"/>.</summary>
        ''' <param name="p">The parameters of this SqlExec execution that do not include the input, the output or the target database server.</param>
        Private Shared Sub ConfigureConnectionAndObject(ByVal p As CommandLineParameters)
            ' The table is required at this point; an empty value stops the run before any
            ' connection is opened.
            If (String.IsNullOrEmpty(p.Table)) Then Throw New ArgumentNullException(My.Resources.TableRequired)
            SqlExec.ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            p.Connection = New DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
            Dim objectName As String = p.Table
            ' This sets a shared server flag for the whole process, so it stays on for any later
            ' MySQL work in the same run.
            If (p.Commands = MakeOperations.Knex) Then DbServerMySQL.UseUUID = True
            PrepareDatabaseTarget(p.Connection, objectName, p.KeyFields, CmdTask.ObjectInfo, CmdTask.Fields, CmdTask.Parameters)
            UpdateParserFields(p.ParserParameters, CmdTask.Fields, CmdTask.Parameters)
        End Sub

        ''' <summary>Loads the fields and clears the keys if there are key fields.</summary>
        ''' <param name="connection">A valid database connection.</param>
        ''' <param name="queryObject">A fully qualified table, view, or procedure name.</param>
        ''' <param name="keyFields">An optional set of field names that will be used as keys, instead of those defined in the database.</param>
        ''' <param name="objectInfo">The object to store the database table type.</param>
        ''' <param name="fields">A list to store the field names, types and keys.</param>
        ''' <param name="parameters">A list to store the procedure parameter names and types.</param>
        Friend Shared Sub PrepareDatabaseTarget(ByVal connection As DbObjectConnection, ByVal queryObject As String, ByVal keyFields As ISet(Of String), ByVal objectInfo As DbObjectInfo, ByVal fields As IList(Of DbFieldInfo), ByVal parameters As IList(Of DbParameterInfo))
            ' Text recognised as SQL code is kept as the query object and no metadata is loaded,
            ' so fields and parameters stay as they were.
            If (SqlParser.IsSqlCode(queryObject)) Then
                objectInfo.SetQueryObject(Nothing, Nothing, queryObject)
                Return
            End If
            Dim objectSchema As String = Nothing
            Dim objectName As String = Nothing
            NameParser.ParseQueryObject(queryObject, objectSchema, objectName)
            ' Loading fills objectInfo, fields and parameters; a failed load turns the last
            ' database status message into the exception text.
            If (DatabaseLoader.LoadObject(connection, objectSchema, objectName, objectInfo, fields, parameters) = False) Then
                Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            End If
            ' No type name means the object was not found; a CSV source has no catalogue of
            ' objects, so there it is assumed to be a table.
            If (objectInfo.ObjectType.TypeName Is Nothing) Then
                If (connection.Provider.Server.ServerType = DbServerType.CSV) Then
                    objectInfo.ObjectType.TypeName = "TABLE"
                Else
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.DatabaseObjectNotExists, queryObject))
                End If
            ElseIf (objectInfo.ObjectType.IsTableOrView) Then
                ' Given key fields replace the database keys. The loop runs backwards so RemoveAt
                ' does not shift indexes still to be visited. For example, keys {Code} with fields
                ' Id (identity), Code and Name leave Code as the only key, drop Id and mark Name
                ' as non-key.
                If (keyFields IsNot Nothing) Then
                    For i As Integer = fields.Count - 1 To 0 Step -1
                        Dim fieldInfo As DbFieldInfo = fields(i)
                        If (keyFields.Contains(fieldInfo.Name)) Then
                            fieldInfo.IsPrimaryKey = True
                        ElseIf (fieldInfo.IsIdentity) Then
                            '' Do not update identity fields
                            fields.RemoveAt(i)
                        Else
                            fieldInfo.IsPrimaryKey = False
                        End If
                    Next
                End If
            ElseIf (objectInfo.ObjectType.IsRoutine = False) Then
                ' Any object type other than a table, view or routine is rejected.
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.UnsupportedDatabaseObject, objectInfo.ObjectType))
            End If
        End Sub

        ''' <summary>Updates the provided parser parameters dictionary to know the names and data types of the fields and parameters.</summary>
        ''' <param name="parserParameters">The parser parameters to update.</param>
        ''' <param name="fields">The fields that will be updated or inserted.</param>
        ''' <param name="parameters">The command parameters.</param>
        Friend Shared Sub UpdateParserFields(ByVal parserParameters As IDictionary(Of String, Object), ByVal fields As IList(Of DbFieldInfo), ByVal parameters As IList(Of DbParameterInfo))
            ' The sets tell the parsers which columns hold text and which hold numbers; fields
            ' with any other Excel type, such as dates, go in neither set.
            Dim stringFields As HashSet(Of String) = New HashSet(Of String)()
            Dim numberFields As HashSet(Of String) = New HashSet(Of String)()
            For Each field As DbFieldInfo In fields
                Select Case field.ExcelDataType
                    Case DbExcelType.Integer, DbExcelType.Double
                        numberFields.Add(field.Name)
                    Case DbExcelType.String
                        stringFields.Add(field.Name)
                End Select
            Next
            ' Parameter names go into the same two sets as field names.
            For Each parameter As DbParameterInfo In parameters
                Select Case parameter.ExcelDataType
                    Case DbExcelType.Integer, DbExcelType.Double
                        numberFields.Add(parameter.Name)
                    Case DbExcelType.String
                        stringFields.Add(parameter.Name)
                End Select
            Next
            ' Both keys are overwritten on each call, so only the latest field and parameter lists
            ' count.
            parserParameters("StringFieldSet") = stringFields
            parserParameters("NumberFieldSet") = numberFields
        End Sub

        ''' <summary>
        ''' <para>Reads the input data and sets the column values for inserting this row in the current task, 
        ''' so the code snippets <c>$[column]</c> can be replaced by the current row values.</para>
        ''' </summary>
        ''' <param name="t">The command task where the parser parameters will be set.</param>
        Private Shared Function GetData(ByVal t As CmdTask) As Boolean
            ' An input file name that looks like a URL is moved to the URL so the download branch
            ' handles it.
            If (String.IsNullOrEmpty(t.Url) AndAlso HttpParser.StartsAsUrl(t.InputFileName)) Then
                t.Url = t.InputFileName
                t.InputFileName = Nothing
            End If
            ' A download fills Data and Content in the download parameters; any status other than
            ' 200 becomes the process exit code and ends the task.
            If (String.IsNullOrEmpty(t.Url) = False) Then
                Dim dp As DownloadParameters = t.DownloadParameters
                dp.Url = New Uri(t.Url)
                dp.PostData = t.PostData
                dp.ReturnResult = DownloadResult.Data
                WebDataClient.GetWebData(dp, t.ParserParameters)
                If (dp.StatusCode <> 200) Then
                    Environment.ExitCode = dp.StatusCode
                    Console.WriteLine("{0} {1}", dp.StatusCode, dp.Message)
                    Return False
                End If
                t.Data = dp.Data
                t.Contents = dp.Content
            Else
                ' Local or console text is parsed into t.Data using the parser parameters, which
                ' include the string and number field sets from UpdateParserFields.
                t.Contents = t.GetContents()
                InputConverter.GetTextData(t.Contents, t.ParserParameters, t.Data)
            End If
            ' Missing data or missing required columns end the task without output; otherwise
            ' header names are mapped back through the select aliases.
            If (t.Data Is Nothing) Then
                Return False
            ElseIf (t.OutputParameters.CheckRequiredColumns(t.Data) = False) Then
                Return False
            Else
                ReplaceDataHeaders(t)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Renames headers that match a select alias to the column name that alias stands for. The
        ''' data array holds one column per index of its first dimension, with the header at second
        ''' index 0, so only the cells (i, 0) are checked. Nothing happens when there is no select
        ''' parser or it has no aliases.
        ''' </summary>
        Friend Shared Sub ReplaceDataHeaders(ByVal t As CmdTask)
            If (t.SelectParser Is Nothing OrElse t.SelectParser.Aliases.Count = 0) Then Return
            Dim aliases As IDictionary(Of String, String) = t.SelectParser.GetNameAliases()
            Dim actualName As String = Nothing
            For i As Integer = 0 To t.Data.GetLength(0) - 1
                Dim dn As String = CType(t.Data(i, 0), String)
                If (String.IsNullOrEmpty(dn) = False AndAlso aliases.TryGetValue(dn, actualName)) Then
                    t.Data(i, 0) = actualName
                End If
            Next
        End Sub

        ''' <summary>
        ''' Wraps the task data in CsvData, which later supplies the column map and the array handed
        ''' to the builder, and applies the optional format file; a mismatch throws, reporting the
        ''' size of the data's first dimension and the format file's field count.
        ''' </summary>
        Private Shared Function GetCsvData(ByVal t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            Dim data As CsvData = New CsvData(t.Data)
            t.CsvData = data
            If (data.ApplyFormatFile(p.FormatFile, t.InputEncoding) = False) Then
                Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, My.Resources.BadFormatFile, "CSV", data.Data.GetLength(0), p.FormatFile, data.FieldNames.Count))
            End If
            Return True
        End Function

        ''' <summary>Uses the input data array of the <see cref="CmdTask"/> to build the commands.</summary>
        ''' <param name="t">The <see cref="CmdTask"/> that will provide the required information to build the commands.</param>
        Private Shared Function MakeForArray(ByVal t As CmdTask) As Boolean
            ' Order matters: UpdateTaskCommandValues runs after GetData because FileText## values
            ' are replaced by t.Contents, which GetData has just set.
            If GetData(t) = False OrElse GetCsvData(t) = False OrElse UpdateTaskCommandValues(t) = False Then Return False
            ' Knex output is written straight from the array and needs no query builder.
            If (t.CommandLineParameters.Commands = MakeOperations.Knex) Then
                MakeKnex(t.CsvData.Data, t)
            Else
                Try
                    If (GetBuilder(t, t.CsvData.FieldColumns) = False) Then Return False
                    ' The array here holds columns in its first dimension and rows in its second,
                    ' the reverse of the one-row buffers built in the reader path, so the builder
                    ' is told to read it inverted.
                    t.QueryBuilder.InverseArray = True
                    If (ConfigureBuilder(t) = False) Then Return False
                    If GenerateCode(t) = False Then Return False
                    If (FinishMake(t) = False) Then Return False
                Finally
                    ' The Finally block disposes the builder on every exit from the Try, including
                    ' early returns and exceptions.
                    t.QueryBuilder?.Dispose()
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Collects constant values for the builder's command values: string literals from the
        ''' select list first, then the Set and Add options, then the FileText## marker replaced by
        ''' the input text.
        ''' </summary>
        Private Shared Function UpdateTaskCommandValues(ByVal t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            Dim s As String
            If (t.SelectParser IsNot Nothing) Then
                Dim selectParser As SelectParser = t.SelectParser
                For i As Integer = 0 To selectParser.Aliases.Count - 1
                    Dim definition As String = selectParser.Columns(i)
                    ' A column defined as a quoted literal with an alias, such as 'EUR' AS
                    ' Currency, stores EUR under Currency unless that name already has a value.
                    ' The loop bound is the alias count, and Columns is read at the same index.
                    If (String.IsNullOrEmpty(definition) = False AndAlso definition.EndsWith("'", StringComparison.Ordinal) AndAlso definition.StartsWith("'", StringComparison.Ordinal) AndAlso String.IsNullOrEmpty(selectParser.Aliases(i)) = False AndAlso t.CommandValues.ContainsKey(selectParser.Aliases(i)) = False) Then
                        '' Save the command as a value
                        t.CommandValues(selectParser.Aliases(i)) = definition.Substring(1, definition.Length - 2)
                    End If
                Next
            End If
            ' Set and Add are expanded with the current command values before they are added; the
            ' last argument of AddCommandValues is True for Set and False for Add.
            s = SaveFileText(TextParser.BuildQuery(p.Set, t.CommandValues, True))
            CommandLineFunctions.AddCommandValues(t.CommandValues, s, t.InputFileName, t.InputEncoding, True)
            s = SaveFileText(TextParser.BuildQuery(p.Add, t.CommandValues, True))
            CommandLineFunctions.AddCommandValues(t.CommandValues, s, t.InputFileName, t.InputEncoding, False)
            ' Replacements are gathered first and applied afterwards, because assigning to a
            ' dictionary while enumerating it throws.
            Dim textFunctions As New Dictionary(Of String, Object)()
            For Each keyValue In t.CommandValues
                If (TypeOf keyValue.Value Is String AndAlso String.Equals(CType(keyValue.Value, String), "FileText##", StringComparison.OrdinalIgnoreCase)) Then
                    textFunctions(keyValue.Key) = t.Contents
                End If
            Next
            For Each keyValue In textFunctions
                t.CommandValues(keyValue.Key) = keyValue.Value
            Next
            Return True
        End Function

        ''' <summary>
        ''' Rewrites the first FileText() call as the marker FileText##. For x=FileText(), start is
        ''' 2: inserting at 10 gives x=FileText##(), and removing two characters at 12 drops the
        ''' parentheses, leaving x=FileText##. Later occurrences stay unchanged, and null or empty
        ''' text is returned as given.
        ''' </summary>
        Private Shared Function SaveFileText(ByVal s As String) As String
            If (String.IsNullOrEmpty(s)) Then Return s
            Dim start As Integer = s.IndexOf("FileText()", StringComparison.OrdinalIgnoreCase)
            If (start < 0) Then Return s
            Return s.Insert(start + 8, "##").Remove(start + 10, 2)
        End Function

        Private Shared Function GenerateCode(ByVal t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            ' A requested limit that differs from the effective output limit prints a warning, and
            ' the effective limit is used.
            If (p.Limit <> p.OutputParameters.Limit) Then Console.WriteLine(My.Resources.UnregisteredEditionSqlWarning)
            GenerateCode(t.QueryBuilder, p.Commands, t.CsvData.Data, p.OutputParameters.Limit, p.Provider.Server)
            Return True
        End Function

        Friend Shared Sub GenerateCode(ByVal queryBuilder As IDbQueryBuilderTable, ByVal operation As MakeOperations, ByVal data As Object(,), ByVal limit As Integer, ByVal server As DbServer)
            ' Rows run along the second dimension, with index 0 holding headers, so rowCount
            ' counts the header. With limit 5 and 10 entries, rowCount becomes 6 and rows 1 to 5
            ' are built; a limit of 0 or less means no limit.
            Dim rowCount As Integer = data.GetLength(1)
            If (limit > 0 AndAlso rowCount > limit) Then rowCount = limit + 1
            ' Merge and Knex both use InsertQuery; for Merge, GetBuilder created the builder with
            ' its merge flag set.
            Select Case operation
                Case MakeOperations.Update
                    For r As Integer = 1 To rowCount - 1
                        queryBuilder.UpdateQuery(data, r, r)
                    Next
                Case MakeOperations.Delete
                    For r As Integer = 1 To rowCount - 1
                        queryBuilder.DeleteQuery(data, r, r)
                    Next
                Case Else
                    For r As Integer = 1 To rowCount - 1
                        queryBuilder.InsertQuery(data, r, r)
                    Next
            End Select
            Select Case operation
                Case MakeOperations.Update, MakeOperations.Delete, MakeOperations.Insert
                    ' When at least one statement was built, identity insert is closed for
                    ' builders derived from DbQueryBuilderTableBase, and a total directive is
                    ' added if the server has a format. In that format the word total is replaced
                    ' by {1}, the lowercase operation name, and {0} receives the builder's
                    ' TotalCount.
                    If (queryBuilder.TotalCount > 0) Then
                        Dim tb As DbQueryBuilderTableBase = TryCast(queryBuilder, DbQueryBuilderTableBase)
                        tb?.CloseIdentityInsert()
                        If (String.IsNullOrEmpty(server.PrintTotalFormat) = False) Then queryBuilder.AppendDirective(String.Format(CultureInfo.InvariantCulture, server.PrintTotalFormat.Replace("total", "{1}"), queryBuilder.TotalCount, operation.ToString().ToLowerInvariant()))
                    End If
                Case MakeOperations.Merge
                Case Else
                    '' Not required
            End Select
            ' Close runs for every operation, after any trailing directive, so the output is
            ' complete before FinishMake.
            queryBuilder.Close()
        End Sub

        ''' <summary>Make the insert, update, delete or merge DbCommand and collection of DbParameter objects read from the <see cref="DbDataReader"/>.</summary>
        ''' <param name="t">The current make task.</param>
        ''' <param name="connectionName">The database connection name or connection string used to retrieve the data.</param>
        ''' <param name="query">The query to retrieve the data.</param>
        ''' <returns>True if the command buld process succeeded, or false if it failed.</returns>
        Private Shared Function MakeForReader(ByVal t As CmdTask, ByVal connectionName As String, ByVal query As String) As Boolean
            If String.IsNullOrEmpty(connectionName) Then Throw New ArgumentNullException(NameOf(connectionName))
            If (String.IsNullOrEmpty(query)) Then Throw New ArgumentNullException(NameOf(query))
            Dim p As DbProvider = Nothing
            Dim connectionString As String = Nothing
            SqlExec.ParseConnectionString(connectionName, p, connectionString, True)
            ' A connection other than the task's default is refused with exit code 3, unless the
            ' registration setting matches the enterprise code or the server is one of two fixed
            ' sample hosts.
            If (t.CommandLineParameters.ConnectionName <> connectionName AndAlso RegisterProduct.RegFunctions.Configuration.RegisteredProduct <> RegisterProduct.RegFunctions.Configuration.EnterpriseCode AndAlso Not String.Equals(DbConnectionStrings.Server(connectionString), "sampledb.example", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(DbConnectionStrings.Server(connectionString), "samplesql.example", StringComparison.OrdinalIgnoreCase)) Then
                Console.WriteLine(My.Resources.EnterpriseEditionRequired)
                Environment.ExitCode = 3
                Return False
            End If
            ' Text with no space, parenthesis or brace is taken as an object name rather than a
            ' query; for a CSV source it becomes SELECT * FROM the canonical name.
            If (query.IndexOfAny(New Char() {" "c, "("c, "{"c}) < 0) Then
                If (p.ServerType = DbServerType.CSV) Then
                    query = "SELECT * FROM " & p.Server.GetCanonicObject(query)
                Else
                    Dim objectSchema As String = Nothing
                    Dim objectName As String = Nothing
                    NameParser.ParseQueryObject(query, objectSchema, objectName)
                    Dim objectInfo As DbObjectInfo = CmdTask.ObjectInfo
                    Dim infoFields As List(Of DbFieldInfo) = CmdTask.Fields
                    Dim infoParameters As List(Of DbParameterInfo) = CmdTask.Parameters
                    ' When the object is the one already loaded for the default connection and no
                    ' key fields were given, the shared metadata is reused and the second load is
                    ' skipped by jumping to PreRead; names are compared without regard to case.
                    If (t.CommandLineParameters.ConnectionName = connectionName AndAlso
                            t.CommandLineParameters.KeyFields Is Nothing) Then
                        If (String.Equals(objectInfo?.ObjectSchema, objectSchema, StringComparison.OrdinalIgnoreCase) AndAlso
                                String.Equals(objectInfo?.ObjectName, objectName, StringComparison.OrdinalIgnoreCase)) Then
                            query = SqlExec.BuildCommandText(p, objectInfo, infoFields, infoParameters, t.CommandValues)
                            GoTo PreRead
                        End If
                    End If
                    ' Otherwise the command text is built from metadata loaded for this connection
                    ' into a local list.
                    Dim metaData As List(Of DbFieldInfo) = New List(Of DbFieldInfo)()
                    query = SqlExec.BuildCommandText(p, connectionString, objectSchema, objectName, t.CommandValues, metaData)
                End If
            Else
                ' Full query text has its code snippets expanded with the task's command values
                ' for this server.
                query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(p.Server, query, t.CommandValues)
            End If
PreRead:
            ' The input provider is recorded so ConvertDataReaderToCommands can wrap readers for
            ' its provider type.
            t.InputProvider = p
            Dim context As Object = t
            ' The task is passed as the context and recovered by a cast in the callback; a failed
            ' execution prints the last message and sets exit code 4.
            If Not DbSqlConnect.ExecuteReader(Of Object)(p, connectionString, query, AddressOf ConvertDataReaderToCommands(Of Object), context) Then
                Console.WriteLine(My.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
                Environment.ExitCode = 4
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Callback that turns each result set of the reader into statements. Knex takes the whole
        ''' reader at once. Every other operation gets a fresh builder per result set, and the row
        ''' counter and limit restart for each set. A failure in GetBuilder, ConfigureBuilder or
        ''' FinishMake stops the remaining sets.
        ''' </summary>
        Private Shared Sub ConvertDataReaderToCommands(Of T1)(ByVal reader As DbDataReader, ByRef context As T1)
            If reader Is Nothing Then Return
            Dim t As CmdTask = CType(CType(context, Object), CmdTask)
            Select Case t.CommandLineParameters.Commands
                Case MakeOperations.Knex
                    MakeKnex(reader, t)
                    Return
                Case Else
                    '' Continue
            End Select
            Dim limit As Integer = t.CommandLineParameters.OutputParameters.Limit
            Do
                ' The wrapper and the case-insensitive column map are rebuilt per result set
                ' because each set may have different columns.
                Dim drw As DbDataReaderWrapper = New DbDataReaderWrapper(reader, t.InputProvider.ProviderType)
                Dim fieldColumns As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.FieldCount - 1
                    fieldColumns(reader.GetName(i)) = i
                Next
                If Not GetBuilder(t, fieldColumns) OrElse Not ConfigureBuilder(t) Then Exit Do
                Try
                    Dim rowNumber As Integer = 0
                    ' Each record gets a one-row buffer whose row index is rowNumber, as a data row
                    ' has in the array path, so rownum columns count the rows. DBNull is stored as
                    ' Nothing.
                    Dim vals As Object(,)
                    Dim currentValues(reader.FieldCount - 1) As Object
                    Do While (reader.Read())
                        drw.GetValues(currentValues)
                        rowNumber += 1
                        ' The buffer's row dimension starts at rowNumber, so the builder is called
                        ' with the same row index that row would have in an array.
                        vals = CType(Array.CreateInstance(GetType(Object), {1, reader.FieldCount}, {rowNumber, 0}), Object(,))
                        For c As Integer = 0 To reader.FieldCount - 1
                            vals(rowNumber, c) = If(IsDBNull(currentValues(c)), Nothing, currentValues(c))
                        Next
                        Select Case t.CommandLineParameters.Commands
                            Case Make.MakeOperations.Update
                                t.QueryBuilder.UpdateQuery(vals, rowNumber, rowNumber)
                            Case Make.MakeOperations.Delete
                                t.QueryBuilder.DeleteQuery(vals, rowNumber, rowNumber)
                            Case Else
                                t.QueryBuilder.InsertQuery(vals, rowNumber, rowNumber)
                        End Select
                        ' With limit 3 the fourth row is never read; the limit counts rows of the
                        ' current result set only.
                        If (limit > 0 AndAlso rowNumber >= limit) Then Exit Do
                    Loop
                    ' Close comes before FinishMake so the query text or file is complete when it
                    ' is written or executed.
                    t.QueryBuilder.Close()
                    If Not FinishMake(t) Then Exit Do
                Finally
                    t.QueryBuilder?.Dispose()
                End Try
            Loop While (reader.NextResult())
        End Sub

        ''' <summary>
        ''' Applies the quote options to the connection's server formats, which the builder uses for
        ''' object and column names. Nothing leaves a format unchanged, an empty value removes
        ''' quoting, a bracket on either side gives [name], and any other value is placed on both
        ''' sides, e.g. ' gives 'name'. The change is made on the shared server object, so it lasts
        ''' for the rest of the run.
        ''' </summary>
        Private Shared Sub SetSqlQuotes(ByVal p As CommandLineParameters)
            Dim server As DbServer = p.Connection.Provider.Server
            If (p.ObjectNameQuote IsNot Nothing) Then
                Select Case p.ObjectNameQuote
                    Case ""
                        server.ObjectNameFormat = "{0}"
                    Case "["c, "]"c
                        server.ObjectNameFormat = "[{0}]"
                    Case Chr(34)
                        server.ObjectNameFormat = Chr(34) & "{0}" & Chr(34)
                    Case "`"c
                        server.ObjectNameFormat = "`{0}`"
                    Case Else
                        server.ObjectNameFormat = p.ObjectNameQuote & "{0}" & p.ObjectNameQuote
                End Select
            End If
            If (p.ColumnNameQuote IsNot Nothing) Then
                Select Case p.ColumnNameQuote
                    Case ""
                        server.ColumnNameFormat = "{0}"
                    Case "["c, "]"c
                        server.ColumnNameFormat = "[{0}]"
                    Case Chr(34)
                        server.ColumnNameFormat = Chr(34) & "{0}" & Chr(34)
                    Case "`"c
                        server.ColumnNameFormat = "`{0}`"
                    Case Else
                        server.ColumnNameFormat = p.ColumnNameQuote & "{0}" & p.ColumnNameQuote
                End Select
            End If
            ' Clearing the format stops GenerateCode from adding the total directive.
            If (p.PrintTotals = False) Then server.PrintTotalFormat = Nothing
        End Sub

        ''' <summary>
        ''' Quotes are set first because the builder reads the server's formats. The merge flag is
        ''' on only for Merge, and the column map tells the builder where each field sits in the
        ''' data. A null builder makes the task fail.
        ''' </summary>
        Private Shared Function GetBuilder(ByVal t As CmdTask, ByVal fieldColumns As IDictionary(Of String, Integer)) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            SetSqlQuotes(p)
            t.QueryBuilder = DbQueryBuilder.GetQueryBuilder(p.Connection.Provider, CmdTask.ObjectInfo, CmdTask.Fields, CmdTask.Parameters, t.CommandValues, fieldColumns, p.Commands = MakeOperations.Merge, True, p.InsertIdentity, p.InsertNulls, p.GroupSize, Nothing)
            Return t.QueryBuilder IsNot Nothing
        End Function

        ''' <summary>Sets the command options and the destination file for the current <see cref="IDbQueryBuilderTable"/> object.</summary>
        ''' <param name="t">The task that currently is using <see cref="IDbQueryBuilderTable"/> .</param>
        Friend Shared Function ConfigureBuilder(ByVal t As CmdTask) As Boolean
            Dim queryBuilder As IDbQueryBuilderTable = t.QueryBuilder
            If (queryBuilder Is Nothing) Then Return False
            ' In import mode the builder collects commands for FinishMake to execute instead of
            ' writing them to a file.
            Dim isImport As Boolean = t.CommandLineParameters.Mode = CommandLineParameters.Modes.Import
            If (isImport) Then queryBuilder.BuildCommands = True
            If (String.IsNullOrEmpty(t.OutputFileName) = False) Then
                ' Without append, an existing output file is deleted first so earlier content is
                ' not kept; this happens in import mode too, although the builder then gets no
                ' file name.
                If (t.OutputParameters.Append = False AndAlso File.Exists(t.OutputFileName)) Then File.Delete(t.OutputFileName)
                If (isImport = False) Then
                    queryBuilder.FileName = t.OutputFileName
                    ' A missing output encoding falls back to the console's encoding.
                    queryBuilder.Encoding = If(t.OutputEncoding, Console.OutputEncoding)
                End If
            End If
            Return True
        End Function

        ''' <summary>Writes the insert or update queries read from the collected data.</summary>
        ''' <param name="t">The command task that collected the data.</param>
        Friend Shared Function FinishMake(ByVal t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            ' Import executes the collected commands on the target connection and echoes warnings
            ' unless they are suppressed; any status other than Ok sets exit code 4.
            If (p.Mode = CommandLineParameters.Modes.Import) Then
                Dim onWarning As EventHandler(Of DbInfoMessageEventArgs) = Nothing
                If (t.CommandLineParameters.NoWarnings = False) Then onWarning = AddressOf DbSqlConnect.WriteMessageToConsole
                DbSqlConnect.ExecuteCommands(p.Connection.Provider, p.Connection.ConnectionString, t.QueryBuilder.Commands, onWarning, Nothing)
                If (DbLastExecuteStatus.LastStatus <> DbExecuteStatus.Ok) Then
                    Environment.ExitCode = 4
                    Return False
                End If
            ElseIf (String.IsNullOrEmpty(t.OutputFileName) = False) Then
                ' ConfigureBuilder gave the builder this file name, so here only the builder's
                ' file name is cleared.
                t.QueryBuilder.FileName = Nothing
            Else
                ' Without an output file, the builder's accumulated query text is passed to
                ' CommandLine.WriteAllText with the empty name.
                CommandLine.WriteAllText(t.OutputFileName, t.QueryBuilder.Query(), t.OutputEncoding)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Writes a SELECT of every column of one object. An empty name is read from the console,
        ''' and a blank line sets exit code 2 and writes nothing; an object with no fields is
        ''' reported as not found.
        ''' </summary>
        Friend Shared Sub MakeTableSelect(ByVal queryObject As String, ByVal output As String, ByVal p As CommandLineParameters)
            If (String.IsNullOrEmpty(queryObject)) Then
                queryObject = Console.ReadLine()
                If (String.IsNullOrWhiteSpace(queryObject)) Then
                    Environment.ExitCode = 2
                    Return
                End If
            End If
            queryObject = queryObject.Trim()

            SqlExec.ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            p.Connection = New DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
            Dim objectInfo As DbObjectInfo = New DbObjectInfo()
            Dim metaData As List(Of DbFieldInfo) = New List(Of DbFieldInfo)()
            Dim metaParameters As List(Of DbParameterInfo) = New List(Of DbParameterInfo)()
            Dim objectSchema As String = Nothing
            Dim objectName As String = Nothing
            NameParser.ParseQueryObject(queryObject, objectSchema, objectName)
            If (DatabaseLoader.LoadObject(p.Connection, objectSchema, objectName, objectInfo, metaData, metaParameters) = False) Then
                Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            ElseIf (metaData.Count = 0) Then
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.TableNotFound, queryObject))
            End If
            ' Uses the schema and name from the loaded object info rather than the input text, so
            ' the command carries the names the database reports.
            Dim command As String = Data.QueryBuilders.DbQueryBuilderCommandSelect.SelectQuery(p.Provider, objectInfo.ObjectSchema, objectInfo.ObjectName, metaData, Nothing, "*", False, -1)
            ' The formatted command is trimmed and ends with exactly one newline.
            command = SqlParser.FormatCommandText(command).Trim() & Environment.NewLine
            CommandLine.WriteAllText(output, command, p.OutputEncoding)
        End Sub

        ''' <summary>
        ''' Reads the entire reader into an array with adaptive reader functions for the target
        ''' provider, then writes it through the array overload.
        ''' </summary>
        Friend Shared Sub MakeKnex(ByVal reader As DbDataReader, ByVal t As CmdTask)
            Dim dc As DataContainer = New DataContainer()
            dc.DataReaderFunctions = New DbDataReaderAdaptiveFunctions()
            dc.Provider = t.CommandLineParameters.Connection.Provider
            DbDataReaderToArray.ReadToArray(reader, dc)
            MakeKnex(dc.Arr, t)
        End Sub

        ''' <summary>
        ''' Builds a name-to-index map from the header cells, which sit at the lowest second index
        ''' of each first-dimension entry, and writes Knex text using the shared object metadata. A
        ''' missing header ends the method before anything is written.
        ''' </summary>
        Friend Shared Sub MakeKnex(ByVal arr As Object(,), ByVal t As CmdTask)
            Dim columnOrder As New Dictionary(Of String, Integer)()
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim v As String = CType(arr(i, arr.GetLowerBound(1)), String)
                If (v Is Nothing) Then Return
                columnOrder(v) = i
            Next
            With t.CommandLineParameters
                dbKnex.WriteKnexText(.Connection.Provider.Server, CmdTask.ObjectInfo, CmdTask.Fields, arr, True, Nothing, True, columnOrder, .InsertIdentity, .Truncate, t.OutputFileName)
            End With
        End Sub

    End Class

End Namespace
