Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports Galtario.Data.DbCore.ScriptParsers

Namespace DbCore

''' <summary>
''' db connect helper functions
''' </summary>
Friend NotInheritable Class DbSqlConnect
    ''' <summary>
    ''' Shared stopwatch behind every timing trace line. The connection-creation, connection-opening
    ''' and execution stages each restart it. Each printed figure is therefore measured from the
    ''' most recent restart.
    ''' </summary>
    Private Shared ReadOnly TraceStopWatch As New Stopwatch
    ''' <summary>
    ''' Trace switch for logging SQL commands.
    ''' </summary>
    Friend Shared Property TraceSQL As BooleanSwitch = New BooleanSwitch("TraceSQL", "Trace SQL commands")

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated and is used only through its
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Set to the path of the client executable; used to set the client Application Name in the DB connection
    ''' </summary>
    Public Shared Property ExecutablePath As String
        Get
            Return _ExecutablePath
        End Get
        Set
            ' The setter copies the value into DbSqlException as well, so both classes report the
            ' same client path; writing only the backing field would leave them out of step.
            _ExecutablePath = Value
            Galtario.Data.DbCore.DbSqlException.ExecutablePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing field, written only through the ExecutablePath setter so it stays equal to
    ''' DbSqlException.ExecutablePath.
    ''' </summary>
    Private Shared _ExecutablePath As String

    ''' <summary>
    ''' True to keep the connection opened in the pool after the connection is closed, until the application terminates
    ''' </summary>
    Friend Shared Property KeepConnectionOpened As Boolean
        Get
            ' Holds no state of its own; reads and writes go straight to DbConnectionManager.
            Return DbConnectionManager.KeepConnectionOpened
        End Get
        Set
            DbConnectionManager.KeepConnectionOpened = Value
        End Set
    End Property
    ''' <summary>
    ''' Set ConnectionTimeout to override the default connection timeout value of 15 seconds or specify -1 for the provider default.
    ''' </summary>
    Public Shared Property ConnectionTimeout As Integer = -1
    ''' <summary>
    ''' Set CommandTimeout to override the default execution timeout of 30 seconds or specify -1 for no timeout.
    ''' </summary>
    Public Shared Property CommandTimeout As Integer = -1

    ''' <summary>
    ''' True to start a database transaction. For some scripts that run DML and DDL, the database might get locked.
    ''' </summary>
    Public Shared Property UseTransaction As Boolean = True

    ''' <summary>
    ''' Callback that consumes the reader of an executed statement. Context is ByRef so the callback
    ''' can replace the caller's accumulator, and the new value travels back through DbExecute to
    ''' the original caller.
    ''' </summary>
    Friend Delegate Sub DbDataReaderProcessor(Of T)(dataReader As DbDataReader,
                                                    ByRef context As T)

    ''' <summary>
    ''' Callback that receives an open command, already bound to its connection and to any
    ''' transaction. It issues its own statements and may send text to the caller through the
    ''' message handler.
    ''' </summary>
    Friend Delegate Sub DbCommandProcessor(Of T)(command As DbCommand, ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)

    ''' <summary>
    ''' Shorthand with no info handler and a null inTransaction, so UseTransaction and the checks in
    ''' DbExecute decide whether a transaction is used.
    ''' </summary>
    Friend Shared Function ExecuteReader(Of T)(provider As DbProvider, connectionString As String,
                                               query As String, processor As DbDataReaderProcessor(Of T),
                                               ByRef context As T) As Boolean
        Return ExecuteReader(Of T)(provider, connectionString, query, processor,
            context, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The outcome is read back from DbLastExecuteStatus rather than from exceptions, because
    ''' DbExecute converts most failures into LastStatus and LastMessage. True means LastStatus is
    ''' Ok, which also covers an empty query that never touched the database.
    ''' </summary>
    Friend Shared Function ExecuteReader(Of T)(provider As DbProvider, connectionString As String,
                                               query As String, processor As DbDataReaderProcessor(Of T),
                                               ByRef context As T,
                                               infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                               inTransaction As Boolean?) As Boolean
        ' These are locals because DbExecute takes them ByRef. Whatever OpenConnection settles on
        ' is discarded once this method returns.
        Dim encrypt = False
        Dim trustServerCertificate = True
        DbExecute(Of T)(provider, connectionString, query, Nothing, processor, context, infoMessageHandler,
                        encrypt, trustServerCertificate, inTransaction)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    Public Shared Function ExecuteNonQuery(provider As DbProvider, connectionString As String, query As String) As Boolean
        Return ExecuteNonQuery(provider, connectionString, query, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' The query runs with no reader processor. Any result sets it produces are only scanned for
    ''' fail and skip markers inside the private ExecuteCommands; they are not returned.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(provider As DbProvider, connectionString As String, query As String,
                                            infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                            inTransaction As Boolean?) As Boolean
        Dim encrypt = False
        Dim trustServerCertificate = True
        ' Needed only because DbExecute takes the context ByRef; nothing reads it afterwards.
        Dim context As Object = Nothing
        DbExecute(Of Object)(provider, connectionString, query, Nothing, Nothing, context, infoMessageHandler,
                             encrypt, trustServerCertificate, inTransaction)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    ''' <summary>
    ''' Runs caller code against an open command instead of a parsed query. With query Nothing,
    ''' DbExecute prepares no commands and skips its statement-based transaction checks, so only
    ''' inTransaction or UseTransaction decides.
    ''' </summary>
    Friend Shared Function ExecuteCommand(Of T)(provider As DbProvider, connectionString As String,
                                                processor As DbCommandProcessor(Of T), ByRef context As T,
                                                infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                                inTransaction As Boolean?) As Boolean
        ' Without a processor and with no query, DbExecute would report Ok having done nothing;
        ' returning False makes the missing processor visible.
        If processor Is Nothing Then
            Return False
        End If
        Dim encrypt = False
        Dim trustServerCertificate = True
        DbExecute(Of T)(provider, connectionString, Nothing, processor, Nothing, context, infoMessageHandler,
                        encrypt, trustServerCertificate, inTransaction)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    ''' <summary>
    ''' For code that already holds an open command. It starts a ReadCommitted transaction only when
    ''' the command has none and the request asks for one. If func returns False, whatever
    ''' transaction is attached is rolled back, including one the caller attached. On an exception,
    ''' only a transaction started here is rolled back before the exception is rethrown.
    ''' </summary>
    Friend Shared Sub ExecuteInTransaction(command As DbCommand, inTransaction As Boolean?, func As Func(Of Boolean))
        Dim transaction As DbTransaction = Nothing
        Try
            ' If(inTransaction, UseTransaction) is VB null coalescing: a null request falls back
            ' to the shared UseTransaction flag.
            If command.Transaction Is Nothing AndAlso
                If(inTransaction, UseTransaction) Then
                transaction = command.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                command.Transaction = transaction
            End If
            If Not func.Invoke Then
                If command.Transaction IsNot Nothing Then
                    command.Transaction.Rollback()
                    command.Transaction.Dispose()
                    command.Transaction = Nothing
                    ' Clearing the local here stops the Finally block from disposing the
                    ' transaction a second time.
                    transaction = Nothing
                End If
                Exit Sub
            End If
            ' Only a transaction started here is committed; an outer transaction stays with its
            ' owner.
            If transaction IsNot Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        Finally
            ' The transaction is disposed and detached so the command can be reused without a
            ' stale transaction reference.
            If transaction IsNot Nothing Then
                transaction.Dispose()
                command.Transaction = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs groups of statements one after another on the single command supplied by
    ''' ExecuteCommand, so they all share one connection and any transaction. Statements that begin
    ''' with the server's print command are not executed; their text goes to the message handler
    ''' instead. The first failing statement stops the loop, and ExecuteCommand then rolls back.
    ''' </summary>
    Friend Shared Function ExecuteCommands(provider As DbProvider, connectionString As String,
                                           commands As IList(Of IList(Of String)), infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                           inTransaction As Boolean?) As Boolean
        ' Read once, before the lambda is built, so the closure captures a plain string rather
        ' than reaching into the provider for every statement.
        Dim scriptPrintCommand As String = provider.Server.ScriptPrintCommand
        Dim commandContext As Object = Nothing
        Return ExecuteCommand(Of Object)(provider, connectionString,
        Sub(command, ByRef context, myInfoMessageHandler)
            For Each cmds In commands
                For Each cmd In cmds
                    If Not String.IsNullOrEmpty(cmd) Then
                        If cmd.StartsWith(scriptPrintCommand, StringComparison.Ordinal) Then
                            ' Drops the print keyword plus one following separator character.
                            ' Example: with print command "PRINT", "PRINT done" (length 10) gives
                            ' Substring(6) = "done", while a bare "PRINT" gives an empty message.
                            Dim message = If(cmd.Length > scriptPrintCommand.Length, cmd.Substring(scriptPrintCommand.Length + 1), String.Empty)
                            ' Without a handler, print lines are silently dropped.
                            If myInfoMessageHandler IsNot Nothing Then
                                myInfoMessageHandler.InternalInfoMessageHandler(message)
                            End If
                        Else
                            If TraceSQL.Enabled Then
                                Trace.WriteLine(cmd)
                            End If
                            ' The same command object is reused for every statement, so only its
                            ' CommandText changes between executions.
                            command.CommandText = cmd
                            command.ExecuteNonQuery()
                        End If
                    End If
                Next
            Next
        End Sub, commandContext, infoMessageHandler, inTransaction)
    End Function

    ''' <summary>
    ''' Runs a script file line by line, each non-empty line being one statement. Unlike
    ''' ExecuteCommands, print lines reach the handler whole, prefix included. A line exactly equal
    ''' to "GO" (case-sensitive, no surrounding spaces) is skipped. The file is opened inside the
    ''' lambda, so it is read only after the connection is open, and a missing file surfaces as an
    ''' exception handled by DbExecute.
    ''' </summary>
    Friend Shared Function ExecuteFromFile(provider As DbProvider, connectionString As String, fileName As String,
                                           infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                           inTransaction As Boolean?) As Boolean
        Dim scriptPrintCommand As String = provider.Server.ScriptPrintCommand
        Dim commandContext As Object = Nothing
        Return ExecuteCommand(Of Object)(provider, connectionString,
        Sub(command, ByRef context, myInfoMessageHandler)
            ' Disposing the StreamReader at the end of the Using closes the file whether the loop
            ' finishes or a statement throws.
            Using reader = New StreamReader(fileName)
                Dim enumerator = New LineStreamReader(reader)
                While enumerator.MoveNext()
                    Dim line As String = enumerator.ReadLine()
                    If Not String.IsNullOrEmpty(line) Then
                        If line.StartsWith(scriptPrintCommand, StringComparison.Ordinal) Then
                            If myInfoMessageHandler IsNot Nothing Then
                                myInfoMessageHandler.InternalInfoMessageHandler(line)
                            End If
                        ElseIf Not line.Equals("GO", StringComparison.Ordinal) Then
                            If TraceSQL.Enabled Then
                                Trace.WriteLine(line)
                            End If
                            command.CommandText = line
                            command.ExecuteNonQuery()
                        End If
                    End If
                End While
            End Using
        End Sub, commandContext, infoMessageHandler, inTransaction)
    End Function

    ''' <summary>
    ''' The signature matches EventHandler(Of DbInfoMessageEventArgs), so it can be passed as
    ''' infoMessageHandler to echo server messages to the console.
    ''' </summary>
    Friend Shared Sub WriteMessageToConsole(sender As Object, e As DbInfoMessageEventArgs)
        Console.WriteLine(e.Message)
    End Sub

    ''' <summary>
    ''' Checks connectivity by running a probe query. When the connection string equals the last one
    ''' DbExecute used and force is False, it returns the cached LastStatus without connecting.
    ''' encrypt and trustServerCertificate are ByRef so the caller learns what OpenConnection
    ''' settled on.
    ''' </summary>
    Friend Shared Function TestConnection(provider As DbProvider, connectionString As String, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean, force As Boolean, connectionTimeout As Integer, query As String) As DbExecuteStatus
        ' _LastConnectionString is updated by any DbExecute call that passes its empty-input
        ' checks, so the cache reflects the latest execution of any kind, not just the latest
        ' test.
        If connectionString = _LastConnectionString And Not force Then
            Return DbLastExecuteStatus.LastStatus
        End If
        ' DbExecute reads the shared ConnectionTimeout directly, so it is overridden temporarily;
        ' the Finally block restores it even when DbExecute throws. A value of -1 keeps the
        ' current setting.
        Dim savedConnectionTimeout = DbSqlConnect.ConnectionTimeout
        If connectionTimeout <> -1 Then
            DbSqlConnect.ConnectionTimeout = connectionTimeout
        End If
        Dim context As Object = Nothing
        Try
            DbExecute(Of Object)(provider, connectionString, query, Nothing, Nothing, context, Nothing, encrypt, trustServerCertificate, Nothing)
        Finally
            DbSqlConnect.ConnectionTimeout = savedConnectionTimeout
        End Try
        Return DbLastExecuteStatus.LastStatus
    End Function

    ''' <summary>
    ''' Written by DbExecute and compared by TestConnection to skip repeated tests.
    ''' </summary>
    Private Shared _LastConnectionString As String
    ''' <summary>
    ''' Connection strings for which BeginTransaction(ReadCommitted) has thrown once. Later
    ''' executions with these strings go straight to the default isolation level. The set only
    ''' grows.
    ''' </summary>
    Private Shared ReadOnly ConnectionStringsWithoutReadCommitted As New HashSet(Of String)
    ''' <summary>
    ''' Central executor that reports through DbLastExecuteStatus instead of a return value. It
    ''' validates input, creates the connection, attaches the message handler and parses the query.
    ''' It then settles the transaction choice, opens the connection and hands the command to the
    ''' private ExecuteCommand. The outer Catch turns most exceptions into status values. The
    ''' connection is closed in a Finally block on every path, including early exits.
    ''' </summary>
    Friend Shared Sub DbExecute(Of T)(provider As DbProvider, connectionString As String,
                               query As String, commandProcessor As DbCommandProcessor(Of T), dataReaderProcessor As DbDataReaderProcessor(Of T),
                               ByRef context As T, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                               ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean,
                               Optional inTransaction As Boolean? = Nothing)
        ' An empty connection string is an error reported without touching the provider.
        If String.IsNullOrEmpty(connectionString) Then
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.EmptyConnectionString
            DbLastExecuteStatus.LastMessage = "Empty Connection String"
            Return
        End If
        ' Nothing to run counts as success; LastMessage "Empty Query" lets a caller tell this
        ' apart from a real run.
        If String.IsNullOrEmpty(query) AndAlso commandProcessor Is Nothing Then
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
            DbLastExecuteStatus.LastMessage = "Empty Query"
            Return
        End If
        ' The status is reset before any work so a failure from an earlier call cannot leak into
        ' this result.
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        DbLastExecuteStatus.LastMessage = "OK"
        ' Recorded before connecting, so TestConnection also caches attempts that fail.
        _LastConnectionString = connectionString

        ' Normally one pass. Exit While ends it on success or on a final error, Exit Sub ends it
        ' on connection, open or parse failures, and Continue While is used only by the retry
        ' checks below.
        Dim connectRetry = True

        ' Only Snowflake servers get one extra attempt, and only when the exception message
        ' contains the text "VendorCode: 390114". The flag is cleared on use, so the retry happens
        ' at most once.
        Dim retryDB2 As Boolean = provider.ServerType = DbServerType.Snowflake
        Dim retrySession As Boolean

        While connectRetry
            Try
                Dim connection As DbConnection = Nothing
                Try
                    ' Tells CreateDbConnection whether the caller supplied its own info handler.
                    Dim isDefaultHandler = infoMessageHandler Is Nothing
                    If TraceSQL.Enabled Then
                        TraceStopWatch.Restart()
                    End If
                    Try
                        ' LastMessage and LastStatus are properties passed ByRef, which VB copies
                        ' back after the call; CreateDbConnection reports failure through them and
                        ' returns Nothing.
                        connection = DbConnectionManager.
                            CreateDbConnection(provider.ProviderName, connectionString, ConnectionTimeout, isDefaultHandler,
                                DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                    Finally
                        ' The timing is written in the Finally block, so it is logged even when
                        ' creation throws.
                        If TraceSQL.Enabled Then
                            TraceStopWatch.Stop()
                            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture,
                                "Creating connection: {0} ms", TraceStopWatch.ElapsedMilliseconds))
                        End If
                    End Try
                    ' The status is already set by CreateDbConnection; the outer Finally still
                    ' calls CloseConnection, with Nothing.
                    If connection Is Nothing Then
                        Exit Sub
                    End If
                    Dim myInfoMessageHandler As DbInfoMessageHandler = Nothing
                    If infoMessageHandler IsNot Nothing Then
                        ' The handler is attached before the connection is opened and kept in
                        ' myInfoMessageHandler. That value is what print commands, internal
                        ' commands and command processors use to send messages.
                        myInfoMessageHandler = DbInfoMessageHandler.
                            AddInfoMessageHandler(connection, infoMessageHandler)
                    End If

                    ' A null request is resolved to UseTransaction here so the later checks work
                    ' on a concrete value; inTransaction is ByVal, so the caller's value is
                    ' unchanged.
                    If inTransaction Is Nothing Then
                        inTransaction = UseTransaction
                    End If
                    ' Stays Nothing when a command processor is supplied, which makes
                    ' ExecuteCommand skip the parsed-statement path.
                    Dim preparedCommands As IList(Of DbExecuteCommand) = Nothing
                    If commandProcessor Is Nothing Then
                        With provider.Server
                            ' Parsing happens before the connection is opened. If the parser
                            ' yields no commands, the method returns with the Ok status set above
                            ' and the connection is never opened.
                            preparedCommands = PrepareCommands(.ServerType, query,
                                .ScriptBatchTerminator, .ScriptPrintCommand)
                            If preparedCommands Is Nothing OrElse preparedCommands.Count = 0 Then
                                Exit Sub
                            End If
                        End With

                        ' The value is never null at this point. These checks only switch the
                        ' transaction off, except for the PostgreSQL providers, where it is forced
                        ' on and the other checks are skipped.
                        If inTransaction.GetValueOrDefault(True) Then
                            If provider.ProviderType = DbProviderType.PostgreSqlNet OrElse
                               provider.ProviderType = DbProviderType.PostgreSqlOdbc OrElse
                               provider.ProviderType = DbProviderType.PostgreSqlOdbcDataDirect Then
                                inTransaction = True
                            ElseIf TransactionDisabled(provider.ServerType, preparedCommands(0).CommandText) Then
                                inTransaction = False
                            Else
                                ' A lone SELECT runs without a transaction. The test looks only at
                                ' the prefix, ignoring case, so a statement that starts with WITH
                                ' or with a comment still gets one.
                                If preparedCommands.Count = 1 Then
                                    If preparedCommands(0).CommandText.StartsWith("SELECT",
                                                                                  StringComparison.OrdinalIgnoreCase) Then
                                        inTransaction = False
                                    End If
                                Else
                                    ' When the first statement is ALTER SESSION, the decision is
                                    ' made from the second statement; index 1 exists because this
                                    ' branch has at least two commands. Example: ALTER SESSION
                                    ' followed by one SELECT runs with no transaction.
                                    If preparedCommands(0).CommandText.StartsWith("ALTER SESSION", StringComparison.OrdinalIgnoreCase) Then
                                        If TransactionDisabled(provider.ServerType, preparedCommands(1).CommandText) Then
                                            inTransaction = False
                                        ElseIf preparedCommands.Count = 2 AndAlso
                                            preparedCommands(1).CommandText.StartsWith("SELECT",
                                                                                   StringComparison.OrdinalIgnoreCase) Then
                                            inTransaction = False
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If TraceSQL.Enabled Then
                        TraceStopWatch.Restart()
                    End If
                    Try
                        ' OpenConnection may change encrypt and trustServerCertificate through
                        ' ByRef and reports failure through the status properties.
                        If Not DbConnectionManager.
                           OpenConnection(provider.ProviderType, connection, encrypt, trustServerCertificate,
                               DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus) Then
                            Exit Sub
                        End If
                    Finally
                        If TraceSQL.Enabled Then
                            TraceStopWatch.Stop()
                            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture,
                                "Opening connection: {0} ms", TraceStopWatch.ElapsedMilliseconds))
                        End If
                    End Try

                    Dim command As DbCommand = Nothing
                    Try

                        command = connection.CreateCommand()

                        ' The private ExecuteCommand begins transactions through
                        ' command.Connection, so the connection is assigned if CreateCommand left
                        ' it empty.
                        If command.Connection Is Nothing Then
                            command.Connection = connection
                        End If

                        command.CommandType = CommandType.Text

                        ' A value of -1 keeps the provider default; the timeout is also left alone
                        ' when the server reports no command timeout support.
                        If CommandTimeout <> -1 AndAlso
                        provider.Server.IsCommandTimeoutSupported Then
                            command.CommandTimeout = CommandTimeout
                        End If

                        ' The DbCommand argument selects the private overload; CBool is safe
                        ' because inTransaction was resolved to a value above.
                        ExecuteCommand(Of T)(provider, connectionString, command, preparedCommands, commandProcessor, dataReaderProcessor, context, myInfoMessageHandler, CBool(inTransaction))
                        ' Success leaves the loop; the Finally blocks still dispose the command
                        ' and close the connection.
                        Exit While
                    Catch ex As Exception
                        If Not TraceSQL.Enabled Then
                        End If
                        ' The rethrow reaches the outer Catch below, which either retries or
                        ' converts the exception into a status.
                        Throw
                    Finally
                        ' After an access violation, both references are dropped, so the command
                        ' is not disposed and CloseConnection receives Nothing.
                        If DbLastExecuteStatus.LastStatus = DbExecuteStatus.AccessViolationException Then
                            command = Nothing
                            connection = Nothing
                        End If
                        If command IsNot Nothing Then
                            command.Dispose()
                        End If
                    End Try
                Finally
                    ' Runs on every path, including the early Exit Sub exits, sometimes with a
                    ' Nothing connection.
                    DbConnectionManager.CloseConnection(connection)
                End Try
            Catch tex As System.Reflection.TargetInvocationException
                ' TargetInvocationException is reported as UnknownProviderName with no retry;
                ' LastMessage keeps whatever was set before.
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnknownProviderName
                Exit While
            Catch ex As Exception
                ' Continue While repeats everything from connection creation on a fresh
                ' connection. ex.Message?.IndexOf gives a nullable Integer, and a Nothing
                ' comparison counts as False. A match at position 0 is not counted.
                If retryDB2 Then
                    If ex.Message?.IndexOf("VendorCode: 390114") > 0 Then
                        retryDB2 = False
                        Continue While
                    End If
                End If
                If retrySession Then
                    If ex.Message?.IndexOf("VendorCode: 390111") > 0 Then
                        retrySession = False
                        Continue While
                    End If
                End If
                ' A status of UnhandledException or AccessViolationException is kept as already
                ' set. Any other failure is mapped by ProcessException into LastStatus and
                ' LastMessage.
                If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.UnhandledException AndAlso
                    DbLastExecuteStatus.LastStatus <> DbExecuteStatus.AccessViolationException Then
                    DbSqlException.ProcessException(ex, provider.ProviderType, False,
                        DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                End If
                Dim lastStatus = DbLastExecuteStatus.LastStatus
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Works on an already-open command. When a transaction is requested and supported, it tries
    ''' ReadCommitted, then the default isolation level. If both fail, the statements run with no
    ''' transaction. It then applies the session preamble and runs either the parsed commands or the
    ''' processor. It commits on success, or rolls back and rethrows on error.
    ''' </summary>
    Private Shared Sub ExecuteCommand(Of T)(provider As DbProvider, connectionString As String, command As DbCommand,
                                            commands As IList(Of DbExecuteCommand),
                                commandProcessor As DbCommandProcessor(Of T),
                                dataReaderProcessor As DbDataReaderProcessor(Of T),
                                ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler,
                                           inTransaction As Boolean)
        Dim transaction As DbTransaction = Nothing
        Try
            If inTransaction AndAlso provider.Server.IsTransactionSupported Then
                ' A connection string whose first ReadCommitted attempt failed is skipped here
                ' next time, avoiding a second failing call.
                If Not ConnectionStringsWithoutReadCommitted.Contains(connectionString) Then
                    Try
                        transaction = command.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                    Catch ex As Exception
                        ConnectionStringsWithoutReadCommitted.Add(connectionString)
                        If transaction IsNot Nothing Then
                            transaction.Dispose()
                        End If
                        transaction = Nothing
                    End Try
                End If
                ' Reached both after a ReadCommitted failure and when the connection string is
                ' already known not to accept it.
                If transaction Is Nothing Then
                    Try
                        transaction = command.Connection.BeginTransaction()
                    Catch ex As Exception
                        If transaction IsNot Nothing Then
                            transaction.Dispose()
                        End If
                        transaction = Nothing
                    End Try
                End If
                If transaction IsNot Nothing Then
                    command.Transaction = transaction
                End If
            End If

            ' The preamble is skipped when the script itself starts with ALTER SESSION. The
            ' processor path, where commands is Nothing, always gets it. Index 0 exists because
            ' DbExecute exits earlier on an empty list.
            If commands Is Nothing OrElse Not commands(0).IsAlterSession Then
                Dim sessionPreamble = provider.Server.GetSessionPreamble()
                If Not String.IsNullOrEmpty(sessionPreamble) Then
                    ' Applied after any transaction has been attached to the command and before
                    ' the first statement runs.
                    DbConnectHelper.PrepareCommandSession(command, sessionPreamble)
                End If
            End If

            ' In calls from DbExecute, commands is Nothing exactly when a processor is given, so
            ' only one of the two blocks runs.
            If commands IsNot Nothing Then
                ExecuteCommands(provider, connectionString, command, commands, dataReaderProcessor, context,
                    myInfoMessageHandler)
            End If
            If commandProcessor IsNot Nothing Then
                ExecuteCommandProcessor(command, commandProcessor, context, myInfoMessageHandler)
            End If

            ' The command is read again here, so a transaction the processor attached or cleared
            ' is honoured.
            If command.Transaction IsNot Nothing Then
                command.Transaction.Commit()
                command.Connection.Close() 'il Connection.Close() minimizza il valore restituito da pg_stat_activity()
            End If

        Catch ex As Exception
            ' A failed rollback is ignored so that the original exception is the one rethrown.
            If command.Transaction IsNot Nothing Then
                Try
                    command.Transaction.Rollback()
                Catch ex2 As Exception
                    ' does nothing if rollback fails (for instance for an oracle error on running an ALTER SESSION command)
                End Try
            End If
            Throw
        Finally
            ' Runs on every path. After an access violation, ExecuteCommands has already set
            ' command.Transaction to Nothing, so nothing is disposed here.
            If command IsNot Nothing AndAlso command.Transaction IsNot Nothing Then
                command.Transaction.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Chooses a dialect parser by server type. The parser returns DbExecuteCommand items whose
    ''' flags (IsInternal, IsUse, IsNonQuery, IsAlterSession) drive ExecuteCommands and the ALTER
    ''' SESSION check. The Oracle parser receives only the query text. The file-based types and
    ''' unknown types use the standard parser with a one-element Char array holding the double-quote
    ''' character. An empty query returns Nothing, which DbExecute treats as nothing to run.
    ''' </summary>
    Friend Shared Function PrepareCommands(serverType As DbServerType, query As String,
                                           scriptBatchTerminator As String, scriptPrintCommand As String) As IList(Of DbExecuteCommand)
        Dim commands As IList(Of DbExecuteCommand) = Nothing
        If Not String.IsNullOrEmpty(query) Then
            Select Case serverType
                Case DbServerType.SqlServer
                    commands = DbSqlScriptParser.ParseSqlServerScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.Oracle
                    commands = DbSqlScriptParser.ParseOracleScriptToCommands(query)
                Case DbServerType.DB2
                    commands = DbSqlScriptParser.ParseDb2ScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.MySQL
                    commands = DbSqlScriptParser.ParseMySqlScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.PostgreSQL
                    commands = DbSqlScriptParser.ParsePostgreSqlScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.NuoDB
                    commands = DbSqlScriptParser.ParseNuoDbScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.SqlServerCE
                    commands = DbSqlScriptParser.ParseSqlServerCeScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.SQLite
                    commands = DbSqlScriptParser.ParseSQLiteScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.Snowflake
                    commands = DbSqlScriptParser.ParseSnowflakeScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                Case DbServerType.CSV, DbServerType.DBF, DbServerType.Excel,
                     DbServerType.FoxPro
                    commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
                Case Else
                    commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
            End Select
        End If
        Return commands
    End Function

    ''' <summary>
    ''' Wraps the processor with timing. The Finally block prints the total time even when the
    ''' processor throws, and the exception still propagates to ExecuteCommand's rollback.
    ''' </summary>
    Private Shared Sub ExecuteCommandProcessor(Of T)(command As DbCommand, commandProcessor As DbCommandProcessor(Of T),
                                         ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)
        If TraceSQL.Enabled Then
            TraceStopWatch.Restart()
        End If
        Try
            commandProcessor.Invoke(command, context, myInfoMessageHandler)
        Finally
            TraceTotalExecutionTime()
        End Try
    End Sub


    ''' <summary>
    ''' Runs the parsed statements in order on one command. The attribute lets the
    ''' AccessViolationException Catch below receive corrupted-state exceptions on .NET Framework.
    ''' Error handling depends on whether a transaction is attached. With one, a failure aborts the
    ''' whole run. Without one and with a handler, the failure is recorded and the run continues.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()>
    Private Shared Sub ExecuteCommands(Of T)(provider As DbProvider, connectionString As String, command As DbCommand,
                                             commands As IList(Of DbExecuteCommand),
                                             processor As DbDataReaderProcessor(Of T),
                                             ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)

        If commands Is Nothing OrElse commands.Count = 0 Then
            Exit Sub
        End If

        ' Holds the stopwatch reading at the end of the previous statement, so each trace line
        ' shows that statement's own time.
        Dim elapsed = 0L
        If TraceSQL.Enabled Then
            TraceStopWatch.Restart()
        End If

        ' The original connection string never changes here. The second variable follows the
        ' current database after Azure USE redirects.
        Dim LastConnectionString As String = connectionString
        Dim microsoftSqlServerConnectionString = LastConnectionString
        ' True exactly when a transaction is attached. It selects strict failure handling in the
        ' Catch below.
        Dim commandUseDatabase As Boolean = command.Transaction IsNot Nothing
        Try
            For cmdCount = 0 To commands.Count - 1
                Dim cmd = commands(cmdCount)
                ' Internal commands are never sent to the server; their text only goes to the
                ' handler, when there is one.
                If cmd.IsInternal Then
                    If myInfoMessageHandler IsNot Nothing Then
                        myInfoMessageHandler.InternalInfoMessageHandler(cmd.CommandText)
                    End If
                Else
                    ' A value of -1 means the row count is unknown, and the trace then prints no
                    ' count.
                    Dim recordsAffected As Object = -1
                    Dim databaseName As String
                    If cmd.IsUse Then
                        ' Drops the four characters of "USE" and its separator. Example: "USE
                        ' Sales ;" gives "Sales ;", and the semicolon strip and TrimEnd below
                        ' reduce it to "Sales".
                        databaseName = cmd.CommandText.Substring(4).Trim
                        If String.IsNullOrEmpty(databaseName) Then
                            Continue For
                        End If
                        If databaseName(databaseName.Length - 1) = ";"c Then
                            databaseName = databaseName.Substring(0, databaseName.Length - 1).TrimEnd
                        End If
                        ' The sqlcmd variable is replaced by the database named in the connection
                        ' string, and the statement text is rewritten to match.
                        If String.Equals(databaseName, "$(SQLCMDDBNAME)", StringComparison.OrdinalIgnoreCase) Then
                            databaseName = DbConnectHelper.GetConnectionStringDatabase(LastConnectionString)
                            cmd.CommandText = "USE " & databaseName
                        End If
                        ' On Azure the USE statement is never sent; the command switches its
                        ' connection string instead. The new string is always built from the
                        ' original. When it equals the current one, ignoring case, nothing
                        ' happens.
                        If DbConnectHelper.IsAzureDatabase(LastConnectionString) Then
                            Dim newConnectionString = DbConnectHelper.ReplaceConnectionStringDatabase(LastConnectionString, databaseName)
                            If String.Equals(microsoftSqlServerConnectionString, newConnectionString, StringComparison.OrdinalIgnoreCase) Then
                                Continue For
                            End If
                            microsoftSqlServerConnectionString = newConnectionString
                            DbConnectHelper.ChangeConnectionConnectionString(command, newConnectionString)
                            Continue For
                        End If
                    End If
                    command.CommandText = cmd.CommandText
                    ' Oracle commands get provider-specific preparation each time their text
                    ' changes.
                    Select Case provider.ServerType
                        Case DbServerType.Oracle
                            DbConnectHelper.PrepareOracleCommand(command)
                    End Select
                    If TraceSQL.Enabled Then
                        Trace.WriteLine(cmd.CommandText)
                    End If
                    Try
                        ' USE and non-query statements return an affected-row count for the trace.
                        If cmd.IsNonQuery OrElse cmd.IsUse Then
                            recordsAffected = command.ExecuteNonQuery()
                        ElseIf processor Is Nothing Then
                            ' With no processor, each result set is scanned. A row stops the scan
                            ' of its set when it has more than one column or a null first value. A
                            ' fail marker throws ExternalException into the Catch below. A skip
                            ' marker leaves the whole method, so the remaining commands do not
                            ' run.
                            Using reader As IDataReader = command.ExecuteReader()
                            If reader IsNot Nothing Then
                                Do
                                    While reader.Read
                                        If reader.FieldCount <> 1 OrElse
                                           reader.IsDBNull(0) Then
                                            Exit While
                                        End If
                                        ' TryCast gives Nothing for non-string values, and that
                                        ' Nothing is what the marker checks receive.
                                        Dim value = TryCast(reader.GetValue(0), String)
                                        If DbConnectHelper.IsFailResult(value) Then
                                            Throw New Runtime.InteropServices.ExternalException(value)
                                        End If
                                        If DbConnectHelper.IsSkipResult(value) Then
                                            Exit Sub
                                        End If
                                    End While
                                Loop While reader.NextResult
                                If Not reader.IsClosed Then
                                    reader.Close()
                                End If
                            End If
                            End Using
                        Else
                            ' If IsReadRefcursor recognises the first result, the string it
                            ' returns is executed as new command text and that reader goes to the
                            ' processor. Otherwise the processor consumes the first reader
                            ' directly.
                            Dim refCursor As String = Nothing
                            Using reader = command.ExecuteReader()
                                If reader IsNot Nothing Then
                                    If Not DbConnectHelper.IsReadRefcursor(reader, refCursor) Then
                                        processor.Invoke(reader, context)
                                    End If
                                End If
                            End Using
                            If refCursor IsNot Nothing Then
                                command.CommandText = refCursor
                                Using reader = command.ExecuteReader()
                                    processor.Invoke(reader, context)
                                End Using
                            End If
                        End If
                    Catch ex As AccessViolationException
                        ' This status makes DbExecute keep the error and drop its command and
                        ' connection references. Detaching the transaction makes ExecuteCommand
                        ' skip rollback and disposal.
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.AccessViolationException
                        DbLastExecuteStatus.LastMessage = ex.Message
                        command.Transaction = Nothing
                        Throw New Runtime.InteropServices.ExternalException(ex.Message)
                    Catch ex As Exception
                        ' Può succedere che alcuni comandi DDL vengano omessi in quanto possono generare errori di cambiamento dello schema
                        ' Database MySql
                        If DbConnectHelper.IsSkipResult(ex.Message) Then
                            ' A skip marker in the error ends the run normally, so ExecuteCommand
                            ' commits what already ran. With a handler the message is forwarded
                            ' and the status stays Ok; without one the status becomes Canceled.
                            If myInfoMessageHandler IsNot Nothing Then
                                myInfoMessageHandler.InternalInfoMessageHandler(ex.Message)
                            Else
                                DbLastExecuteStatus.LastStatus = DbExecuteStatus.Canceled
                                DbLastExecuteStatus.LastMessage = ex.Message
                            End If
                            Exit Sub
                        End If
                        ' With a transaction, any failure rethrows so the caller rolls back,
                        ' except for a statement that holds only comments, whose error is ignored.
                        If commandUseDatabase Then
                            If Not DbExecuteCommand.IsCommentOnly(cmd.CommandText) Then
                                Throw
                            End If
                        ElseIf myInfoMessageHandler IsNot Nothing Then
                            ' Without a transaction the script goes on; the failure is kept as the
                            ' last status, so the caller reports it and ends non-zero.
                            DbSqlException.ProcessException(ex, provider.ProviderType, False,
                                DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                        Else
                            ' With no transaction and no handler, the error propagates, and
                            ' statements that already ran stay applied.
                            Throw
                        End If
                    End Try
                    ' Also reached after tolerated errors, so every attempted statement gets a
                    ' timing line.
                    TraceCurrentExecutionTime(elapsed, recordsAffected)
                End If
            Next
        Finally
            ' Prints the total and stops the stopwatch even when a statement throws or a skip
            ' marker ends the run early.
            TraceTotalExecutionTime()
        End Try
    End Sub

    ''' <summary>
    ''' True when a statement manages its own transaction. That means it ends with COMMIT, COMMIT
    ''' WORK or COMMIT TRANSACTION in any case, or, on Snowflake, starts with BEGIN or CALL. It is a
    ''' suffix test, so "COMMIT;" or a trailing space returns False.
    ''' </summary>
    Private Shared Function TransactionDisabled(serverType As DbServerType, commandText As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If
        If commandText.EndsWith("COMMIT", StringComparison.OrdinalIgnoreCase) OrElse
            commandText.EndsWith("COMMIT WORK", StringComparison.OrdinalIgnoreCase) OrElse
            commandText.EndsWith("COMMIT TRANSACTION", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If serverType = DbServerType.Snowflake Then
            If commandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) OrElse
                commandText.StartsWith("CALL", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lets other callers start their own timed section on the shared stopwatch.
    ''' </summary>
    Friend Shared Sub TraceRestart()
        If TraceSQL.Enabled Then
            TraceStopWatch.Restart()
        End If
    End Sub

    Friend Shared Sub TraceCommand(command As DbCommand)
        If TraceSQL.Enabled Then
            Trace.WriteLine(command.CommandText)
        End If
    End Sub

    ''' <summary>
    ''' Prints the time since totalElapsed and then advances it. Example: stopwatch at 120 ms and
    ''' totalElapsed 100 prints "20 ms" and sets totalElapsed to 120.
    ''' </summary>
    Friend Shared Sub TraceCurrentExecutionTime(ByRef totalElapsed As Long)
        If TraceSQL.Enabled Then
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture,
                "{0} ms", TraceStopWatch.ElapsedMilliseconds - totalElapsed))
            totalElapsed = TraceStopWatch.ElapsedMilliseconds
        End If
    End Sub

    ''' <summary>
    ''' Same as above, but it appends a row count unless the value is Nothing, a String or -1.
    ''' Example: 3 rows at 120 ms with totalElapsed 100 prints "20 ms - 3 rows affected".
    ''' </summary>
    Friend Shared Sub TraceCurrentExecutionTime(ByRef totalElapsed As Long, recordsAffected As Object)
        If TraceSQL.Enabled Then
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture,
                "{0} ms{1}", TraceStopWatch.ElapsedMilliseconds - totalElapsed,
                If(recordsAffected Is Nothing OrElse TypeOf (recordsAffected) Is String OrElse
                    recordsAffected.ToString = "-1", "", " - " & recordsAffected.ToString & " rows affected")))
            totalElapsed = TraceStopWatch.ElapsedMilliseconds
        End If
    End Sub

    Friend Shared Sub TraceTotalExecutionTime()
        ' Checks IsRunning rather than TraceSQL. The stopwatch only runs after a restart made
        ' while tracing, so nothing prints otherwise. Flush pushes the output to the listeners.
        If TraceStopWatch.IsRunning Then
            TraceStopWatch.Stop()
            Trace.WriteLine(String.Format(CultureInfo.InvariantCulture,
                "Total execution time: {0} ms", TraceStopWatch.ElapsedMilliseconds))
            Trace.Flush()
        End If
    End Sub

End Class

End Namespace
