' Resolves a connection name or string into a provider and a cleaned connection string, and
' prepares query text. Preparation reads the query from a file, expands command values, generates
' one statement per source file, and makes OPENROWSET file paths absolute. The query is then
' executed, split into batches, or written out as text. Exec drives the main path:
' ParseConnectionString fills p.Provider and p.ConnectionString. A per-task callback then prepares
' each query, may build a command from a bare object name, and hands it to ExecuteCommand, which
' fixes CSV and Excel paths and feeds result readers to an output converter. CreateDatabase and
' GetSchema are separate entry points that share the same connection parsing, and failures are
' reported on the console with exit code 4, or exit code 2 for invalid option combinations.
Imports Galtario.Data
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.DbCore.ScriptParsers
Imports Galtario.Data.SqlHelper
Imports Galtario.Data.QueryBuilders
Imports Galtario.RegisterProduct
Imports Galtario.Helpers

Namespace Global.Galtario.gsqlcmd
Public NotInheritable Class SqlExec

    ''' <summary>
    ''' Prevents creating instances, since every member of the class is shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Connection Name "

    ''' <summary>
    ''' Builds the per-user configuration path with a Galtario/gsqlcmd subfolder; this is the second
    ''' of the three files FindConnectionString searches.
    ''' </summary>
    Friend Shared Function GetUserConfigurationFileName() As String
        Return AppConfigHelper.GetUserConfigurationFileName(IO.Path.Combine("Galtario", "gsqlcmd"))
    End Function

    ''' <summary>Find a connection string by name in the known configuration files.</summary>
    Friend Shared Function FindConnectionString(connectionName As String, _
     ByRef providerName As String, ByRef connectionString As String) As Boolean

        ' Files are searched in the order local, user, then application configuration, and the
        ' first file that defines the name wins, so a local entry overrides the same name
        ' elsewhere. A ConfigurationException prints its message and ends the search with False,
        ' without trying the remaining files.
        Try
            Dim configFileNames() As String
            configFileNames = New String() {AppConfigHelper.GetLocalConfigurationFileName(), GetUserConfigurationFileName(), AppConfigHelper.GetConfigurationFileName()}

            For Each configFileName In configFileNames
                If File.Exists(configFileName) Then
                    Dim fileMap As New Configuration.ExeConfigurationFileMap
                    fileMap.ExeConfigFilename = configFileName

                    Dim config As Configuration.Configuration
                    config = Configuration.ConfigurationManager.OpenMappedExeConfiguration( _
                     fileMap, Configuration.ConfigurationUserLevel.None)

                    Dim theSection As Configuration.ConnectionStringsSection
                    theSection = config.ConnectionStrings

                    If theSection IsNot Nothing Then
                        Dim connectionStringSettings As Configuration.ConnectionStringSettings
                        ' The collection indexer yields Nothing for an unknown name, so the loop
                        ' moves on to the next file.
                        connectionStringSettings = theSection.ConnectionStrings(connectionName)

                        If connectionStringSettings IsNot Nothing Then
                            ' Both ByRef outputs are assigned only on success; on False the
                            ' caller's values are left as they were.
                            providerName = connectionStringSettings.ProviderName
                            connectionString = connectionStringSettings.ConnectionString

                            Return True
                        End If
                    End If
                End If
            Next configFileName

        Catch ex As Configuration.ConfigurationException
            Console.WriteLine(ex.Message)
        End Try

        Return False
    End Function

#End Region

#Region " Prepare Command Line "

    ''' <param name="required">If required is true, the the parameter connectionName
    ''' must be parsed as a connection name or a known type of connection.</param>
    Friend Shared Function ParseConnectionString(ByVal connectionName As String, _
     ByRef provider As DbProvider, ByRef connectionString As String, ByVal required As Boolean) As Boolean

        ' The input is tried first as a configured name, then as a database file path or a raw
        ' connection string. On return, connectionString holds what the provider should receive,
        ' with a leading provider-type prefix removed.
        connectionString = connectionName
        If String.IsNullOrEmpty(connectionString) Then
            Throw New ArgumentException("Empty connection string")
        End If

        Dim providerName As String = Nothing
        ' connectionString is passed both as the lookup name and as the ByRef result, so on a hit
        ' it is replaced by the stored connection string.
        If FindConnectionString(connectionString, providerName, connectionString) Then
            provider = DbProviders.GetProvider(providerName, connectionString)
            Return True
        End If

        Dim isFileName As Boolean
        ' A value counts as a file name when it has no invalid path characters and either exists
        ' on disk or ends in .db or .dbf in any case; for example, sales.db qualifies even before
        ' the file exists.
        isFileName = (connectionString.IndexOfAny(IO.Path.GetInvalidPathChars) < 0 AndAlso _
         (File.Exists(connectionString) OrElse connectionString.EndsWith(".DB", StringComparison.OrdinalIgnoreCase) OrElse connectionString.EndsWith(".DBF", StringComparison.OrdinalIgnoreCase)))
        If isFileName Then connectionString = ConnectionStringBuilder.GetLocalFileConnectionString(connectionString)

        provider = DbProviders.GetProvider(connectionString)

        If provider.ServerType = DbServerType.Unknown Then
            ' With required False, an unrecognized value returns False with the unknown provider
            ' set and connectionString possibly already converted from a file name; CreateDatabase
            ' relies on this to reach its own file handling.
            If Not required Then Return False

            If isFileName Then
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.CannotFindProvider, connectionString))
            Else
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.UnknownConnection, connectionString))
            End If

        ElseIf provider.ProviderClassType = DbProviderClassType.Net Then
            ' For a .Net provider string, everything up to and including the first semicolon is
            ' dropped; for example, X;Data Source=a becomes Data Source=a.
            Dim pos As Integer = connectionString.IndexOf(";"c)
            If pos >= 0 Then
                ' Remove type from connection string.
                connectionString = connectionString.Substring(pos + 1)
            End If

        ElseIf provider.ProviderClassType = DbProviderClassType.OleDb Then
            ' Both prefixes are checked in turn against the already shortened string, so a value
            ' starting System.Data.OleDb;OLEDB; loses both.
            For Each term As String In New String() {"System.Data.OleDb;", "OLEDB;"}
                If connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) Then
                    ' Remove type from connection string.
                    connectionString = connectionString.Substring(term.Length)
                End If
            Next term

        ElseIf provider.ProviderClassType = DbProviderClassType.Odbc Then
            For Each term As String In New String() {"System.Data.Odbc;", "ODBC;"}
                If connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) Then
                    ' Remove type from connection string.
                    connectionString = connectionString.Substring(term.Length)
                End If
            Next term

        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns the raw input into final SQL: reads file contents when the input names a file, then
    ''' either generates per-file statements in from-files mode, or expands command values and
    ''' applies the SQL Server fixes. The from-files branch skips PreprocessSQL, and an empty query
    ''' is left untouched.
    ''' </summary>
    Private Shared Sub PrepareQuery( _
     ByVal server As DbServer, ByRef query As String, ByVal commandValues As IDictionary(Of String, Object), _
     ByVal p As CommandLineParameters)

        query = GetQueryOrFileContents(query, p.InputEncoding)

        If Not String.IsNullOrEmpty(query) Then
            If Not String.IsNullOrEmpty(p.FromFiles) Then
                PrepareFromFiles(server, query, commandValues, p.FromFiles, p.InputEncoding, p.OutputParameters.Limit)

            Else
                If commandValues.Count > 0 Then
                    query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(server, query, commandValues)
                End If

                PreprocessSQL(server, query)
            End If
        End If
    End Sub

    ''' <summary>Read a custom SQL query or read the query text from a file.</summary>
    Friend Shared Function GetQueryOrFileContents(ByVal query As String, ByVal inputEncoding As Text.Encoding) As String
        Try
            ' Any exception during the check or read is swallowed and the input is returned
            ' unchanged, so text that is not a readable file is kept as SQL.
            If String.IsNullOrEmpty(query) OrElse _
             (query.IndexOfAny(IO.Path.GetInvalidPathChars) < 0 AndAlso File.Exists(query)) Then
                query = CommandLine.ReadAllText(query, inputEncoding)
            End If
        Catch ex As Exception
        End Try

        Return query
    End Function

    Friend Shared Sub PrepareFromFiles( _
     ByVal server As DbServer, ByRef query As String, ByVal commandValues As IDictionary(Of String, Object), _
     ByVal fromFiles As String, ByVal inputEncoding As Text.Encoding, ByVal limit As Integer)

        If String.IsNullOrEmpty(fromFiles) Then Return

        ' The numeric values given to filename and text are expanded into the query like other
        ' command values. Their digit strings can then be located in the result and replaced
        ' separately for each file.
        commandValues("filename") = -1232567899001
        commandValues("text") = -1232567899002
        If commandValues.Count > 0 Then
            query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(server, query, commandValues)
        End If

        ' Exits the process with code 2 unless the expanded query contains the text digits and
        ' also either the file-name digits or a fromFiles value naming one existing file.
        If (query.IndexOf("-1232567899001", StringComparison.Ordinal) < 0 AndAlso Not File.Exists(fromFiles)) OrElse _
         (query.IndexOf("-1232567899002", StringComparison.Ordinal) < 0) Then
            Console.WriteLine(My.Resources.FromFilesMustContainParameters)
            Environment.Exit(2)
        End If

        query = query.TrimEnd()
        ' A terminating semicolon is enforced because one copy of the statement is emitted per
        ' file and the copies are joined into one script.
        If Not query.EndsWith(";", StringComparison.Ordinal) Then query &= ";"

        ' Limit caps how many files are processed; zero or less means no cap. Values over 5 drop
        ' to 5 unless RegFunctions.Configuration.IsPaidEdition returns True.
        If limit > 5 AndAlso Not RegFunctions.Configuration.IsPaidEdition() Then limit = 5

        Dim sbOut As New Text.StringBuilder
        Dim countRows As Integer = 0
        For Each sourceFileName As String In CmdTaskReader.GetFileList(fromFiles)
            Dim text As String = CommandLine.ReadAllText(sourceFileName, inputEncoding)

            ' The file name without extension and the whole file text are both formatted as SQL
            ' string literals for the server; for example, c:\in\a.txt supplies the name a.
            Dim fileName As String = DbSqlValueHelper.FormatSqlString(Path.GetFileNameWithoutExtension(sourceFileName), server)
            Dim contents As String = DbSqlValueHelper.FormatSqlString(text, server)
            Dim row As String = query.Replace("-1232567899001", fileName).Replace("-1232567899002", contents)
            sbOut.AppendLine(row)

            countRows += 1
            ' With limit 3 and ten matching files, the loop stops after the third row, giving a
            ' three-statement script.
            If limit > 0 AndAlso countRows >= limit Then
                Exit For
            End If
        Next sourceFileName

        query = sbOut.ToString()
    End Sub

    Friend Shared Sub PreprocessSQL(ByVal server As DbServer, ByRef query As String)
        ' Only SQL Server queries are altered; other server types pass through unchanged.
        If String.IsNullOrEmpty(query) Then Return

        ' Do other SQL processing defined be the provider.
        If server.ServerType = DbServerType.SqlServer Then
            ' For BULK file name inside OPENROWSET function.

            PreprocessOpenRowSet(query)
        End If
    End Sub

    Friend Shared Sub PreprocessOpenRowSet(ByRef query As String)
        Dim startIndex As Integer = 0
        ' Each OPENROWSET occurrence has its BULK and FORMATFILE paths rewritten. The search
        ' resumes one character after each hit, so the same keyword is not matched again.
        Do
            Dim ix As Integer = FindKeyword(query, "OPENROWSET", startIndex)
            If ix < 0 Then Exit Do

            query = PreprocessOpenRowSet(query, ix)
            startIndex = ix + 1
        Loop
    End Sub

    Friend Shared Function PreprocessOpenRowSet( _
     ByVal query As String, ByVal startIndex As Integer) As String

        ' Each value is the first single-quoted string after its keyword, counted from the
        ' OPENROWSET position. Both must be present and both must exist relative to the current
        ' directory; otherwise the query is returned unchanged.
        Dim bulkFile As String = FindQuotedValue(query, "BULK", startIndex)
        Dim formatFile As String = FindQuotedValue(query, "FORMATFILE", startIndex)

        If String.IsNullOrEmpty(bulkFile) OrElse String.IsNullOrEmpty(formatFile) Then Return query

        For Each fileName As String In New String() {bulkFile, formatFile}
            If Not File.Exists(fileName) Then Return query
        Next fileName

        ' All file names exist, so it is a relative path and must be converted
        ' to an absolute path.

        For Each fileName As String In New String() {bulkFile, formatFile}
            ' Paths already equal to their full path, ignoring case, are kept. Others are replaced
            ' wherever they appear single-quoted in the whole query, so 'data.csv' becomes the
            ' current directory joined with data.csv.
            Dim fullPath As String = Path.GetFullPath(fileName)
            If Not String.Equals(fileName, fullPath, StringComparison.OrdinalIgnoreCase) Then
                ' Cannot use IO.Path.Combine because the file name can contain rooted fragments: drive name or "\".
                query = query.Replace("'" & fileName & "'", "'" & Path.GetFullPath(fileName) & "'")
            End If
        Next fileName

        Return query
    End Function

    ''' <summary>
    ''' Matches the term only in all upper or all lower case, using an ordinal search. Upper case is
    ''' tried first, so an upper-case hit wins over an earlier lower-case one, and mixed case such
    ''' as OpenRowSet is not found.
    ''' </summary>
    Private Shared Function FindKeyword(ByVal query As String, ByVal term As String, ByVal startIndex As Integer) As Integer
        Dim ix As Integer = query.IndexOf(term.ToUpperInvariant, startIndex, StringComparison.Ordinal)
        If ix >= 0 Then Return ix

        Dim ix2 As Integer = query.IndexOf(term.ToLowerInvariant, startIndex, StringComparison.Ordinal)
        If ix2 >= 0 Then Return ix2

        Return -1
    End Function

    ''' <summary>
    ''' Returns the text between the first pair of single quotes after the keyword, or Nothing when
    ''' the keyword or either quote is missing; for BULK 'a.csv', FORMATFILE 'a.fmt' with term BULK
    ''' it returns a.csv.
    ''' </summary>
    Private Shared Function FindQuotedValue(ByVal query As String, ByVal term As String, ByVal startIndex As Integer) As String
        Dim ix As Integer = FindKeyword(query, term, startIndex)
        If ix < 0 Then Return Nothing

        ix = query.IndexOf("'"c, ix)
        If ix < 0 Then Return Nothing
        ix += 1

        Dim iy = query.IndexOf("'"c, ix)
        If iy < 0 Then Return Nothing

        Return query.Substring(ix, iy - ix)
    End Function

