' Hands out DbConnection objects and shares them between callers that ask for the same provider
' and connection string, tracking how many callers currently hold each one. CreateDbConnection
' registers or reuses a shared connection, OpenConnection opens it with limited retries, and
' CloseConnection releases one holder. Both dictionaries change only under ConnectionLock and must
' stay in step. While KeepConnectionOpened is True, released connections stay registered with a
' zero count until the flag is cleared.
Imports System.Data.Common

Namespace DbCore
    Friend NotInheritable Class DbConnectionManager
        Private ReadOnly Shared ConnectionLock As New Object()
        ''' <summary>
        ''' Keyed by provider name, a NUL character and the connection string, compared ignoring
        ''' case, so two strings that differ only in letter case share one connection.
        ''' </summary>
        Private ReadOnly Shared ConnectionsByStrings As New Dictionary(Of String, DbConnection)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Reverse map from a connection to its holder count and its key in ConnectionsByStrings.
        ''' </summary>
        Private ReadOnly Shared Connections As New Dictionary(Of DbConnection, ConnectionData)
        Private Shared _KeepConnectionOpened As Boolean = False

        Friend Shared Property KeepConnectionOpened As Boolean
            Get
                Return _KeepConnectionOpened
            End Get
            Set
                _KeepConnectionOpened = Value
                ' Turning the flag off releases connections whose holders all left while it was
                ' on. Turning it on closes nothing.
                If Not Value Then CloseSharedConnections()
            End Set
        End Property

        Private Class ConnectionData
            Public Property Count As Integer
            Public Property ConnectionStringID As String

            Sub New(ihs_ConnectionStringID As String)
                ConnectionStringID = ihs_ConnectionStringID
                Count = 1
            End Sub

            Sub AddCount()
                Count += 1
            End Sub

            Sub DecCount()
                Count -= 1
            End Sub
        End Class

        ''' <summary>
        ''' Unshared connections are created directly and never registered. CloseConnection then
        ''' just closes them.
        ''' </summary>
        Friend Shared Function CreateDbConnection(providerName As String, connectionString As String, connectionTimeout As Integer, canShare As Boolean, ByRef message As String, ByRef status As DbExecuteStatus) As DbConnection
            ' нет общего доступа
            If Not canShare Then
                Return DbConnectHelper.CreateDbConnection(providerName, connectionString, connectionTimeout, message, status)
            End If

            ' пробуем получить новое подключение из созданных ранее
            Dim connectionStringID = providerName & vbNullChar & connectionString
            Dim connection As DbConnection = Nothing

            ' добавляем подключение в список реквизиторов, при создании нового
            SyncLock ConnectionLock
                If Not ConnectionsByStrings.TryGetValue(connectionStringID, connection) Then
                    ' не получилось - пробуем создать новое
                    connection = DbConnectHelper.CreateDbConnection(providerName, connectionString, connectionTimeout, message, status)

                    ' On failure nothing is registered, and message and status come from the
                    ' helper.
                    If connection Is Nothing Then Return connection
                    ConnectionsByStrings(connectionStringID) = connection
                    Connections(connection) = New ConnectionData(connectionStringID)
                Else
                    ' A reused connection leaves message and status unchanged and raises its
                    ' holder count, for example from 1 to 2.
                    Connections(connection).AddCount()
                End If
            End SyncLock

            Return connection
        End Function

        ''' <summary>
        ''' Tries to open the connection until it is open. Some failures change the connection and
        ''' try again, and the rest report through message and status.
        ''' </summary>
        Friend Shared Function OpenConnection(providerType As DbProviderType, connection As DbConnection, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean, ByRef message As String, ByRef status As DbExecuteStatus) As Boolean
            ' Each of these flags allows its vendor-code retry only once, so the loop cannot spin
            ' forever on the same error.
            Dim retryCheckTimeOut As Boolean = True, retryRollback As Boolean = True

            ' A connection that is already open skips the loop and returns True.
            Do Until connection.State = ConnectionState.Open
                Try
                    connection.Open()
                    status = DbExecuteStatus.Ok
                    message = Nothing
                    Return True
                Catch ex As InvalidOperationException
                    ' провайдер не установлен
                    message = ex.Message
                    status = DbExecuteStatus.ProviderNotInstalled

                    ' закрытие подключения, если надо
                    If connection.State = ConnectionState.Connecting Then connection.Close()
                    Return False
                Catch ex As FormatException
                    ' строка подключения задана неверно
                    If ex.Message.IndexOf("xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx", StringComparison.Ordinal) > 0 AndAlso
                            connection.GetType().Name = "MySqlConnection" Then
                        ' руками прописываем необходимую опцию подключения
                        If connection.State = ConnectionState.Open Then
                            Return True
                        Else
                            ' The option is appended and the loop retries the open with the
                            ' changed string.
                            connection.ConnectionString &= ";old guids=true"
                        End If
                    Else
                        DbSqlException.ProcessException(ex, providerType, True, message, status)
                        ' Exceptions that ProcessException could not classify are rethrown to the
                        ' caller.
                        If status = DbExecuteStatus.UnhandledException Then Throw

                        Return False
                    End If
                Catch ex As Exception
                    DbSqlException.ProcessException(ex, providerType, True, message, status)
                    If status = DbExecuteStatus.EncryptionNotSupported Then
                        ' The ByRef flag is cleared only when the helper actually changed the
                        ' connection, so the caller learns the setting was dropped and this retry
                        ' cannot repeat.
                        If encrypt AndAlso DbConnectHelper.CorrectConnectionEncrypt(connection) Then
                            encrypt = False
                            Continue Do
                        End If
                    End If
                    If status = DbExecuteStatus.CertificateNotTrusted Then
                        If trustServerCertificate AndAlso DbConnectHelper.CorrectConnectionCertificate(connection) Then
                            trustServerCertificate = False
                            Continue Do
                        End If
                    End If

                    If retryCheckTimeOut Then
                        ' A match at the very start of the message is not counted, because the
                        ' result must be greater than zero.
                        If message?.IndexOf("VendorCode: 390114") > 0 Then
                            retryCheckTimeOut = False
                            Continue Do
                        End If
                    End If

                    If retryRollback Then
                        If message?.IndexOf("VendorCode: 390111") > 0 Then
                            retryRollback = False
                            Continue Do
                        End If
                    End If

                    If status = DbExecuteStatus.UnhandledException Then Throw

                    Return False
                End Try
            Loop
            Return True
        End Function

        ''' <summary>
        ''' A shared connection is closed only when its last holder releases it. For example, with
        ''' two holders the first call drops the count from 2 to 1, and the second removes it and
        ''' closes it.
        ''' </summary>
        Friend Shared Sub CloseConnection(connection As DbConnection)
            If connection Is Nothing Then Exit Sub
            Dim data As ConnectionData = Nothing

            SyncLock ConnectionLock
                If Connections.TryGetValue(connection, data) Then
                    ' With KeepConnectionOpened set, the count can fall to 0 while the connection
                    ' stays registered and open for reuse.
                    If KeepConnectionOpened OrElse data.Count > 1 Then
                        Connections(connection).DecCount()
                        Exit Sub
                    Else
                        ConnectionsByStrings.Remove(data.ConnectionStringID)
                        Connections.Remove(connection)
                    End If
                End If
            End SyncLock

            ' Closing happens outside the lock, after the connection has already left both
            ' dictionaries.
            Select Case connection.State
                Case ConnectionState.Executing, ConnectionState.Fetching, ConnectionState.Open
                    connection.Close()
                Case Else

            End Select
        End Sub

        Private Shared Sub CloseSharedConnections()
            Dim closingConnections As New List(Of DbConnection)

            SyncLock ConnectionLock
                ' Enumerates a snapshot because entries are removed from Connections inside the
                ' loop.
                For Each connectionItem In Connections.ToArray()
                    If connectionItem.Value.Count = 0 Then
                        closingConnections.Add(connectionItem.Key)
                        ConnectionsByStrings.Remove(connectionItem.Value.ConnectionStringID)
                        Connections.Remove(connectionItem.Key)
                    End If
                Next
            End SyncLock

            ' Connections are closed after the lock is released, so other callers are not blocked
            ' while they close.
            For i As Integer = 0 To closingConnections.Count - 1
                If closingConnections.Item(i).State <> ConnectionState.Closed Then closingConnections.Item(i).Close()
            Next
            closingConnections.Clear()
        End Sub
    End Class
End Namespace
