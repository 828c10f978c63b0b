' Runs SQL text through a provider-neutral ADO.NET connection, returns True or False and leaves
' failure text in LastMessage. Every ExecuteX overload checks its input and hands off to the
' private Execute. Execute creates the connection on first use and opens it. It can wrap the work
' in a ReadCommitted transaction, then runs a command callback, a data reader callback or a plain
' non-query, and closes the connection again. Results come back through the ByRef context
' argument, and the shared timeouts apply to every instance.
Imports System.Data.Common

Namespace DbCore

Friend Class DbConnect

    '####################################################################################################
    '### GETTER/SETTER
    '####################################################################################################
    Friend Property [ConnectionName] As String
    Friend ReadOnly Property [ProviderName] As String
    Friend ReadOnly Property [ConnectionString] As String
    Friend Property [LastMessage] As String
    Friend Property LastStatus As DbExecuteStatus

    ''' <summary>
    ''' Shared by all instances; -1 leaves the provider default, any other value is handed to
    ''' DbConnectHelper when the connection is created.
    ''' </summary>
    Friend Shared Property ConnectionTimeout As Integer = -1
    ''' <summary>
    ''' Shared; -1 keeps the command's default, otherwise Execute applies it only when
    ''' IsCommandTimeoutSupported is True.
    ''' </summary>
    Friend Shared Property CommandTimeout As Integer = -1
    Friend Property IsCommandTimeoutSupported As Boolean
    Friend Property ParameterNameFormat As String
    ''' <summary>
    ''' Created by the first Execute and reused afterwards; opened and closed around each call, and
    ''' discarded only when opening fails.
    ''' </summary>
    Private Connection As DbConnection
    Friend Tracer As DbConnectTrace

    '####################################################################################################
    '### Constructors
    '####################################################################################################
    Friend Sub New(providerName As String, connectionString As String)
        _ProviderName = providerName
        _ConnectionString = connectionString
        ' False for an empty provider name or one starting with System.Data.SqlServerCe, so such
        ' commands keep their own timeout.
        IsCommandTimeoutSupported = Not String.IsNullOrEmpty(providerName) AndAlso Not providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase)
        ParameterNameFormat = DbConnectHelper.GetParameterNameFormat(providerName)
        Tracer = New DbConnectTrace()
    End Sub

    Friend Sub New(providerName As String, connectionString As String, connectionName As String)
        MyClass.New(providerName, connectionString)
        _ConnectionName = connectionName
    End Sub

    '####################################################################################################
    '### Methods
    '####################################################################################################
    Public Overrides Function ToString() As String
        ' Provider and connection string joined by a semicolon, e.g. provider P and string S give
        ' "P;S".
        Return ProviderName & ";" & ConnectionString
    End Function

    '####################################################################################################
    '### Execute DML Statement 
    '####################################################################################################
    Friend Function [ExecuteNonQuery](commandText As String, useTransaction As Boolean) As Boolean
        ' An empty command returns False before Execute runs, so LastMessage and LastStatus keep
        ' the previous call's values.
        If String.IsNullOrEmpty(commandText) Then Return False
        Dim context As Object = Nothing
        ' With neither callback passed, Execute falls through to command.ExecuteNonQuery; the
        ' throwaway context only fills the ByRef parameter.
        Return Execute(Of Object)(Nothing, context, commandText, useTransaction, Nothing, Nothing)
    End Function

    Friend Function [ExecuteNonQuery](commandText As String, useTransaction As Boolean, parameters As IEnumerable(Of DbParameter)) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        Dim context As Object = Nothing
        Return Execute(Of Object)(Nothing, context, commandText, useTransaction, Nothing, parameters)
    End Function

    '####################################################################################################
    '### Execute Scalar Statement 
    '####################################################################################################
    Friend Function [ExecuteScalar](commandText As String, ByRef context As Object) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        ' The scalar processor goes in as the command callback, so the first column of the first
        ' row lands in context; scalar calls never use a transaction.
        Return Execute(Of Object)(AddressOf ExecuteScalarProcessor(Of Object), context, commandText, False, Nothing, Nothing)
    End Function

    Friend Function [ExecuteScalar](commandText As String, ByRef context As Object, parameters As IEnumerable(Of DbParameter)) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        Return Execute(Of Object)(AddressOf ExecuteScalarProcessor(Of Object), context, commandText, False, Nothing, parameters)
    End Function

    Private Sub ExecuteScalarProcessor(Of T)(command As DbCommand, ByRef context As T)
        Tracer.StartTrace(command)
        ' CType throws when the value cannot become T, and Execute turns that into a False result
        ' with the message logged.
        context = CType(command.ExecuteScalar(), T)
    End Sub

    '####################################################################################################
    '### Execute ExecuteReader Statement
    '####################################################################################################
    Friend Delegate Sub DbDataReaderProcessor(Of T)(dataReader As DbDataReader, ByRef context As T)
    ''' <summary>
    ''' The reader callback must copy what it needs into context, because Execute closes the reader
    ''' and the connection as soon as it returns.
    ''' </summary>
    Friend Function [ExecuteReader](Of T)(commandText As String, useTransaction As Boolean, processor As DbDataReaderProcessor(Of T), ByRef context As T) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        If processor Is Nothing Then Return False
        Return Execute(Of T)(Nothing, context, commandText, useTransaction, processor, Nothing)
    End Function

    Friend Function [ExecuteReader](Of T)(commandText As String, useTransaction As Boolean, processor As DbDataReaderProcessor(Of T), ByRef context As T, parameters As IEnumerable(Of DbParameter)) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        If processor Is Nothing Then Return False
        Return Execute(Of T)(Nothing, context, commandText, useTransaction, processor, parameters)
    End Function

    '####################################################################################################
    '### Execute ExecuteCommand
    '####################################################################################################
    Friend Delegate Sub DbCommandProcessor(Of T)(command As DbCommand, ByRef context As T)
    ''' <summary>
    ''' Unlike the other entry points, empty commandText is not rejected, so the callback gets a
    ''' command prepared with whatever text was given.
    ''' </summary>
    Friend Function [ExecuteCommand](Of T)(commandText As String, useTransaction As Boolean, processor As DbCommandProcessor(Of T), ByRef context As T) As Boolean
        If processor Is Nothing Then Return False
        Return Execute(Of T)(processor, context, commandText, useTransaction, Nothing, Nothing)
    End Function

    Friend Function [ExecuteCommand](Of T)(commandText As String, useTransaction As Boolean, processor As DbCommandProcessor(Of T), ByRef context As T, parameters As IEnumerable(Of DbParameter)) As Boolean
        If processor Is Nothing Then Return False
        Return Execute(Of T)(processor, context, commandText, useTransaction, Nothing, parameters)
    End Function

    '####################################################################################################
    '### Depends Execution
    '####################################################################################################
    Private Function [Execute](Of T)(processor As DbCommandProcessor(Of T), ByRef context As T, commandText As String, useTransaction As Boolean, dataReaderProcessor As DbDataReaderProcessor(Of T), parameters As IEnumerable(Of DbParameter)) As Boolean
        ' Reset first so a successful call never reports an earlier failure.
        LastMessage = Nothing
        LastStatus = DbExecuteStatus.Ok
        Dim command As DbCommand = Nothing

        Try
            ' This trace covers creating and opening the connection and ends at
            ' FinishTrace(Nothing); if no connection comes back, the call returns False with
            ' whatever DbConnectHelper left in LastMessage and LastStatus.
            Tracer.StartTrace(Environment.NewLine & "Opening connection")
            ' ---- Create a new connection
            If Connection Is Nothing Then Connection = DbConnectHelper.CreateDbConnection(ProviderName, ConnectionString, ConnectionTimeout, LastMessage, LastStatus)
            ' ---- Check for a valid connection
            If Connection Is Nothing Then Return False
            ' ---- Create a command and set the pending connection
            command = Connection.CreateCommand()
            command.Connection = Connection
            ' ---- Open the Sql connection to be used
            Try
                If Connection.State = ConnectionState.Closed Then Connection.Open()
            Catch wEx As Exception
                ' A failed open disposes and forgets the connection, so the next Execute builds a
                ' fresh one; the outer Finally then finds Connection Nothing and skips closing.
                If Connection IsNot Nothing Then Connection.Dispose()
                Connection = Nothing
                LastMessage = String.Format(Globalization.CultureInfo.InvariantCulture, "Connection opening Exception: {0}", wEx.Message)
                Return False
            End Try
            ' ---- Set the command timeout
            If CommandTimeout <> -1 AndAlso IsCommandTimeoutSupported Then command.CommandTimeout = CommandTimeout
            Tracer.FinishTrace(Nothing)

            Try
                ' ---- If the use request a transaction we need to begin it
                If useTransaction Then command.Transaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                ' ---- Set the properties to the dbCommand object
                DbConnectHelper.PrepareCommand(command, commandText, parameters)
                Tracer.StartTrace(command)
                ' ---- Call the CallBack
                If processor IsNot Nothing Then
                    ' A command callback wins over a reader callback; the plain ExecuteNonQuery
                    ' runs only when neither is given.
                    processor.Invoke(command, context)
                ElseIf dataReaderProcessor IsNot Nothing Then
                    Dim dr As DbDataReader = Nothing

                    Try
                        dr = command.ExecuteReader(CommandBehavior.Default)
                        DbConnectHelper.FetchRefCursor(command, dr)
                        dataReaderProcessor.Invoke(dr, context)
                    Finally
                        ' The reader is closed even when the callback throws, and before the
                        ' commit or rollback.
                        If dr IsNot Nothing Then dr.Close()
                    End Try
                Else
                    command.ExecuteNonQuery()

                End If
                ' Commit happens only when the callback or statement finished without throwing;
                ' any exception skips it and reaches the rollback below.
                If command.Transaction IsNot Nothing Then command.Transaction.Commit()
                Return True

            Catch cEx As Exception
                ' Appends to any earlier text and trims, so an empty LastMessage leaves no leading
                ' space; the text includes the command and its parameter values.
                LastMessage = (LastMessage & " " & FormatExecuteException(cEx, command)).Trim()
                If command.Transaction IsNot Nothing Then command.Transaction.Rollback()
                Trace.WriteLine("DbSqlConnect.Execute Exception: " & LastMessage)
                Return False
            Finally
                ' Runs on success and failure alike, ending the command trace and disposing the
                ' transaction after commit or rollback.
                Tracer.FinishTrace(command)
                If command.Transaction IsNot Nothing Then command.Transaction.Dispose()
            End Try

        Catch weEx As Exception
            LastMessage = (LastMessage & " " & String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", weEx.Message)).Trim()
            Return False

        Finally
            ' The command is per call, but the connection object is kept and only closed, so each
            ' Execute opens and closes it once.
            If command IsNot Nothing Then command.Dispose()
            If Connection IsNot Nothing AndAlso Connection.State <> ConnectionState.Closed Then Connection.Close()
        End Try
    End Function

    Friend Shared Function FormatExecuteException([ex] As Exception, command As DbCommand) As String
        If command IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.CommandText) Then
            ' Example: a failing command with one parameter gives "Execute exception: message", a
            ' newline, then "CommandText: " with the text and one line per parameter.
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message) & Environment.NewLine & String.Format(Globalization.CultureInfo.InvariantCulture, "CommandText: {0}", GetLogCommandText(command))
        End If
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)
    End Function

    Friend Shared Function GetLogCommandText(command As DbCommand) As String
        If command Is Nothing Then Return Nothing
        If command.Parameters.Count = 0 Then Return command.CommandText
        Dim sb As New Text.StringBuilder()

        For Each p As DbParameter In command.Parameters
            sb.AppendLine()
            ' One line per parameter as name (DbType) = value, with DBNull written as NULL, e.g.
            ' @id (Int32) = 5.
            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} ({1}) = {2}", p.ParameterName, p.DbType, If(IsDBNull(p.Value), "NULL", p.Value))
        Next

        Return command.CommandText & sb.ToString()
    End Function


End Class
End Namespace