#End Region

#Region " Create Database "

    ''' <summary>
    ''' Splits the query into the batches the server would execute, using its batch terminator and
    ''' print command, and frames each batch with start and end comment lines. Internal commands get
    ''' distinct markers, and Nothing is returned when no commands result.
    ''' </summary>
    Private Shared Function GetParsedCommands(ByVal provider As DbProvider, ByVal query As String) As String
        Dim server As DbServer = provider.Server
        Dim coll As IList(Of DbExecuteCommand)
        coll = DbSqlConnect.PrepareCommands(server.ServerType, query, server.ScriptBatchTerminator, server.ScriptPrintCommand)

        If coll Is Nothing OrElse coll.Count = 0 Then Return Nothing

        Dim sb As New Text.StringBuilder

        For i As Integer = 0 To coll.Count - 1
            If coll(i).IsInternal Then
                sb.AppendLine("-- Internal Command Start")
                sb.AppendLine(coll(i).CommandText)
                sb.AppendLine("-- Internal Command End")
            Else
                sb.AppendLine("-- Command Start")
                sb.AppendLine(coll(i).CommandText)
                sb.AppendLine("-- Command End")
            End If
        Next i

        Return sb.ToString()
    End Function

    Friend Shared Sub CreateDatabase(ByVal p As CommandLineParameters)
        ' Does not uses provider and connection string from the args parameter.
        ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, False)

        ' An unknown provider means the value is handled as a file path, and the database type is
        ' chosen from its extension: .sdf for SQL Server Compact, .db for SQLite, and any other
        ' extension raises ArgumentException.
        If p.Provider.ServerType = DbServerType.Unknown Then
            '   Verifica se é um arquivo. Se não for, interrompe.
            If p.ConnectionName.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.UnknownConnection, p.ConnectionName))
            End If

            Select Case p.Provider.ServerType
                Case DbServerType.SqlServerCE
                    CreateSqlCeDatabase("System.Data.SqlServerCe.4.0", p.ConnectionName)
                Case DbServerType.SQLite
                    CreateSQLiteDatabase("System.Data.SQLite", p.ConnectionName)
            End Select

            ' Verifica a extensão para determinar o tipo do banco de dados.
            Select Case Path.GetExtension(p.ConnectionName).ToUpperInvariant
                Case ".SDF"
                    ' SQL Server Compact
                    CreateSqlCeDatabase("System.Data.SqlServerCe.4.0", p.ConnectionName)
                Case ".DB"
                    ' SQLite
                    CreateSQLiteDatabase("System.Data.SQLite", p.ConnectionName)
                Case Else
                    ' Arquivo de tipo desconhecido.
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.UnknownConnection, p.ConnectionName))
            End Select

        Else
            ' A recognized provider goes through the same CreateDatabase engine command that Exec
            ' accepts as input.
            ExecuteSpecialCommand(p.Provider, p.ConnectionString, "CreateDatabase")
        End If

    End Sub

    ''' <summary>
    ''' Treats a single word without spaces as an engine command, matched ignoring case. SQL Server
    ''' Compact accepts CreateDatabase, Compact, Repair, Shrink and Upgrade, while SQLite accepts
    ''' only CreateDatabase. True means a command ran, so Exec skips normal query execution; every
    ''' other input or server type returns False.
    ''' </summary>
    Private Shared Function ExecuteSpecialCommand( _
     ByVal provider As DbProvider, _
     ByVal connectionString As String, _
     ByVal query As String) As Boolean

        If String.IsNullOrEmpty(query) OrElse query.IndexOf(" "c) > 0 Then Return False      ' Special commands have no spaces.

        If provider.ServerType = DbServerType.SqlServerCE Then
            For Each commandName As String In New String() {"CreateDatabase", "Compact", "Repair", "Shrink", "Upgrade"}
                If String.Equals(query, commandName, StringComparison.OrdinalIgnoreCase) Then
                    ExecuteSqlCeEngineCommand(provider.ProviderName, _
                     connectionString, commandName)
                    Return True
                End If
            Next commandName

        ElseIf provider.ServerType = DbServerType.SQLite Then
            If String.Equals(query, "CreateDatabase", StringComparison.OrdinalIgnoreCase) Then
                CreateSQLiteDatabase(provider.ProviderName, connectionString)
                Return True
            End If

        End If

        Return False
    End Function

    Friend Shared Sub ExecuteSqlCeEngineCommand(ByVal providerName As String, _
     ByVal connectionString As String, ByVal command As String)

        Dim errorMessage As String = Nothing
        ' Failure sets exit code 4, and any returned message is printed whether or not the command
        ' succeeded.
        If Not DbSqlCeHelper.ExecuteEngineCommand(providerName, connectionString, _
         command, errorMessage) Then
            Environment.ExitCode = 4
        End If
        If Not String.IsNullOrEmpty(errorMessage) Then Console.WriteLine(errorMessage)
    End Sub

    Friend Shared Sub CreateSqlCeDatabase(ByVal providerName As String, ByVal fileName As String)
        Dim resultMessage As String = Nothing
        ' The connection string is built from the file name alone.
        Dim connectionString As String = "Data Source=" & fileName
        If Not DbSqlCeHelper.CreateDatabase(providerName, connectionString, resultMessage) Then
            Environment.ExitCode = 4
            Console.WriteLine(resultMessage)
            Return
        End If

        ' On success, a provider name with the SqlServerCe prefix shows its trailing part; for
        ' example, System.Data.SqlServerCe.4.0 prints SqlServerCe.4.0.
        If providerName.StartsWith("System.Data.SqlServerCe.", StringComparison.OrdinalIgnoreCase) Then
            Console.WriteLine("SqlServerCe.{1} database {0} has been created.", fileName, providerName.Substring("System.Data.SqlServerCe.".Length))
        Else
            Console.WriteLine("Database {0} has been created.", fileName)
        End If
    End Sub

    Friend Shared Sub CreateSQLiteDatabase(ByVal providerName As String, ByVal connectionString As String)
        Dim errorMessage As String = Nothing

        ' A value without '=' is taken as a bare file name. It is wrapped and the provider name is
        ' forced to System.Data.SQLite, so test.db becomes Data Source=test.db;Version=3;.
        If connectionString.IndexOf("="c) < 0 Then
            ' Convert the file name to a connection string.
            providerName = "System.Data.SQLite"
            connectionString = "Data Source=" & connectionString & ";Version=3;"
            ' NOTE: Version 3 is default, but unpredictable errors are raised without it defined.
        End If

        If Not DbSQLiteHelper.CreateDatabase(providerName, connectionString, errorMessage) Then
            Environment.ExitCode = 4
            Console.WriteLine(errorMessage)
        Else
            Console.WriteLine("SQLite database {0} has been created.", connectionString)
        End If
    End Sub

#End Region

#Region " Execute Commands "

    ''' <summary>
    ''' Parses the input as a select-style request against a schema collection. QueryObject names
    ''' the collection passed to GetSchema, Restrictions filter it, and any listed columns with
    ''' aliases limit and rename the converter output. Errors print their message, set exit code 4
    ''' and return False, and the connection is closed whenever it was created.
    ''' </summary>
    Private Shared Function ExecuteSchemaQuery( _
     ByVal provider As DbProvider, ByVal connectionString As String, _
     ByVal query As String, ByVal converter As IDataReaderConverter) As Boolean

        If String.IsNullOrEmpty(query) Then Return False

        Dim qp As New SelectParser(query)
        If qp.Columns.Count > 0 Then
            converter.SetOutputColumns(qp.Columns, qp.Aliases)
        End If

        Dim connection As System.Data.Common.DbConnection = Nothing
        Try
            connection = DbConnectHelper.CreateDbConnection(provider.ProviderName, connectionString, 0, DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
            connection.Open()

            ' Restrictions are passed only when there are any; the table is fed to the converter
            ' through a DataTableReader.
            Using table As DataTable = If(qp.Restrictions.Length = 0, connection.GetSchema(qp.QueryObject), connection.GetSchema(qp.QueryObject, qp.Restrictions))
                Using reader As DataTableReader = table.CreateDataReader
                    converter.ConvertDataReader(reader)
                End Using
            End Using

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Environment.ExitCode = 4
            Return False

        Finally
            If connection IsNot Nothing Then connection.Close()

        End Try

        Return True
    End Function

    ''' <summary>Get database schema information.</summary>
    Friend Shared Sub GetSchema(ByVal p As CommandLineParameters)
        ' Strict parsing, so an unknown connection throws before any query work.
        ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)

        Dim commandValues As IDictionary(Of String, Object)
        ' Command values are built from the Set option together with the input and its encoding.
        commandValues = Galtario.Data.Converters.Output.CommandLineFunctions.GetCommandValues(p.Set, p.Input, p.InputEncoding)

        Dim query As String = p.Input

        PrepareQuery(p.Provider.Server, query, commandValues, p)

        ' An existing output file is deleted first unless appending or the output is the template
        ' itself, so results do not mix with old content.
        If IO.File.Exists(p.Output) AndAlso Not p.OutputParameters.Append AndAlso _
         Not String.Equals(p.Output, p.Template) Then
            IO.File.Delete(p.Output)

        End If

        '   Executes the command.
        Dim converter As IDataReaderConverter
        converter = OutputConverter.GetConverter(Nothing, p.Output, p.OutputParameters)

        ' Nothing is written when no converter matches the output or the schema query fails.
        If converter IsNot Nothing AndAlso _
         ExecuteSchemaQuery(p.Provider, p.ConnectionString, query, converter) Then

            '   Writes the output to a file.
            Dim resultText As String = converter.Result
            OutputConverter.WriteOutputText(p.Output, p.OutputParameters, resultText)

        End If

    End Sub

