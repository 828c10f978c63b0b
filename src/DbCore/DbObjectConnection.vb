' Holds the parts of a database connection (provider, server, database, file name, credentials,
' provider-specific options and web-service fields), parses them out of a connection string and
' rebuilds connection strings from them. SetConnectionString is the parsing entry point: it picks
' a provider through DbProviders, then either keeps the raw string or splits it into the
' individual properties with ParseDbConnectionString. The two connection-string getters and the
' ServerKey, DatabaseKey and ServerDatabaseKey getters cache their results in private fields, and
' ResetConnectionString clears those fields when a property reports a change outside
' SetConnectionString. NotifyPropertyChanged holds back per-property events while a connection
' string is being applied and then replays each distinct name once. Shared helpers classify
' servers and URLs as local and compare two connections by server, database or full string.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Text

Namespace DbCore

    ''' <summary>
    ''' Component string setters turn an empty string into Nothing and notify only when the value
    ''' really changes, so reassigning the same value neither raises events nor drops the cached
    ''' strings and keys.
    ''' </summary>
    Friend Class DbObjectConnection
        Implements INotifyPropertyChanged

#Region " NotifyPropertyChanged "

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Names of properties changed while ConnectionStringChanging is True; it is filled only
        ''' when a handler is attached and is flushed by the ExcelConnectionString notification that
        ''' SetConnectionString sends at its end.
        ''' </summary>
        Private ReadOnly DelayedEvents As New List(Of String)

        ''' <summary>
        ''' Each change notification also invalidates the derived connection strings and keys,
        ''' except a notification for one of the two connection strings themselves. Inside
        ''' SetConnectionString events are queued instead of raised. Outside it, every component
        ''' change is followed by events for ExcelConnectionString and DatabaseConnectionString, so
        ''' a bound view re-reads both.
        ''' </summary>
        Protected Sub NotifyPropertyChanged(propertyName As String)
            If PropertyChangedEvent Is Nothing Then
                ' With no handler attached only the cache invalidation matters. It is skipped
                ' during SetConnectionString, which may have just stored the raw string in the
                ' caches on purpose.
                If Not ConnectionStringChanging AndAlso Not String.Equals(propertyName, NameOf(ExcelConnectionString), StringComparison.Ordinal) AndAlso Not String.Equals(propertyName, NameOf(DatabaseConnectionString), StringComparison.Ordinal) Then
                    ResetConnectionString()
                End If
            ElseIf ConnectionStringChanging Then
                ' No reset happens here. The caches that SetConnectionString filled from the raw
                ' string must survive until it finishes.
                DelayedEvents.Add(propertyName)
            ElseIf String.Equals(propertyName, NameOf(ExcelConnectionString), StringComparison.Ordinal) Then
                ' Replays queued names in first-seen order, each only once. For example, Server,
                ' Database, Server is raised as Server then Database.
                Dim names = New HashSet(Of String)()
                For Each item In DelayedEvents
                    If Not names.Contains(item) Then
                        names.Add(item)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(item))
                    End If
                Next
                ' The queue is emptied before the two summary events are raised, so a handler that
                ' changes another property starts with an empty queue.
                DelayedEvents.Clear()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ExcelConnectionString)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DatabaseConnectionString)))
            Else
                ' A DatabaseConnectionString notification must not clear the caches.
                ' SetConnectionString sends it right after the ExcelConnectionString flush, and a
                ' reset there would discard a raw string stored for an unknown or web provider.
                If Not String.Equals(propertyName, NameOf(DatabaseConnectionString), StringComparison.Ordinal) Then
                    ResetConnectionString()
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ExcelConnectionString)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DatabaseConnectionString)))
            End If
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Starts with the not-initialized provider so Provider-dependent getters such as Database
        ''' and FileName have a provider to query before any connection string is set.
        ''' </summary>
        Friend Sub New()
            _Provider = DbProviders.NotInitializedProvider
        End Sub

        ''' <summary>
        ''' CurrentDirectory is the base that FullFileName and GetFullFileName use to resolve a bare
        ''' file name.
        ''' </summary>
        Friend Sub New(currentDirectory As String)
            _Provider = DbProviders.NotInitializedProvider
            _CurrentDirectory = currentDirectory
        End Sub

        ''' <summary>
        ''' _Provider is still Nothing here; SetConnectionString assigns it through the Provider
        ''' setter after resetting the properties.
        ''' </summary>
        Friend Sub New(providerName As String, connectionString As String)
            SetConnectionString(providerName, connectionString)
        End Sub

#End Region

#Region " ConnectionString - DatabaseConnectionString "

        ''' <summary>
        ''' Clears every lazily built value: both connection strings and the three keys. Their
        ''' getters rebuild them on the next read from the current properties.
        ''' </summary>
        Private Sub ResetConnectionString()
            _ExcelConnectionString = Nothing
            _DatabaseConnectionString = Nothing
            _ServerKey = Nothing
            _DatabaseKey = Nothing
            _ServerDatabaseKey = Nothing
        End Sub

        ''' <summary>
        ''' Resets each component to its empty state and authentication to Windows. The setters run
        ''' normally, so each real change is queued as an event by NotifyPropertyChanged.
        ''' </summary>
        Private Sub ResetConnectionProperties()
            Server = Nothing
            Database = Nothing
            FileName = Nothing
            UserName = Nothing
            Authentication = AuthenticationType.WindowsAuthentication
            Password = Nothing
            Encrypt = False
            Trust = False
            CodePage = Nothing
            Specific = Nothing
            ServiceUrl = Nothing
            [Type] = Nothing
            Version = Nothing
            Accept = Nothing
            UserAgent = Nothing
        End Sub

        ''' <summary>
        ''' Lazy caches. Nothing or empty means rebuild on the next read. SetConnectionString may
        ''' also fill them directly with the raw input string.
        ''' </summary>
        Private _ExcelConnectionString As String, _DatabaseConnectionString As String

        Public Property ExcelConnectionString As String
            Get
                ' The string is built from the properties only when the cache is empty. After
                ' SetConnectionString has stored a raw string, that string is returned unchanged
                ' until some property changes.
                If String.IsNullOrEmpty(_ExcelConnectionString) Then
                    If _Provider.ProviderType = DbProviderType.GaltarioWeb Then
                        _ExcelConnectionString = ConnectionStringBuilder.WebConnectionString(_Provider, ServiceUrl, [Type], Version, Accept, UserAgent)
                    Else
                        Dim excelFileName = FileName
                        ' For file-based server types, a bare name with no backslash or colon,
                        ' such as "data.mdb", is passed as typed. A name with a path goes through
                        ' FullFileName. For other server types FileName is used as is.
                        Select Case _Provider.ServerType
                            Case DbServerType.Access, DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel
                                If String.IsNullOrEmpty(FileName) OrElse FileName?.IndexOfAny(New Char() {"\"c, ":"c}) < 0 Then
                                    excelFileName = FileName
                                Else
                                    excelFileName = FullFileName
                                End If
                        End Select
                        _ExcelConnectionString = ConnectionStringBuilder.ExcelConnectionString(_Provider, Server, Database, excelFileName, UserName, Password, Specific, Encrypt, Trust)
                    End If
                End If
                Return _ExcelConnectionString
            End Get
            Set
                ' Assigning an empty value falls back to the current provider's default connection
                ' string. Any other value is parsed with the provider detected from the string
                ' itself.
                If String.IsNullOrEmpty(Value) Then
                    SetConnectionString(Provider.ProviderName, Provider.DefaultConnectionString)
                Else
                    SetConnectionString(Nothing, Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Not cached: it is rebuilt from Provider on each read. ToString returns it.
        ''' </summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Return MakeConnectionString(Provider)
            End Get
        End Property

        ''' <summary>
        ''' Built for DatabaseProvider, which may be a substitute for Provider, and cached until the
        ''' next reset.
        ''' </summary>
        Public ReadOnly Property DatabaseConnectionString As String
            Get
                If String.IsNullOrEmpty(_DatabaseConnectionString) Then
                    _DatabaseConnectionString = MakeConnectionString(DatabaseProvider)
                End If
                Return _DatabaseConnectionString
            End Get
        End Property

        Public Property UnifiedDatabaseConnectionString As String
            Get
                Return ExcelConnectionString
            End Get
            Set(value As String)
                ' Splits an optional provider prefix off the value. "OLEDB;" and "ODBC;" are
                ' stripped and map to the OleDb and Odbc providers. "Provider=" implies OleDb, and
                ' "Driver=" or "Dsn=" imply Odbc, with the value kept whole.
                Dim providerName As String = Nothing
                If Not String.IsNullOrEmpty(value) Then
                    If value.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
                        providerName = "System.Data.OleDb"
                        value = value.Substring(6)
                    ElseIf value.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                        providerName = "System.Data.Odbc"
                        value = value.Substring(5)
                    ElseIf value.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                        providerName = "System.Data.OleDb"
                    ElseIf value.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
                        providerName = "System.Data.Odbc"
                    ElseIf value.StartsWith("Dsn=", StringComparison.OrdinalIgnoreCase) Then
                        providerName = "System.Data.Odbc"
                    Else
                        ' Any other value takes the text before its first semicolon as the
                        ' provider name. For example, "X;Server=a" gives provider "X" and string
                        ' "Server=a". A value without a semicolon, or starting with one, keeps a
                        ' Nothing provider name.
                        Dim index = value.IndexOf(";")
                        If index > 0 Then
                            providerName = value.Substring(0, index)
                            value = value.Substring(index + 1)
                        End If
                    End If
                End If
                SetConnectionString(providerName, value)
            End Set
        End Property

        ''' <summary>
        ''' Passes the current components to ConnectionStringBuilder for the given provider. Web
        ''' providers reuse ExcelConnectionString instead.
        ''' </summary>
        Private Function MakeConnectionString(provider As DbProvider) As String

            If provider.ProviderType = DbProviderType.GaltarioWeb Then
                Return ExcelConnectionString
            End If

            ' When the configured provider is a NuoDbOdbc DSN, server and database always come
            ' from the DSN. The user name falls back to the DSN's own only when none is set.
            If _Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso _Provider.ProviderClassType = DbProviderClassType.Dsn Then
                Dim dsnServer = _Provider.DsnServer
                Dim dsnDatabase = _Provider.DsnDatabase
                Dim dsnUserName = If(String.IsNullOrEmpty(UserName), _Provider.DsnUserName, UserName)
                Dim dsnPassword = Password
                Return ConnectionStringBuilder.DatabaseConnectionString(provider, dsnServer, dsnDatabase, FullFileName, dsnUserName, dsnPassword, Specific, Encrypt, Trust)
            End If

            ' Specific is sent only to the configured provider itself. When DatabaseProvider has
            ' substituted another provider, it is replaced with Nothing, so terms parsed for one
            ' driver don't reach the other.
            If provider Is _Provider Then
                Return ConnectionStringBuilder.DatabaseConnectionString(provider, Server, Database, FullFileName, UserName, Password, Specific, Encrypt, Trust)
            End If

            Return ConnectionStringBuilder.DatabaseConnectionString(provider, Server, Database, FullFileName, UserName, Password, Nothing, Encrypt, Trust)

        End Function

        ''' <summary>
        ''' True only while SetConnectionString runs. NotifyPropertyChanged uses it to queue events
        ''' and to keep the caches intact.
        ''' </summary>
        Private ConnectionStringChanging As Boolean = False

        ''' <summary>
        ''' Order matters here. The caches are cleared first, the flag is raised before the
        ''' properties are reset so their events queue, and the provider is resolved from the
        ''' string. Afterwards one of four paths fills the components. The flag is cleared in
        ''' Finally, but the two closing notifications run only if no exception escaped.
        ''' </summary>
        Friend Sub SetConnectionString(providerName As String, connectionString As String)

            ResetConnectionString()
            ConnectionStringChanging = True
            ResetConnectionProperties()

            Try

                Provider = DbProviders.GetProvider(providerName, connectionString)

                ' An empty string, or one equal to the provider name such as "System.Data.Odbc",
                ' carries no settings. Only authentication is adjusted, to SqlPassword, for
                ' servers that take a password but not integrated security.
                If String.IsNullOrEmpty(connectionString) OrElse String.Equals(Provider.ProviderName, connectionString, StringComparison.Ordinal) Then
                    If Not _Provider.Server.IsIntegratedSecuritySupported AndAlso _Provider.Server.IsPasswordSupported Then
                        Authentication = AuthenticationType.SqlPassword
                    End If

                Else

                    ' For an unknown server type the string is not parsed. It is stored as both
                    ' cached strings so the getters return it verbatim.
                    If _Provider.ServerType = DbServerType.Unknown Then
                        _ExcelConnectionString = connectionString
                        _DatabaseConnectionString = connectionString
                    ElseIf _Provider.ProviderType = DbProviderType.GaltarioWeb Then
                        If _Provider.Server.IsIntegratedSecurityByDefault Then
                            Authentication = AuthenticationType.WindowsAuthentication
                        Else
                            Authentication = AuthenticationType.SqlPassword
                        End If
                        ServiceUrl = DbConnectionStrings.GetStringValue(connectionString, "Data Source=")
                        [Type] = DbConnectionStrings.GetStringValue(connectionString, "Type=")
                        Version = DbConnectionStrings.GetNullableInteger(connectionString, "Version=")
                        Accept = DbConnectionStrings.GetStringValue(connectionString, "Accept=")
                        UserAgent = DbConnectionStrings.GetStringValue(connectionString, "UserAgent=")
                        _ExcelConnectionString = connectionString
                        _DatabaseConnectionString = connectionString
                    ElseIf _Provider.ProviderType = DbProviderType.GaltarioText Then
                        FileName = DbConnectionStrings.Server(connectionString)
                        CodePage = DbConnectionStrings.CodePage(connectionString)
                        Dim sb As New StringBuilder()
                        For Each optionName In New String() {"FirstRow=", "DateFormat="}
                            Dim value = DbConnectionStrings.GetStringValue(connectionString, optionName)
                            If Not String.IsNullOrEmpty(value) Then
                                If sb.Length > 0 Then
                                    sb.Append(";"c)
                                End If
                                sb.Append(optionName)
                                sb.Append(value)
                            End If
                        Next
                        Specific = sb.ToString()
                        _ExcelConnectionString = connectionString
                        _DatabaseConnectionString = connectionString
                    Else
                        ' Every other provider is parsed term by term. The caches stay empty, so
                        ' both connection strings are rebuilt from the parsed components on their
                        ' next read.
                        ParseDbConnectionString(Provider, connectionString)
                    End If
                End If

            Finally

                ' Cleared even when parsing throws, so later property changes notify normally
                ' again.
                ConnectionStringChanging = False

            End Try

            ' With a handler attached, this flushes the queued events and then announces both
            ' strings. The second call announces them again without clearing the caches.
            NotifyPropertyChanged(NameOf(ExcelConnectionString))
            NotifyPropertyChanged(NameOf(DatabaseConnectionString))

        End Sub

        ''' <summary>
        ''' Parses the string with the provider's own DbConnectionStringBuilder and maps recognised
        ''' keys onto the properties. Unrecognised keys that differ from the builder's defaults go
        ''' into Specific. If no builder can be made or loading the string fails, helper functions
        ''' read the basic values from the raw text instead. Later steps fill gaps and move values
        ''' into FileName for file-only servers.
        ''' </summary>
        Friend Sub ParseDbConnectionString(provider As DbProvider, connectionString As String)
            Dim providerName = provider.ProviderName
            Dim builder As DbConnectionStringBuilder = Nothing
            Dim defaultValues As New Dictionary(Of String, Object)
            Try
                ' A missing provider assembly is recorded in DbLastExecuteStatus. Parsing then
                ' takes the raw-text path below instead of failing.
                Dim factory = DynamicAssemblyLoader.GetFactory(provider.ProviderName, DbLastExecuteStatus.LastMessage)
                If factory Is Nothing Then
                    DbLastExecuteStatus.LastStatus = DbExecuteStatus.ProviderNotInstalled
                Else
                    builder = factory.CreateConnectionStringBuilder()
                End If

                If builder IsNot Nothing Then
                    ' For ODBC-style providers the builder is first loaded with the provider's
                    ' default string, so the defaults captured next include those terms. Terms the
                    ' user merely repeats are then not copied into Specific.
                    Select Case provider.ProviderClassType
                        Case DbProviderClassType.Odbc, DbProviderClassType.NativeClient, DbProviderClassType.OdbcNative
                            builder.ConnectionString = provider.DefaultConnectionString
                    End Select
                    For Each key In builder.Keys
                        defaultValues(CStr(key)) = builder(CStr(key))
                    Next
                    ' Strips the same prefixes that the UnifiedDatabaseConnectionString setter
                    ' recognises, plus "<providerName>;". The builder sees only key=value pairs.
                    If connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
                        builder.ConnectionString = connectionString.Substring(6)
                    ElseIf connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                        builder.ConnectionString = connectionString.Substring(5)
                    ElseIf connectionString.StartsWith(providerName & ";", StringComparison.OrdinalIgnoreCase) Then
                        builder.ConnectionString = connectionString.Substring(providerName.Length + 1)
                    Else
                        builder.ConnectionString = connectionString
                    End If
                End If

            Catch ex As Exception

                ' Any failure, such as a builder rejecting the string's syntax, discards the
                ' builder so the raw-text fallback is used.
                builder = Nothing

            End Try

            '        SqlServerOdbc11
            ' PROVIDER=MSDASQL;DRIVER={ODBC Driver 11 for SQL Server};SERVER=localhost;DATABASE=database;UID=sa;PWD=;Encrypt=no

            Dim serverPort As String = Nothing

            ' Data source is held back because its meaning depends on the provider. It becomes
            ' Server or FileName in the gap-filling steps below.
            Dim dataSource As String = Nothing
            ' Set when the string states authentication explicitly. The inference further down is
            ' then skipped.
            Dim authSet = False

            If builder IsNot Nothing Then
                Dim specificBuilder As New StringBuilder
                Dim dbValue As Object = Nothing, defaultValue As Object = Nothing
                For Each key As String In builder.Keys
                    ' Some builders list keys with spaces but store them without, so both
                    ' spellings are tried before a key is skipped.
                    If (builder.TryGetValue(key, dbValue) OrElse builder.TryGetValue(key.Replace(" ", ""), dbValue)) Then
                        ' Matching is on the lower-cased key, so "SERVER" and "Server" are treated
                        ' alike.
                        Select Case key.ToLowerInvariant()

                            Case "data source"
                                dataSource = CStr(dbValue)

                            Case "server", "hostname", "location", "host", "account"
                                Server = CStr(dbValue)

                            ' DBQ names the file for DBF, FoxPro, Excel and CSV servers. For every
                            ' other server type it is taken as the server.
                            Case "dbq"
                                Select Case provider.ServerType
                                    Case DbServerType.DBF, DbServerType.FoxPro
                                        FileName = CStr(dbValue)
                                    Case DbServerType.Excel
                                        FileName = CStr(dbValue)
                                    Case DbServerType.CSV
                                        FileName = CStr(dbValue)
                                    Case Else
                                        Server = CStr(dbValue)
                                End Select

                            Case "port"
                                serverPort = CStr(dbValue)

                            Case "database", "initial catalog", "db"
                                Database = CStr(dbValue)

                            Case "initial file name", "attachdbfilename"
                                FileName = CStr(dbValue)

                            ' Any explicit integrated-security flag decides between Windows and
                            ' password authentication and blocks the later inference.
                            Case "integrated security", "trusted_connection"
                                If DbConnectionStrings.GetBooleanValue(CStr(dbValue)) Then
                                    Authentication = AuthenticationType.WindowsAuthentication
                                Else
                                    Authentication = AuthenticationType.SqlPassword
                                End If
                                authSet = True

                            ' An unrecognised authentication value leaves Authentication as it
                            ' was, but still counts as explicitly set.
                            Case "authentication"
                                If dbValue IsNot Nothing Then
                                    Dim val = GetAuthentication(dbValue.ToString())
                                    If val.HasValue Then
                                        Authentication = val.Value
                                    End If
                                End If
                                authSet = True

                            Case "uid", "user id", "userid", "user", "uic", "username"
                                UserName = CStr(dbValue)

                            Case "pwd", "password"
                                Password = CStr(dbValue)

                            Case "codepage"
                                CodePage = CStr(dbValue)

                            Case "encrypt"
                                Encrypt = DbConnectionStrings.GetBooleanValue(CStr(dbValue))

                            Case "trustservercertificate"
                                Trust = DbConnectionStrings.GetBooleanValue(CStr(dbValue))

                            Case "service_name", "provider", "driver", "dsn"
                                ' ignore fields
                            Case Else
                                ' Kept only if the key has no default, exactly one side is
                                ' Nothing, or the text differs. For example, a timeout of 30
                                ' against a default of 15 gives "Timeout=30". A value containing a
                                ' semicolon is wrapped in double quotes so the term stays one
                                ' piece.
                                If Not defaultValues.TryGetValue(key, defaultValue) OrElse (dbValue Is Nothing) <> (defaultValue Is Nothing) OrElse CStr(dbValue) <> CStr(defaultValue) Then
                                    If specificBuilder.Length > 0 Then
                                        specificBuilder.Append(";"c)
                                    End If
                                    If dbValue IsNot Nothing AndAlso CStr(dbValue).IndexOf(";"c) >= 0 Then
                                        specificBuilder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}=""{1}""", key, dbValue)
                                    Else
                                        specificBuilder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}={1}", key, dbValue)
                                    End If
                                End If

                        End Select

                    End If
                Next
                If specificBuilder.Length > 0 Then
                    Specific = specificBuilder.ToString()
                End If

                ' Re-reading from the raw string overrides the Encrypt and Trust values that the
                ' loop took from the builder.
                Encrypt = DbConnectionStrings.Encrypt(connectionString)
                Trust = DbConnectionStrings.Trust(connectionString)

            Else

                ' Raw-text fallback. Server, database and file name are filled by the gap-filling
                ' steps below.
                UserName = DbConnectionStrings.UserName(connectionString)
                Password = DbConnectionStrings.Password(connectionString)
                CodePage = DbConnectionStrings.CodePage(connectionString)
                Encrypt = DbConnectionStrings.Encrypt(connectionString)
                Trust = DbConnectionStrings.Trust(connectionString)

                serverPort = DbConnectionStrings.Port(connectionString)

            End If

            ' Server is filled only for providers that support one. Data source is taken only when
            ' a database was also named; otherwise the server value is read from the raw string.
            If String.IsNullOrEmpty(Server) AndAlso provider.Server.IsServerSupported Then
                If Not String.IsNullOrEmpty(dataSource) AndAlso Not String.IsNullOrEmpty(Database) Then
                    Server = dataSource
                Else
                    Server = DbConnectionStrings.Server(connectionString)
                End If
            End If

            ' A database-less, file-less result tries the raw string. Then, for providers without
            ' a server, the held-back data source becomes the file name.
            If String.IsNullOrEmpty(Database) AndAlso String.IsNullOrEmpty(FileName) Then
                Database = DbConnectionStrings.Database(connectionString)
                FileName = DbConnectionStrings.FileName(connectionString)
                If String.IsNullOrEmpty(FileName) AndAlso Not String.IsNullOrEmpty(dataSource) AndAlso Not provider.Server.IsServerSupported Then
                    FileName = dataSource
                End If
            End If

            ' Without an explicit setting, Windows authentication is chosen when the string asks
            ' for integrated security. It is also chosen when the server defaults to it and
            ' neither user name nor password was given. Everything else gets SqlPassword.
            If Not authSet Then
                If _Provider.Server.IsIntegratedSecuritySupported Then
                    ' Backing fields are read here because the UserName and Password getters
                    ' return Nothing under Windows authentication, which would hide parsed
                    ' credentials.
                    If DbConnectionStrings.IntegratedSecurity(connectionString) OrElse (_Provider.Server.IsIntegratedSecurityByDefault AndAlso String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password)) Then
                        Authentication = AuthenticationType.WindowsAuthentication
                    Else
                        Authentication = AuthenticationType.SqlPassword
                    End If
                Else
                    Authentication = AuthenticationType.SqlPassword
                End If
            End If

            If Not String.IsNullOrEmpty(serverPort) Then
                ' The port is merged into the stored server with the provider's delimiter. Writing
                ' _Server directly bypasses the setter, so no notification is raised for it.
                _Server = DbConnectionStrings.AddPort(_Server, serverPort, _Provider.Server.PortDelimiter)
            End If

            ' Web-service fields never apply to a parsed database string, so leftovers from an
            ' earlier connection are cleared.
            ServiceUrl = Nothing
            [Type] = Nothing
            Version = Nothing
            Accept = Nothing
            UserAgent = Nothing

            ' For file-only servers, a value that landed in Server is moved to FileName. _Server
            ' is cleared directly, without notification.
            If _Provider.Server.IsFileNameSupported AndAlso Not _Provider.Server.IsServerSupported AndAlso String.IsNullOrEmpty(_FileName) AndAlso Not String.IsNullOrEmpty(_Server) Then
                FileName = _Server
                _Server = Nothing
            End If

            ' The same move applies to a database name when the server has no databases. The
            ' backing field is read because the Database getter returns Nothing for such servers.
            If _Provider.Server.IsFileNameSupported AndAlso Not _Provider.Server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(_FileName) AndAlso Not String.IsNullOrEmpty(_Database) Then
                FileName = _Database
                _Database = Nothing
            End If

        End Sub

#Region " SqlOleDb "

        Friend Shared Property DefaultChangeSqlOleDbToNet As Boolean

        Friend Property AllowChangeSqlOleDbToNet As Boolean = True

        ''' <summary>
        ''' The substitution happens only when both the shared default and this instance allow it.
        ''' An SQLOLEDB provider ID maps to the SqlServerNet provider, and NuoDbOdbc maps to
        ''' NuoDbNet when that provider exists. Otherwise the configured provider is returned.
        ''' </summary>
        Friend ReadOnly Property DatabaseProvider As DbProvider
            Get
                If AllowChangeSqlOleDbToNet AndAlso DefaultChangeSqlOleDbToNet Then
                    If Provider.ProviderID.IndexOf("Provider=SQLOLEDB", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return DbProviders.SqlServerNetProvider
                    End If
                    If Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso DbProviders.NuoDbNetProvider IsNot Nothing Then
                        Return DbProviders.NuoDbNetProvider
                    End If
                End If
                Return _Provider
            End Get
        End Property

#End Region

        Private _Provider As DbProvider
        Friend Property Provider As DbProvider
            Get
                Return _Provider
            End Get
            Set(value As DbProvider)
                ' A Nothing value is replaced with DbProviders.GetProvider(Nothing), so _Provider
                ' is not left Nothing by this setter.
                If Not DbProvider.Equals(_Provider, value) Then
                    _Provider = If(value, DbProviders.GetProvider(Nothing))
                    NotifyPropertyChanged(NameOf(Provider))
                    ' Provider-specific options belong to the old provider, so they are cleared
                    ' after the change is announced.
                    Specific = Nothing
                End If
            End Set
        End Property

        Private _Server As String
        Public Property Server As String
            Get
                Return _Server
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If _Server <> value Then
                    _Server = value
                    NotifyPropertyChanged(NameOf(Server))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads fall back to the DSN's server when none is set explicitly. Writes go straight to
        ''' Server.
        ''' </summary>
        Public Property ActualServer As String
            Get
                If Not String.IsNullOrEmpty(_Server) Then
                    Return _Server
                End If
                If Provider.IsDsn Then
                    Return Provider.DsnServer
                End If
                Return Nothing
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                Server = value
            End Set
        End Property

        Private _Database As String
        Public Property Database As String
            Get
                ' The getter hides the stored name for servers without databases, but _Database
                ' keeps it. Switching back to a provider that supports databases shows it again.
                If Not _Provider.Server.IsDatabaseSupported Then
                    Return Nothing
                End If
                Return _Database
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_Database, value, StringComparison.Ordinal) Then
                    _Database = value
                    NotifyPropertyChanged(NameOf(Database))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like ActualServer: the explicit database wins, then the DSN's. Servers without databases
        ''' always give Nothing.
        ''' </summary>
        Public Property ActualDatabase As String
            Get
                If Not _Provider.Server.IsDatabaseSupported Then
                    Return Nothing
                End If
                If Not String.IsNullOrEmpty(_Database) Then
                    Return _Database
                End If
                If Provider.IsDsn Then
                    Return Provider.DsnDatabase
                End If
                Return Nothing
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                Database = value
            End Set
        End Property

        Private _FileName As String
        Public Property FileName As String
            Get
                ' Hidden, not cleared, for servers without file names, in the same way as
                ' Database.
                If Not _Provider.Server.IsFileNameSupported Then
                    Return Nothing
                End If
                Return _FileName
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_FileName, value, StringComparison.Ordinal) Then
                    _FileName = value
                    NotifyPropertyChanged(NameOf(FileName))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Base directory for resolving relative file names in FullFileName.
        ''' </summary>
        Private _CurrentDirectory As String
        Friend Property CurrentDirectory As String
            Get
                Return _CurrentDirectory
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_CurrentDirectory, value, StringComparison.Ordinal) Then
                    _CurrentDirectory = value
                    NotifyPropertyChanged(NameOf(CurrentDirectory))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Spaces and quotes are removed and case is ignored, so "Active Directory Password" and
        ''' "ActiveDirectoryPassword" both map to ActiveDirectoryPassword. Windows authentication is
        ''' never returned, and any unrecognised text gives Nothing.
        ''' </summary>
        Friend Shared Function GetAuthentication(value As String) As AuthenticationType?
            If value Is Nothing Then
                Return Nothing
            End If
            Select Case value.Replace(" ", "").Replace("""", "").ToLowerInvariant()
                Case "activedirectorypassword"
                    Return AuthenticationType.ActiveDirectoryPassword
                Case "activedirectoryintegrated"
                    Return AuthenticationType.ActiveDirectoryIntegrated
                Case "sqlpassword"
                    Return AuthenticationType.SqlPassword
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' True only for SQL Server reached through SqlServerNet, SqlServerNetCore or
        ''' SqlServerOdbc13.
        ''' </summary>
        Friend ReadOnly Property IsActiveDirectoryAuthenticationSupported() As Boolean
            Get
                Return Provider.ServerType = DbServerType.SqlServer AndAlso (Provider.ProviderType = DbProviderType.SqlServerNet OrElse Provider.ProviderType = DbProviderType.SqlServerNetCore OrElse Provider.ProviderType = DbProviderType.SqlServerOdbc13)
            End Get
        End Property

        Friend Enum AuthenticationType
            ''' <summary>
            ''' As the first member, WindowsAuthentication is the value of a new instance's
            ''' _Authentication.
            ''' </summary>
            WindowsAuthentication
            SqlPassword
            ActiveDirectoryPassword
            ActiveDirectoryIntegrated
        End Enum

        Private _Authentication As AuthenticationType
        Friend Property Authentication As AuthenticationType
            Get
                Return _Authentication
            End Get
            Set(value As AuthenticationType)
                If Not _Authentication = value Then
                    _Authentication = value
                    NotifyPropertyChanged(NameOf(Authentication))
                End If
            End Set
        End Property

        ''' <summary>
        ''' A DSN's recorded authentication overrides the instance value when GetAuthentication
        ''' recognises it. Writes always set Authentication.
        ''' </summary>
        Public Property ActualAuthentication As AuthenticationType
            Get
                If Provider.IsDsn Then
                    Dim auth = GetAuthentication(Provider.DsnAuthentication)
                    If auth.HasValue Then
                        Return auth.Value
                    End If
                End If
                Return Authentication
            End Get
            Set(value As AuthenticationType)
                Authentication = value
            End Set
        End Property

        ''' <summary>
        ''' Runs after UserName or Password changes and keeps authentication consistent with the
        ''' credentials. Clearing both switches SqlPassword to Windows where integrated security
        ''' exists. Setting either one while on Windows switches to SqlPassword where passwords are
        ''' supported. Active Directory modes are left alone.
        ''' </summary>
        Private Sub SetAuthentication()
            If String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password) Then
                If _Authentication = AuthenticationType.SqlPassword AndAlso Provider.Server.IsIntegratedSecuritySupported Then
                    Authentication = AuthenticationType.WindowsAuthentication
                End If
            ElseIf _Authentication = AuthenticationType.WindowsAuthentication AndAlso Provider.Server.IsPasswordSupported Then
                Authentication = AuthenticationType.SqlPassword
            End If
        End Sub

        Private _UserName As String
        Public Property UserName As String
            Get
                ' Credentials are hidden, not erased, under Windows and Active Directory
                ' integrated authentication. _UserName keeps the value for a later switch back.
                If _Authentication = AuthenticationType.WindowsAuthentication OrElse _Authentication = AuthenticationType.ActiveDirectoryIntegrated Then
                    Return Nothing
                End If
                Return _UserName
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_UserName, value, StringComparison.Ordinal) Then
                    _UserName = value
                    NotifyPropertyChanged(NameOf(UserName))
                    ' Called only after the change is announced, so a resulting authentication
                    ' change raises its own event next.
                    SetAuthentication()
                End If
            End Set
        End Property

        Private _Password As String
        Public Property Password As String
            Get
                If _Authentication = AuthenticationType.WindowsAuthentication OrElse _Authentication = AuthenticationType.ActiveDirectoryIntegrated Then
                    Return Nothing
                End If
                Return _Password
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_Password, value, StringComparison.Ordinal) Then
                    _Password = value
                    NotifyPropertyChanged(NameOf(Password))
                    SetAuthentication()
                End If
            End Set
        End Property

        Private _Encrypt As Boolean
        Public Property Encrypt As Boolean
            Get
                Return _Encrypt
            End Get
            Set(value As Boolean)
                If Not _Encrypt = value Then
                    _Encrypt = value
                    NotifyPropertyChanged(NameOf(Encrypt))
                End If
            End Set
        End Property

        Private _Trust As Boolean
        Public Property Trust As Boolean
            Get
                Return _Trust
            End Get
            Set(value As Boolean)
                If Not _Trust = value Then
                    _Trust = value
                    NotifyPropertyChanged(NameOf(Trust))
                End If
            End Set
        End Property

        Private _CodePage As String
        Public Property CodePage As String
            Get
                Return _CodePage
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not String.Equals(_CodePage, value, StringComparison.Ordinal) Then
                    _CodePage = value
                    NotifyPropertyChanged(NameOf(CodePage))
                End If
            End Set
        End Property

        Private _Specific As String
        Public Property Specific As String
            Get
                ' The stored options are returned after GetSpecific has synchronised them with
                ' CodePage and authentication, so the getter can differ from what was assigned.
                Return GetSpecific(Provider, _Specific)
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If Not _Specific = value Then
                    _Specific = value
                    NotifyPropertyChanged(NameOf(Specific))
                    Dim codePageText As String = Nothing
                    ' A CodePage term inside the options also updates CodePage, which keeps the
                    ' two consistent for GetSpecific.
                    If DbConnectionStrings.ContainsTerm(value, "CodePage=", codePageText) Then
                        CodePage = codePageText
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property DatabaseSpecific() As String
            Get
                Return GetSpecific(DatabaseProvider, _Specific)
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the options for a given provider. The CodePage term is rewritten from CodePage,
        ''' or removed when it is empty. Active Directory modes get an Authentication term in front.
        ''' </summary>
        Private Function GetSpecific(provider As DbProvider, specific As String) As String

            If Not String.IsNullOrEmpty(CodePage) Then
                specific = DbConnectionStrings.ChangeTermValue(specific, "CodePage=", CodePage, True)
            Else
                specific = DbConnectionStrings.RemoveTerm(specific, "CodePage=")
            End If

            ' The separator is added only when options remain. For example, with nothing left,
            ' ActiveDirectoryIntegrated under SqlServerOdbc13 gives exactly
            ' "Authentication=ActiveDirectoryIntegrated".
            Dim separator As String = If(String.IsNullOrEmpty(specific), "", ";")

            Select Case Authentication
                Case AuthenticationType.ActiveDirectoryPassword
                    ' SqlServerOdbc13 gets the mode name without spaces; every other provider gets
                    ' the spaced form.
                    If provider.ProviderType = DbProviderType.SqlServerOdbc13 Then
                        Return "Authentication=ActiveDirectoryPassword" & separator & specific
                    Else
                        Return "Authentication=Active Directory Password" & separator & specific
                    End If
                Case AuthenticationType.ActiveDirectoryIntegrated
                    If provider.ProviderType = DbProviderType.SqlServerOdbc13 Then
                        Return "Authentication=ActiveDirectoryIntegrated" & separator & specific
                    Else
                        Return "Authentication=Active Directory Integrated" & separator & specific
                    End If
                Case Else
                    Return specific
            End Select

        End Function

        Private _AuthData As Object
        Property AuthData As Object
            Get
                Return _AuthData
            End Get
            Set(value As Object)
                _AuthData = value
            End Set
        End Property

        Private _IsOData As Boolean
        Public ReadOnly Property IsOData As Boolean
            Get
                Return _IsOData
            End Get
        End Property

        Private _IsDBGate As Boolean
        Public ReadOnly Property IsDBGate() As Boolean
            Get
                Return _IsDBGate
            End Get
        End Property

        Private _ServiceUrl As String
        Public Property ServiceUrl As String
            Get
                Return _ServiceUrl
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If _ServiceUrl <> value Then
                    _ServiceUrl = value
                    NotifyPropertyChanged(NameOf(ServiceUrl))
                End If
            End Set
        End Property

        Private _Type As String
        Public Property [Type] As String
            Get
                Return _Type
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If _Type <> value Then
                    _Type = value
                    ' Both flags are derived here, case-insensitively, and have no setters of
                    ' their own, so Type is their only source.
                    _IsOData = String.Equals(_Type, "odata", StringComparison.OrdinalIgnoreCase)
                    _IsDBGate = String.Equals(_Type, "dbgate", StringComparison.OrdinalIgnoreCase)
                    NotifyPropertyChanged(NameOf([Type]))
                End If
            End Set
        End Property

        Private _Version As Integer?
        Public Property Version As Integer?
            Get
                Return _Version
            End Get
            Set(value As Integer?)
                ' Object.Equals on the nullables treats two Nothing values as equal, so clearing
                ' an empty Version raises no event.
                If Not Equals(_Version, value) Then
                    _Version = value
                    NotifyPropertyChanged(NameOf(Version))
                End If
            End Set
        End Property

        Private _Accept As String
        Public Property Accept As String
            Get
                Return _Accept
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If _Accept <> value Then
                    _Accept = value
                    NotifyPropertyChanged(NameOf(Accept))
                End If
            End Set
        End Property

        Private _UserAgent As String
        Public Property UserAgent As String
            Get
                Return _UserAgent
            End Get
            Set(value As String)
                If String.Equals(value, String.Empty) Then
                    value = Nothing
                End If
                If _UserAgent <> value Then
                    _UserAgent = value
                    NotifyPropertyChanged(NameOf(UserAgent))
                End If
            End Set
        End Property

        Friend Property DbFormatLoadQuery As String

        Friend Property DbFormatSaveQuery As String

        ''' <summary>
        ''' Checked in order: a server that can't save to the database fails at once. A required
        ''' server fails when neither Server nor the DSN names one. Integrated authentication or a
        ''' DSN then passes. Otherwise a needed user name and a required password must be present.
        ''' </summary>
        Friend ReadOnly Property IsServerCredentialsOk() As Boolean
            Get
                Dim providerServer = Provider.Server
                If Not providerServer.IsSaveToDB Then
                    Return False
                End If
                If providerServer.IsServerSupported AndAlso String.IsNullOrEmpty(Server) AndAlso providerServer.IsServerRequired AndAlso String.IsNullOrEmpty(Provider.DsnServer) Then
                    Return False
                End If
                If providerServer.IsIntegratedSecuritySupported AndAlso (Authentication = AuthenticationType.WindowsAuthentication OrElse Authentication = AuthenticationType.ActiveDirectoryIntegrated) Then
                    Return True
                End If
                If Provider.IsDsn Then
                    Return True
                End If
                If providerServer.IsUserNameSupported AndAlso String.IsNullOrEmpty(UserName) Then
                    Return False
                End If
                If providerServer.IsPasswordSupported AndAlso providerServer.IsPasswordRequired AndAlso String.IsNullOrEmpty(Password) Then
                    Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Requires valid server credentials first, then a database or file name according to what
        ''' the server supports. A DSN database counts only where databases are supported.
        ''' </summary>
        Friend ReadOnly Property IsDatabaseCredentialsOk() As Boolean
            Get
                If Not IsServerCredentialsOk Then
                    Return False
                End If
                If Not _Provider.Server.IsDatabaseSupported AndAlso Not _Provider.Server.IsFileNameSupported Then
                    Return True
                End If
                If _Provider.Server.IsDatabaseSupported AndAlso _Provider.Server.IsFileNameSupported Then
                    Return Not String.IsNullOrEmpty(Database) OrElse Not String.IsNullOrEmpty(FileName) OrElse Not String.IsNullOrEmpty(Provider.DsnDatabase)
                End If
                If _Provider.Server.IsDatabaseSupported Then
                    Return Not String.IsNullOrEmpty(Database) OrElse Not String.IsNullOrEmpty(Provider.DsnDatabase)
                End If
                If _Provider.Server.IsFileNameSupported Then
                    Return Not String.IsNullOrEmpty(FileName)
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Uses ActualServer, so a DSN's server is also recognised.
        ''' </summary>
        Friend ReadOnly Property IsSqlAzure() As Boolean
            Get
                Dim serverName = ActualServer
                If String.IsNullOrEmpty(serverName) Then
                    Return False
                End If
                Return DbConnectHelper.IsAzureDatabase(serverName)
            End Get
        End Property

        Friend Shared Function IsLocalhostUrl(url As String) As Boolean
            If String.IsNullOrEmpty(url) Then
                Return False
            ElseIf Not DbObjectConnection.StartsAsUrl(url) Then
                Return False
            ElseIf url.IndexOf("https://localhost/", StringComparison.Ordinal) >= 0 OrElse
                url.IndexOf("http://localhost/", StringComparison.Ordinal) >= 0 OrElse
                url.IndexOf("https://127.0.0.1/", StringComparison.Ordinal) >= 0 OrElse
                url.IndexOf("http://127.0.0.1/", StringComparison.Ordinal) >= 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Friend Shared Function StartsAsUrl(value As String) As Boolean

            If String.IsNullOrEmpty(value) OrElse (7 > value.Length) Then
                Return False
            Else
                Return value(6) = "/"c AndAlso value(0) = "h"c AndAlso value(1) = "t"c AndAlso value(2) = "t"c AndAlso value(3) = "p"c AndAlso ((value(4) = "s"c AndAlso value.Length > 7 AndAlso value(5) = ":"c AndAlso value(7) = "/"c) OrElse (value(4) = ":"c AndAlso value(5) = "/"c))
            End If

        End Function

        Friend Shared Function IsLocalhostServer(server As String) As Boolean
            If String.IsNullOrEmpty(server) Then
                Return False
            End If
            If server.StartsWith(".", StringComparison.Ordinal) Then
                If server.Equals(".", StringComparison.Ordinal) OrElse server.StartsWith(".\", StringComparison.Ordinal) Then
                    Return True
                End If
            End If
            If server.StartsWith("localhost", StringComparison.Ordinal) Then
                If server.Equals("localhost", StringComparison.Ordinal) OrElse server.StartsWith("localhost\", StringComparison.Ordinal) OrElse server.StartsWith("localhost;", StringComparison.Ordinal) OrElse server.StartsWith("localhost:", StringComparison.Ordinal) Then
                    Return True
                End If
            End If
            If server.StartsWith("127.0.0.1", StringComparison.Ordinal) Then
                If server.Equals("127.0.0.1", StringComparison.Ordinal) OrElse server.StartsWith("127.0.0.1\", StringComparison.Ordinal) OrElse server.StartsWith("127.0.0.1;", StringComparison.Ordinal) OrElse server.StartsWith("127.0.0.1:", StringComparison.Ordinal) Then
                    Return True
                End If
            End If
            If server.StartsWith("np:\\.\pipe\", StringComparison.Ordinal) OrElse server.StartsWith("(localdb)\", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' A server name, including a DSN's, decides first. The service URL is checked only when
        ''' there is no server.
        ''' </summary>
        Friend ReadOnly Property IsLocalhost As Boolean
            Get
                Dim serverName = ActualServer
                If Not String.IsNullOrEmpty(serverName) Then
                    Return DbObjectConnection.IsLocalhostServer(serverName)
                End If
                If Not String.IsNullOrEmpty(ServiceUrl) Then
                    Return DbObjectConnection.IsLocalhostUrl(ServiceUrl)
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Azure names are lower-cased. Otherwise the order is the explicit server, then the
        ''' service URL, then the DSN server; the last line returns the empty or Nothing server.
        ''' </summary>
        Public ReadOnly Property ServerDisplayName As String
            Get
                If IsSqlAzure Then
                    Return LCase(ActualServer)
                End If
                If Not String.IsNullOrEmpty(_Server) Then
                    Return _Server
                End If
                If Not String.IsNullOrEmpty(_ServiceUrl) Then
                    Return _ServiceUrl
                End If
                If Provider.ProviderClassType = DbProviderClassType.Dsn Then
                    Return Provider.DsnServer
                End If
                ' Reached only when _Server is empty and the provider is not a DSN.
                Return _Server
            End Get
        End Property

        Public ReadOnly Property DatabaseOrFileName As String
            Get
                If Not String.IsNullOrEmpty(Database) Then
                    Return Database
                End If
                If Not String.IsNullOrEmpty(FileName) Then
                    Return FileName
                End If
                If Provider.ProviderClassType = DbProviderClassType.Dsn Then
                    Return Provider.DsnDatabase
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the server has no file names or none is set; otherwise the name is resolved
        ''' against CurrentDirectory.
        ''' </summary>
        Public ReadOnly Property FullFileName As String
            Get
                If Not _Provider.Server.IsFileNameSupported OrElse String.IsNullOrEmpty(_FileName) Then
                    Return Nothing
                End If
                Return GetFullFileName(CurrentDirectory, _FileName)
            End Get
        End Property

        ''' <summary>
        ''' "." or ".\" means the directory itself, so "C:\data" gives "C:\data\". A name with a
        ''' pipe, a name with its own directory part, or an empty directory is returned unchanged.
        ''' Otherwise "C:\data" and "a.mdb" give "C:\data\a.mdb".
        ''' </summary>
        Friend Shared Function GetFullFileName(directory As String, fileName As String) As String
            If String.IsNullOrEmpty(fileName) Then
                Return Nothing
            End If
            If fileName = "." OrElse fileName = ".\" Then
                Return directory & "\"
            End If
            If String.IsNullOrEmpty(directory) OrElse (fileName.IndexOf("|"c) >= 0) OrElse Not String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(fileName)) Then
                Return fileName
            End If
            ' A backslash is appended first when missing, so Path.Combine always joins onto a
            ' directory with a trailing separator.
            If directory.EndsWith("\", StringComparison.Ordinal) Then
                Return System.IO.Path.Combine(directory, fileName)
            Else
                Return System.IO.Path.Combine(directory & "\", fileName)
            End If
        End Function

        Private _DatabaseKey As String
        Friend ReadOnly Property DatabaseKey As String
            Get
                ' Cached even when it is String.Empty, because the check is for Nothing only.
                ' ResetConnectionString sets it back to Nothing.
                If _DatabaseKey IsNot Nothing Then
                    Return _DatabaseKey
                End If
                If Not String.IsNullOrEmpty(_Database) AndAlso _Provider.Server.IsDatabaseSupported Then
                    ' Names containing a dot are quoted, so "sales.db" becomes "\"sales.db\"" and
                    ' its dot is not read as a separator in ServerDatabaseKey.
                    _DatabaseKey = If(_Database.IndexOf("."c) >= 0, """" & _Database & """", _Database)
                ElseIf Not String.IsNullOrEmpty(_FileName) AndAlso _Provider.Server.IsFileNameSupported Then
                    Dim shortName As String
                    ' Path.GetFileName can throw ArgumentException for some path text; the whole
                    ' stored name is then used.
                    Try
                        shortName = Path.GetFileName(_FileName)
                    Catch ex As ArgumentException
                        shortName = _FileName
                    End Try
                    _DatabaseKey = If(shortName.IndexOf("."c) >= 0, """" & shortName & """", shortName)
                ElseIf IsOData Then
                    ' The OData and DBGate keys are fixed names and are returned without being
                    ' cached.
                    Return "OData"
                ElseIf IsDBGate Then
                    Return "DBGate"
                Else
                    _DatabaseKey = String.Empty
                End If
                Return _DatabaseKey
            End Get
        End Property

#End Region

        Public Overrides Function ToString() As String
            Return ConnectionString
        End Function

        Private _ServerKey As String
        ''' <summary>
        ''' SQL Server keys are the server up to its first semicolon, e.g. "srv;x" gives "srv". A
        ''' DSN with no server gives "&lt;server type name&gt;.&lt;provider ID&gt;", and OData gives
        ''' the type name plus the service URL. Every other case gives the type name plus the server
        ''' prefix.
        ''' </summary>
        Friend ReadOnly Property ServerKey As String
            Get
                If Not String.IsNullOrEmpty(_ServerKey) Then
                    Return _ServerKey
                End If
                If _Provider.ServerType = DbServerType.SqlServer AndAlso Not String.IsNullOrEmpty(_Server) Then
                    _ServerKey = If(Server.IndexOf(";"c) < 0, Server, Server.Substring(0, Server.IndexOf(";"c)))
                ElseIf _Provider.IsDsn AndAlso String.IsNullOrEmpty(_Server) Then
                    _ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", _Provider.Server.ServerTypeName, _Provider.ProviderID)
                ElseIf _Provider.ServerType = DbServerType.OData Then
                    _ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", _Provider.Server.ServerTypeName, _ServiceUrl)
                Else
                    _ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", _Provider.Server.ServerTypeName, If(String.IsNullOrEmpty(Server) OrElse Server.IndexOf(";"c) < 0, Server, Server.Substring(0, Server.IndexOf(";"c))))
                End If
                Return _ServerKey
            End Get
        End Property

        Private _ServerDatabaseKey As String
        Friend ReadOnly Property ServerDatabaseKey As String
            Get
                If Not String.IsNullOrEmpty(_ServerDatabaseKey) Then
                    Return _ServerDatabaseKey
                End If
                ' Joins the two keys with a dot. For example, "srv" and "sales" give "srv.sales".
                ' It is cached until ResetConnectionString clears it.
                _ServerDatabaseKey = ServerKey & "." & DatabaseKey
                Return _ServerDatabaseKey
            End Get
        End Property

        ''' <summary>
        ''' Two Nothing values count as equal and one Nothing as different. Otherwise the server
        ''' types must match and the server names must be equal, ignoring case.
        ''' </summary>
        Friend Shared Function ServerEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
            If objA Is Nothing AndAlso objB Is Nothing Then
                Return True
            End If
            If objA Is Nothing OrElse objB Is Nothing Then
                Return False
            End If
            Return objA.Provider.ServerType = objB.Provider.ServerType AndAlso String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function DatabaseEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
            If objA Is Nothing AndAlso objB Is Nothing Then
                Return True
            End If
            If objA Is Nothing OrElse objB Is Nothing Then
                Return False
            End If
            ' The database is compared only when objA's provider supports databases. Otherwise
            ' matching servers are enough.
            Return objA.Provider.ServerType = objB.Provider.ServerType AndAlso String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase) AndAlso (Not objA.Provider.Server.IsDatabaseSupported OrElse String.Equals(objA.Database, objB.Database, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Shared Function ConnectionEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
            If objA Is Nothing AndAlso objB Is Nothing Then
                Return True
            End If
            If objA Is Nothing OrElse objB Is Nothing Then
                Return False
            End If
            ' Compares the complete cached or rebuilt connection strings, ignoring case in every
            ' part, credentials included.
            Return String.Equals(objA.ExcelConnectionString, objB.ExcelConnectionString, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