#End Region

#Region " Execute Command Line "

    Friend Shared Sub Exec(ByVal p As CommandLineParameters)
        ' Rounding is turned off for all output of this command.
        p.OutputParameters.NoRound = True

        ' ToFiles output needs a target file name, so a missing output ends with exit code 2
        ' before any connection work.
        If p.OutputDataFormat = OutputDataFormat.ToFiles AndAlso String.IsNullOrEmpty(p.Output) Then
            Console.WriteLine(My.Resources.ToFilesMustContainOutputFileName)
            Environment.ExitCode = 2
            Return
        End If

        ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)

        ' Engine commands are tried only when neither Parse nor Prepare is set, and a recognized
        ' command ends Exec without running any task.
        If p.Prepare OrElse p.Parse OrElse Not ExecuteSpecialCommand(p.Provider, p.ConnectionString, p.Input) Then

            ' encrypt and trust are captured by the callback and passed ByRef to ExecuteCommand,
            ' so all tasks of this run share one pair of values.
            Dim encrypt As Boolean = False
            Dim trust As Boolean = True
            CmdTask.ExecuteTasks(p.Input, Nothing, Nothing, p.Output, p, _
             Function(t As CmdTask)
                 Dim query As String = t.GetFileNameOrContents()
                 Dim inputFileName As String = t.InputFileName

                 ' For a CSV connection and an inline SELECT, the queried file is looked up in the
                 ' connection's folder and, if it exists, becomes the input file for command
                 ' values; SELECT * FROM data.csv with folder c:\csv resolves to c:\csv\data.csv.
                 If String.IsNullOrEmpty(inputFileName) AndAlso Not String.IsNullOrEmpty(query) AndAlso _
                  query.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                     Select Case p.Provider.ServerType
                         Case DbServerType.CSV
                             Dim csvFile As String = SqlParser.GetQueryObjectFromCommandText(query)
                             If Not String.IsNullOrEmpty(csvFile) Then
                                 Dim folder As String = DbConnectionStrings.FileName(p.ConnectionString)
                                 If Not String.IsNullOrEmpty(folder) Then
                                     csvFile = Path.Combine(folder, Path.GetFileName(csvFile))
                                     If File.Exists(csvFile) Then
                                         inputFileName = csvFile
                                     End If
                                 End If
                             End If
                     End Select
                 End If

                 ' Set values are merged into the task's command values before PrepareQuery
                 ' expands them.
                 Dim setValues As String = TextParser.BuildQuery(p.Set, t.CommandValues, True)
                 Galtario.Data.Converters.Output.CommandLineFunctions.AddCommandValues(t.CommandValues, setValues, inputFileName, t.InputEncoding, True)

                 PrepareQuery(p.Provider.Server, query, t.CommandValues, p)

                 Dim fields As New List(Of DbFieldInfo)
                 ' Applies only to a single task whose prepared query is still exactly the
                 ' original input. A bare word (no spaces, parentheses, braces or line breaks)
                 ' that is not a file is treated as an object name and turned into a command, such
                 ' as dbo.Orders becoming a generated SELECT or routine call. Without framework
                 ' support it becomes SELECT * FROM the server's canonical name.
                 If p.OutputParameters.IsSingleTask AndAlso Not String.IsNullOrEmpty(query) AndAlso query = p.Input Then
                     If query.IndexOfAny(New Char() {" "c, "("c, "{"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) < 0 AndAlso Not File.Exists(query) Then
                         If p.Provider.Server.IsFrameworkSupported Then
                             query = BuildCommandText(p.Provider, p.ConnectionString, query, t.CommandValues, fields)
                         Else
                             query = "SELECT * FROM " & p.Provider.Server.GetCanonicObject(query)
                         End If
                     ElseIf p.Provider.Server.IsFrameworkSupported AndAlso query.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                         Dim queryType As String = Nothing
                         Dim queryObject As String = SqlParser.GetQueryObjectFromCommandText(query, queryType)
                         If Not String.IsNullOrEmpty(queryObject) AndAlso queryType = "VIEW" Then
                             Dim schema As String = Nothing
                             Dim name As String = Nothing
                             NameParser.ParseQueryObject(queryObject, schema, name)

                             Dim connection As New Galtario.Data.DbCore.DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
                             Dim objectInfo As New Galtario.Data.DbCore.DbObjectInfo
                             Dim parameters As New List(Of Galtario.Data.DbCore.DefaultObjects.DbParameterInfo)
                             If Not DatabaseLoader.LoadObject(connection, schema, name, objectInfo, fields, parameters) Then
                                 Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
                             End If
                         End If
                     End If
                 End If

                 ' Parse writes the batches and Prepare writes the SQL to the output instead of
                 ' executing, and Parse wins when both are set.
                 If p.Parse Then
                     CommandLine.WriteAllText(p.Output, GetParsedCommands(p.Provider, query), p.OutputEncoding)
                 ElseIf p.Prepare Then
                     CommandLine.WriteAllText(p.Output, query, p.OutputEncoding)
                 ElseIf Not ExecuteCommand(p.Provider, p.ConnectionString, query, t.OutputFileName, p, encrypt, trust, fields) Then
                     Return False
                 End If

                 Return True
             End Function)

        End If

    End Sub

    Private Shared Function ExecuteCommand( _
     ByVal provider As DbProvider, _
     ByVal connectionString As String, ByVal query As String, ByVal fileName As String, _
     ByVal p As CommandLineParameters, ByRef encrypt As Boolean, ByRef trust As Boolean, _
     ByVal fields As IList(Of DbFieldInfo)) As Boolean

        ' May rewrite the local connection string and query for CSV and Excel paths before
        ' anything runs.
        FixConnectionStringAndQuery(provider, connectionString, query, p)

        If IO.File.Exists(fileName) AndAlso Not p.OutputParameters.Append AndAlso _
         Not String.Equals(fileName, p.Template) Then
            IO.File.Delete(fileName)
        End If

        '   Create the resultText object.
        Dim converter As IDataReaderConverter
        converter = OutputConverter.GetConverter(Nothing, fileName, p.OutputParameters)
        ' With no converter for the target, the task counts as successful without executing the
        ' query.
        If converter Is Nothing Then Return True

        converter.ServerType = provider.ServerType
        If fields IsNot Nothing Then
            For Each fieldInfo As DbFieldInfo In fields
                ' Field types from a loaded object override the converter's column types by field
                ' name.
                converter.ColumnTypes(fieldInfo.Name) = fieldInfo.DataTypeProperties.DbType
            Next fieldInfo
        End If

        ' Date detection inside string columns is enabled only for SQLite.
        converter.DetectDatesInStrings = (provider.ServerType = DbServerType.SQLite)

        '   Executes the command.
        Dim processor As Action(Of System.Data.Common.DbDataReader) = AddressOf converter.ConvertDataReader
        Dim messageEvent As EventHandler(Of DbInfoMessageEventArgs) = Nothing
        ' Server info messages go to the console unless warnings are suppressed.
        If Not p.NoWarnings Then messageEvent = AddressOf DbSqlConnect.WriteMessageToConsole
        ' The callback only invokes the action it is handed on each reader, and processor routes
        ' readers to the converter. Success is judged afterwards from the last execute status
        ' rather than from an exception.
        DbSqlConnect.DbExecute(provider, connectionString, query, Nothing, _
         Sub(reader As System.Data.Common.DbDataReader, ByRef executAction As Action(Of System.Data.Common.DbDataReader))
             executAction(reader)
         End Sub, processor, messageEvent, encrypt, trust)

        '   Checks the status of the command execution.
        Dim status As Boolean

        ' On failure the last message is printed, exit code 4 is set, and the output file is not
        ' written.
        If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.Ok Then
            Console.WriteLine(My.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
            Environment.ExitCode = 4
            status = False
        Else
            '   Prepares the output file.
            Dim resultText As String = converter.Result
            OutputConverter.WriteOutputText(fileName, p.OutputParameters, resultText)
            status = True
        End If

        Return status
    End Function

    Friend Shared Sub FixConnectionStringAndQuery(ByVal provider As DbProvider, _
     ByRef connectionString As String, ByRef query As String, ByVal p As CommandLineParameters)

        ' For CSV, the file the query targets is resolved and its schema.ini is updated from the
        ' format, code page, separator and first-row options. For Excel, a relative file path in
        ' the connection string is made absolute.
        If provider.ServerType = DbServerType.CSV Then
            '   Update schema.ini file.
            Dim fileName As String = GetCsvFileName(provider.ProviderName, connectionString, query)

            FormatFiles.UpdateSchemaIni(fileName, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames)
        ElseIf provider.ServerType = DbServerType.Excel Then
            FixExcelConnectionString(provider.ProviderName, connectionString)
        End If
    End Sub

    ''' <summary>When if a CSV file is loaded by ODBC or OleDB, the file name can be determined by the connection string.</summary>
    Friend Shared Function GetCsvFileName(providerName As String, _
     ByRef connectionString As String, ByRef query As String) As String

        ' Handles only ODBC strings mentioning .csv and ACE or Jet OLE DB strings, and only VIEW,
        ' INSERT, UPDATE or DELETE queries; anything else returns Nothing.
        If String.IsNullOrEmpty(query) OrElse _
         String.IsNullOrEmpty(providerName) OrElse String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim ps As String
        If providerName.IndexOf("Odbc", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If connectionString.IndexOf(".csv", StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing
            ps = "Dbq="
        ElseIf connectionString.IndexOf("ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
            ps = "Data Source="
        ElseIf connectionString.IndexOf("Jet.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
            ps = "Data Source="
        Else
            Return Nothing
        End If

        Dim queryType As String = Nothing
        Dim queryObject As String = SqlParser.GetQueryObjectFromCommandText(query, queryType)
        If String.IsNullOrEmpty(queryObject) Then Return Nothing

        If queryType <> "VIEW" AndAlso queryType <> "INSERT" AndAlso _
         queryType <> "UPDATE" AndAlso queryType <> "DELETE" Then Return Nothing

        Dim fileName As String = DbConnectionStrings.FileName(connectionString, ps)
        Dim csvFile As String
        ' Without a folder in the connection string, the object name is resolved against the
        ' current directory.
        If String.IsNullOrEmpty(fileName) Then
            csvFile = IO.Path.GetFullPath(NameParser.RemoveNameBrackets(queryObject))
        Else
            If fileName.EndsWith("\", StringComparison.Ordinal) Then fileName = fileName.Substring(0, fileName.Length - 1)
            csvFile = Path.Combine(fileName, NameParser.RemoveNameBrackets(queryObject))
        End If

        ' The folder term is rewritten to the CSV file's directory with a trailing backslash, and
        ' the query object becomes the bare file name with its original brackets or quotes. For
        ' example, Data Source=c:\data with [sub\x.csv] resolves to c:\data\sub\x.csv, sets Data
        ' Source=c:\data\sub\ and queries [x.csv].
        If Not String.IsNullOrEmpty(ps) Then
            fileName = Path.GetDirectoryName(csvFile)
            connectionString = DbConnectionStrings.ChangeTermValue(connectionString, _
             ps, fileName & "\", True)

            Dim fileNameFixed As String = Path.GetFileName(csvFile)
            ' Get back query object brackets when needed.
            If queryObject.Chars(0) = "["c Then
                fileNameFixed = "[" & fileNameFixed & "]"
            ElseIf queryObject.Chars(0) = """"c Then
                fileNameFixed = """" & fileNameFixed & """"
            End If

            If fileNameFixed <> queryObject Then
                query = query.Replace(queryObject, fileNameFixed)
            End If
        End If

        Return csvFile
    End Function

    ''' <summary>Detects excel files and converts the relative path to an absolute path if needed.</summary>
    Friend Shared Sub FixExcelConnectionString(providerName As String, ByRef connectionString As String)
        ' ODBC strings are handled only when they contain *.xls, while ACE and Jet OLE DB use Data
        ' Source=. The file value is replaced only when it differs from its full path, so Data
        ' Source=book.xlsx gets the current directory prepended.
        If String.IsNullOrEmpty(providerName) OrElse String.IsNullOrEmpty(connectionString) Then Return

        Dim ps As String
        If providerName.IndexOf("Odbc", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If connectionString.IndexOf("*.xls", StringComparison.OrdinalIgnoreCase) < 0 Then Return
            ps = "Dbq="
        ElseIf connectionString.IndexOf("ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
            ps = "Data Source="
        ElseIf connectionString.IndexOf("Jet.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
            ps = "Data Source="
        Else
            Return
        End If

        Dim fileName As String = DbConnectionStrings.FileName(connectionString, ps)
        If String.IsNullOrEmpty(fileName) Then Return

        Dim fullPath As String = Path.GetFullPath(fileName)
        If Not String.Equals(fileName, fullPath, StringComparison.Ordinal) Then
            connectionString = DbConnectionStrings.ChangeTermValue(connectionString, ps, fullPath, True)
        End If
    End Sub

    ''' <summary>
    ''' Splits the object name into schema and name and delegates to the overload that loads
    ''' metadata.
    ''' </summary>
    Friend Shared Function BuildCommandText(ByVal provider As DbProvider, ByVal connectionString As String, ByVal queryObject As String, _
     ByVal commandValues As IDictionary(Of String, Object), ByVal fields As IList(Of DbFieldInfo)) As String

        Dim schema, name As String
        schema = Nothing : name = Nothing
        NameParser.ParseQueryObject(queryObject, schema, name)

        Return BuildCommandText(provider, connectionString, schema, name, commandValues, fields)
    End Function

    ''' <summary>
    ''' Loads the object's metadata, filling the caller's fields list, which ExecuteCommand later
    ''' uses for column types, and throws with the last status message when the object cannot be
    ''' loaded.
    ''' </summary>
    Friend Shared Function BuildCommandText(ByVal provider As DbProvider, ByVal connectionString As String, _
     ByVal schema As String, ByVal name As String, _
     ByVal commandValues As IDictionary(Of String, Object), ByVal fields As IList(Of DbFieldInfo)) As String


        Dim connection As New Galtario.Data.DbCore.DbObjectConnection(provider.ProviderName, _
         connectionString)

        Dim objectInfo As New Galtario.Data.DbCore.DbObjectInfo
        Dim parameters As New List(Of Galtario.Data.DbCore.DefaultObjects.DbParameterInfo)
        If Not DatabaseLoader.LoadObject(connection, schema, name, objectInfo, fields, parameters) Then
            Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
        End If

        Return BuildCommandText(provider, objectInfo, fields, parameters, commandValues)
    End Function

    ''' <summary>
    ''' Tables and views yield a SELECT over the loaded fields. Routines yield an execute statement
    ''' built from the provider's format for that routine type, with parameter values taken from
    ''' commandValues. Any other object type yields just its delimited name.
    ''' </summary>
    Friend Shared Function BuildCommandText(ByVal provider As DbProvider, _
     ByVal objectInfo As IDbObjectInfo, ByVal fields As IList(Of DbFieldInfo), _
     ByVal parameters As IList(Of DbParameterInfo), ByVal commandValues As IDictionary(Of String, Object)) As String

        Dim queryObject As String
        If objectInfo.ObjectType.IsTableOrView Then
            Dim theQueryObject As String = NameParser.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, provider.Server.DelimitedChar)
            queryObject = DbQueryBuilderCommandSelect.SelectQuery(provider, objectInfo.ObjectSchema, _
             objectInfo.ObjectName, fields, Nothing, Nothing, False, -1)

        ElseIf objectInfo.ObjectType.IsRoutine Then
            Dim builder As New DbQueryBuilderCommandProcedure(provider.Server, _
             provider.ExecuteFormat(objectInfo.ObjectType.TypeName), objectInfo.ObjectSchema, _
             objectInfo.ObjectName, objectInfo.ObjectType.TypeName, parameters)
            queryObject = DbQueryBuilderCommandProcedure.FormatExcelSqlCommandEnd( _
             builder.Query(commandValues))

        Else
            queryObject = NameParser.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, provider.Server.DelimitedChar)
        End If

        Return queryObject
    End Function

#End Region

End Class
End Namespace
