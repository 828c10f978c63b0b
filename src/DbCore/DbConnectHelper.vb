' Builds, adjusts and repairs ADO.NET connection strings and commands for many data providers.
' Providers are recognised by invariant provider name, by connection or reader type name, or by
' text inside the connection string. CreateDbConnection is the main entry: it resolves a factory,
' then passes the string through ExpandEnvironmentVariables, PrepareConnectionStringTimeout and
' PrepareConnectionString, and falls back to the unprepared string when the provider rejects the
' changes. The Correct... functions edit a live connection's string after a failure and return
' True so the caller can retry. The command helpers fill in text and parameters, add Oracle output
' parameters, run a session preamble, turn a returned PostgreSQL refcursor into a FETCH, and
' format commands and exceptions for messages. Shared state is limited to the set of connection
' strings that refused READ COMMITTED, the cached IANA time zone and the ExecuteExceptionFormat
' pattern.
Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks

Namespace DbCore

    Friend NotInheritable Class DbConnectHelper

        ''' <summary>
        ''' Exact connection strings for which BeginTransaction(ReadCommitted) threw in
        ''' SetTransaction, compared case-sensitively by the default string comparer. Later calls
        ''' with the same string go straight to the provider's default isolation level. The set is
        ''' shared by all callers, and no member of this class removes entries.
        ''' </summary>
        Private Shared ReadOnly ConnectionStringsWithoutReadCommitted As New HashSet(Of String)

        ''' <summary>
        ''' Host-name suffixes checked by IsAzureDatabase; a connection string that contains any of
        ''' them, in any case, counts as an Azure SQL database.
        ''' </summary>
        Friend Shared ReadOnly AzureDatabaseEndPoints() As String = {".database.windows.net", ".database.chinacloudapi.cn", ".database.cloudapi.de", ".database.usgovcloudapi.net"}
        ''' <summary>
        ''' Keys searched in this order by GetConnectionStringDatabase and
        ''' ReplaceConnectionStringDatabase, so 'Initial Catalog=' wins when both keys appear.
        ''' </summary>
        Private Shared ReadOnly DatabaseTerms() As String = {"Initial Catalog=", "Database="}

        ''' <summary>
        ''' Characters that end an Oracle parameter name found by GetOracleOutParameterName, such as
        ''' the ')' in ':cur);'.
        ''' </summary>
        Private Shared ReadOnly ParameterNameStopChars() As Char = {")"c, " "c, ";"c}

        ''' <summary>
        ''' Every member is Shared; the private constructor stops instances from being created.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " Connection "

        ''' <summary>
        ''' Adds provider-specific defaults to a connection string, each only when its key is not
        ''' already present. The test is a case-insensitive substring search, so a value the user
        ''' supplied is kept. A null input becomes an empty string, so the first added term then
        ''' starts the string without a leading ';'. Provider names not listed get no changes, and
        ''' every path ends with ExpandEnvironmentVariables.
        ''' </summary>
        Friend Shared Function PrepareConnectionString(providerName As String, connectionString As String) As String

            If String.IsNullOrEmpty(connectionString) Then
                connectionString = String.Empty
            End If

            Select Case providerName

                ' Example: 'Data Source=a.db' becomes 'Data Source=a.db;Fail If
                ' Missing=true;Foreign Keys=true'.
                Case "System.Data.SQLite"

                    If connectionString.IndexOf("Fail If Missing=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "Fail If Missing=true")
                    End If
                    If connectionString.IndexOf("Foreign Keys=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "Foreign Keys=true")
                    End If

                Case "MySqlConnector"

                    ' Either of the two zero-date keys counts as the user's choice;
                    ' AllowZeroDateTime=True is added only when neither appears.
                    If connectionString.IndexOf("AllowZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                        connectionString.IndexOf("ConvertZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "AllowZeroDateTime=True")
                    End If

                Case "MySql.Data.MySqlClient"

                    If connectionString.IndexOf("CharacterSet=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' Replacement not available (only "utf8" UTF-8 Unicode)
                        connectionString = AddConnectionStringValue(connectionString, "CharacterSet=utf8mb4") ' UTF-8 Unicode (BMP and supplementary characters)
                    End If
                    If connectionString.IndexOf("CheckParameters=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' It set default check (true) parameters before and CommandBuilder.DeriveParameters does not work then
                        connectionString = AddConnectionStringValue(connectionString, "CheckParameters=false")
                    End If
                    If connectionString.IndexOf("AllowUserVariables=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "AllowUserVariables=true")
                    End If

                    ' MySql.Data check string:
                    ' ConnectionString Contains "Allow Zero Datetime=True\0\0\0\0".
                    ' ConnectionString Contains "Convert Zero Datetime=True\0\0\0\0".

                    If connectionString.IndexOf("AllowZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                        connectionString.IndexOf("ConvertZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "AllowZeroDateTime=True")
                    End If

                ' For ODBC the driver is recognised from text in the connection string, tested in
                ' this order: PostgreSQL, MySql, IBM DB2, SQLite3. Only the first match is
                ' adjusted. The 'IBM DB2' and 'SQLite3' tests are case-sensitive, unlike the first
                ' two.
                Case "System.Data.Odbc"

                    If connectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' In a 32-bit process the 64-bit driver names are mapped to their plain
                        ' forms, so 'PostgreSQL Unicode(x64)' becomes 'PostgreSQL Unicode'. The
                        ' '(x64)' test is case-sensitive and needs the match after the first
                        ' character.
                        If connectionString.IndexOf("(x64)", StringComparison.Ordinal) > 0 AndAlso
                            Not Environment.Is64BitProcess Then

                            connectionString = connectionString.Replace("Unicode(x64)", "Unicode").Replace("ANSI(x64)", "ANSI")
                        End If

                    ElseIf connectionString.IndexOf("MySql", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        If connectionString.IndexOf("Option=", StringComparison.OrdinalIgnoreCase) < 0 Then
                            connectionString = AddConnectionStringValue(connectionString, "Option=67108864") ' MYSQL_OPT_FAST=(1 << 26)
                        End If

                    ElseIf connectionString.IndexOf("IBM DB2", StringComparison.Ordinal) >= 0 Then
                        If connectionString.IndexOf("PATCH2=", StringComparison.OrdinalIgnoreCase) < 0 Then
                            connectionString = AddConnectionStringValue(connectionString, "PATCH2=15") ' SQL_CA2_RETURN_CATALOG_NAME_IN_SEARCH (1) + SQL_CA2_SIGNED_FLOATING_POINT_TO_INT64 (2) SQL_CA2_CAST_NUMERIC_TO_CHAR_WITHIN_UNION (4) + SQL_CA2_READ_UNCOMMITTED (8)
                        End If

                    ElseIf connectionString.IndexOf("SQLite3", StringComparison.Ordinal) >= 0 Then
                        If connectionString.IndexOf("FKSupport=", StringComparison.OrdinalIgnoreCase) < 0 Then
                            connectionString = AddConnectionStringValue(connectionString, "FKSupport=true")
                        End If

                    End If

                Case "System.Data.OleDb"

                    ' For the Oracle OLE DB provider, PLSQLRSet goes inside Extended Properties
                    ' rather than as a top-level key; AddExtendedPropertiesValue merges it with
                    ' any existing value.
                    If connectionString.IndexOf("OraOLEDB.Oracle", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                    connectionString.IndexOf("PLSQLRSet") < 0 Then

                        connectionString = AddExtendedPropertiesValue(connectionString, "PLSQLRSet=true")
                    End If

                ' No adjustments are made for this provider; it only reaches the final
                ' environment-variable expansion.
                Case "NuoDb.Data.Client"

                Case "System.Data.SqlServerCe.4.0"

                    If connectionString.IndexOf("Max Database Size=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        connectionString = AddConnectionStringValue(connectionString, "Max Database Size=4091")
                    End If

            End Select

            ' Each call expands only the first %NAME% pair. CreateDbConnection has already
            ' expanded once before calling this, so 'Data Source=%A%\%B%' gets both names replaced
            ' when both variables are set and A's value holds no '%'.
            Return ExpandEnvironmentVariables(connectionString)
        End Function

        ''' <summary>
        ''' Appends a connection-timeout key in seconds unless one is present; a timeout of zero or
        ''' less leaves the string unchanged, which is how CreateDbConnection's -1 default skips
        ''' this step. The key name depends on the provider, and the number is written with the
        ''' invariant culture after a ';'. Example: 'Host=h' with Npgsql and 15 gives
        ''' 'Host=h;Timeout=15'.
        ''' </summary>
        Friend Shared Function PrepareConnectionStringTimeout(providerName As String, connectionString As String, connectionTimeout As Integer) As String

            Dim result1 As String = connectionString

            If connectionTimeout <= 0 Then
                Return connectionString
            End If

            Dim connectionTimeoutName As String

            Select Case providerName
                ' ODBC accepts either spelling, so both are checked before 'Connect Timeout=' is
                ' added, and the result is returned at once.
                Case "System.Data.Odbc"
                    If result1.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                        result1.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) < 0 Then

                        result1 = String.Format(CultureInfo.InvariantCulture, "{0};{1}{2}",
                                result1, "Connect Timeout=", connectionTimeout)
                    End If
                    Return result1

                Case "System.Data.OleDb"
                    ' OLE DB strings that mention Oracle after the first character use 'Connect
                    ' Timeout='; all others use 'Connection Timeout='.
                    If result1.IndexOf("Oracle", StringComparison.OrdinalIgnoreCase) > 0 Then
                        connectionTimeoutName = "Connect Timeout="
                    Else
                        connectionTimeoutName = "Connection Timeout="
                    End If

                Case "Npgsql"
                    connectionTimeoutName = "Timeout="

                Case "IBM.Data.DB2"
                    connectionTimeoutName = "ConnectTimeout="

                ' Only this exact provider name is returned untouched, with no timeout key.
                Case "System.Data.SqlServerCe"
                    Return connectionString

                ' Any other provider name gets 'Connection Timeout='.
                Case Else
                    connectionTimeoutName = "Connection Timeout="
            End Select

            ' The test is a substring match, so a key already given with a different value is kept
            ' and nothing is appended.
            If connectionTimeoutName IsNot Nothing AndAlso result1.IndexOf(connectionTimeoutName, StringComparison.OrdinalIgnoreCase) < 0 Then

                result1 = String.Format(CultureInfo.InvariantCulture, "{0};{1}{2}",
                        result1, connectionTimeoutName, connectionTimeout)
            End If

            Return result1
        End Function

        ''' <summary>
        ''' Appends a 'key=value' term, adding a ';' separator only when the string does not already
        ''' end with one; null or empty input returns the term alone. Example: 'A=1' plus 'B=2'
        ''' gives 'A=1;B=2', and 'A=1;' plus 'B=2' also gives 'A=1;B=2'.
        ''' </summary>
        Friend Shared Function AddConnectionStringValue(connectionString As String, value As String) As String

            If String.IsNullOrEmpty(connectionString) Then
                Return value
            End If

            If connectionString.Chars(connectionString.Length - 1) = ";"c Then
                connectionString &= value
            Else
                connectionString &= ";" & value
            End If

            Return connectionString
        End Function

        ''' <summary>
        ''' Merges a value into the quoted Extended Properties term, creating the term if it is
        ''' missing. The new value is placed first inside the quotes and followed by ';'. Example:
        ''' 'Extended Properties="X=1"' becomes 'Extended Properties="PLSQLRSet=true;X=1"'.
        ''' </summary>
        Friend Shared Function AddExtendedPropertiesValue(connectionString As String, value As String) As String

            If String.IsNullOrEmpty(connectionString) Then
                Return "Extended Properties=" & Chr(34) & value & Chr(34)
            End If

            Const term As String = "Extended Properties="

            Dim p As Integer = connectionString.IndexOf(term, StringComparison.OrdinalIgnoreCase)

            If p < 0 Then
                Return AddConnectionStringValue(connectionString, "Extended Properties=" & Chr(34) & value & Chr(34))
            End If

            ' p now points at the first character of the term's value.
            p += term.Length

            ' The term ends the string with no value, so the quoted value is appended directly.
            If p = connectionString.Length Then
                Return connectionString & Chr(34) & value & Chr(34)
            End If

            ' The value is already quoted, so the new value goes right after the opening quote.
            If connectionString.Chars(p) = ChrW(34) Then
                Return connectionString.Insert(p + 1, value & ";")
            End If

            ' The value is unquoted, so it is wrapped in quotes with the new value in front.
            Dim p2 As Integer = connectionString.IndexOf(";"c, p)

            If p2 < 0 Then
                Return connectionString.Insert(p, Chr(34) & value & ";") & Chr(34)
            End If

            ' The closing quote is inserted at p2 first, so p, which lies before p2, stays correct
            ' for the second Insert. Example: 'Extended Properties=X=1;Y=2' becomes 'Extended
            ' Properties="PLSQLRSet=true;X=1";Y=2'.
            Return connectionString.Insert(p2, Chr(34)).Insert(p, Chr(34) & value & ";")
        End Function

        ''' <summary>
        ''' Replaces only the first %NAME% pair with the value of that environment variable. A lone
        ''' '%', or a variable that is unset or empty, leaves the whole string unchanged, and null
        ''' or empty input is returned as is. Example: with DATA set to C:\db, 'Data
        ''' Source=%DATA%\x.db' becomes 'Data Source=C:\db\x.db'.
        ''' </summary>
        Friend Shared Function ExpandEnvironmentVariables(value As String) As String

            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            Dim p As Integer = value.IndexOf("%"c)

            If p < 0 Then
                Return value
            End If

            Dim p2 As Integer = value.IndexOf("%"c, p + 1)

            If p2 < 0 Then
                Return value
            End If

            Dim emvName As String = value.Substring(p + 1, p2 - p - 1)

            Dim s2 As String = Environment.GetEnvironmentVariable(emvName)

            If String.IsNullOrEmpty(s2) Then
                Return value
            End If

            ' Remove deletes both '%' signs and the name, p2 - p + 1 characters in all, and the
            ' value is then inserted at the same position.
            Return value.Remove(p, p2 - p + 1).Insert(p, s2)
        End Function

        ''' <summary>
        ''' Removes the first term that starts with the given text (case-insensitive), together with
        ''' its ';'. When the term is last, the separator before it is dropped instead: removing
        ''' 'B=' from 'A=1;B=2' gives 'A=1', while from 'A=1;B=2;C=3' it gives 'A=1;C=3'. A sole
        ''' term gives an empty string, and a missing term leaves the string unchanged.
        ''' </summary>
        Friend Shared Function RemoveConnectionStringTerm(s As String, term As String) As String

            Dim p As Integer = s.IndexOf(term, StringComparison.OrdinalIgnoreCase)

            If p < 0 Then
                Return s
            End If

            Dim p2 As Integer = s.IndexOf(";"c, p)

            If 0 > p2 Then
                Return s.Substring(0, If(p = 0, 0, p - 1))  ' Last separator ";" part
            End If

            Return s.Remove(p, p2 - p + 1)
        End Function

        ''' <summary>
        ''' Convenience overload: -1 as the timeout means no timeout key is added, and message and
        ''' status are dropped. A caller therefore sees failure only as Nothing, except for a null
        ''' connection string, which still returns a connection whose string was never set.
        ''' </summary>
        Friend Overloads Shared Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection

            Dim message As String = Nothing
            Dim status As DbExecuteStatus = DbExecuteStatus.Ok
            Return CreateDbConnection(providerName, connectionString, -1, message, status)
        End Function

        ''' <summary>
        ''' Resolves the provider factory, creates a connection and assigns a prepared connection
        ''' string, reporting the outcome through message and status. The prepared string, with
        ''' environment variables expanded and timeout and provider defaults added, is tried first.
        ''' If the provider rejects it with a DbException or ArgumentException, the expanded
        ''' original is assigned instead. Only if that also fails is the connection disposed and
        ''' Nothing returned with BadConnectionString.
        ''' </summary>
        Friend Overloads Shared Function CreateDbConnection(providerName As String, connectionString As String,
                connectionTimeout As Integer, ByRef message As String, ByRef status As DbExecuteStatus) As DbConnection

            message = Nothing

            Dim factory As DbProviderFactory

            Try
                factory = DynamicAssemblyLoader.GetFactory(providerName, message)
                If factory Is Nothing Then
                    ' A missing MySql.Data provider falls back to MySqlConnector, and providerName
                    ' is switched so the later preparation steps use that provider's rules.
                    If String.Equals(providerName, "MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) Then
                        Dim message2 As String = Nothing
                        factory = DynamicAssemblyLoader.GetFactory("MySqlConnector", message2)
                        If factory Is Nothing Then
                            status = DbExecuteStatus.ProviderNotInstalled
                            Return Nothing
                        End If
                        providerName = "MySqlConnector"

                    Else
                        status = DbExecuteStatus.ProviderNotInstalled
                        Return Nothing
                    End If
                End If

            Catch ex As Exception
                ' Any exception while loading the provider is reported as ProviderNotInstalled,
                ' with its message.
                message = ex.Message
                status = DbExecuteStatus.ProviderNotInstalled
                Return Nothing
            End Try

            Dim connection As DbConnection = Nothing

            Try
                connection = factory.CreateConnection

                If connection Is Nothing Then
                    message = String.Format(CultureInfo.InvariantCulture, "CreateDbConnection: Connection is Nothing")
                    status = DbExecuteStatus.ProviderNotInstalled
                    Return connection
                End If

                ' A null connection string returns the created connection rather than Nothing,
                ' with status BadConnectionString; the caller owns that connection.
                If connectionString Is Nothing Then
                    message = String.Format(CultureInfo.InvariantCulture, "CreateDbConnection: ConnectionString is Nothing")
                    status = DbExecuteStatus.BadConnectionString
                    Return connection
                End If

                ' Expanded before both preparation steps, so keys that come from a variable's
                ' value are seen by their 'already present' tests.
                connectionString = DbConnectHelper.ExpandEnvironmentVariables(connectionString)

                Dim connectionString2 As String = PrepareConnectionStringTimeout(providerName, connectionString, connectionTimeout)

                connectionString2 = DbConnectHelper.PrepareConnectionString(providerName, connectionString2)

                ' The empty catches let control fall through to assigning the string without added
                ' values; if the provider rejects that string too, the outer handlers catch it.
                Try
                    connection.ConnectionString = connectionString2
                    status = DbExecuteStatus.Ok
                    Return connection

                Catch ex As DbException
                Catch ex As ArgumentException
                End Try

                ' connectionString here is the expanded string, without the timeout key or
                ' provider defaults.
                connection.ConnectionString = connectionString
                status = DbExecuteStatus.Ok
                Return connection

            Catch ex As DbException
                message = String.Format(CultureInfo.InvariantCulture, "CreateDbConnection: {0}", ex.Message)
            Catch ex As ArgumentException
                message = String.Format(CultureInfo.InvariantCulture, "CreateDbConnection: {0}", ex.Message)
            End Try

            ' connection may still be Nothing when CreateConnection itself threw.
            connection?.Dispose()
            status = DbExecuteStatus.BadConnectionString
            Return Nothing
        End Function

        ''' <summary>Set timeout for DbConnection</summary>
        ''' <param name="factory">DbProviderFactory</param>
        ''' <param name="connection">DbConnection. State have to be Close</param>
        ''' <param name="timeout">timeout in seconds</param>
        ''' <remarks>For example:
        '''    DbConnectHelper.SetConnectionTimeout(factory, connection, 180)
        ''' </remarks>
        Public Overloads Shared Sub SetConnectionTimeout(factory As DbProviderFactory, connection As DbConnection, timeout As Integer)

            If connection.State = ConnectionState.Open Then
                Return  ' cannot set
            End If

            ' ODBC exposes a settable ConnectionTimeout property, which is set through reflection
            ' with no change to the string. Other providers get the value written into the
            ' connection string.
            Dim ct As Type = connection.GetType
            Select Case ct.FullName

                Case "System.Data.Odbc.OdbcConnection"
                    Dim ip As PropertyInfo = ct.GetProperty("ConnectionTimeout")
                    If ip IsNot Nothing Then
                        ip.SetValue(connection, timeout)
                    End If
                    Return

                Case Else
                    If ct.FullName.IndexOf("SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return
                    End If

                    Dim cs As String = connection.ConnectionString
                    If Not String.IsNullOrEmpty(cs) Then
                        Dim name As String
                        ' A key already used in the string is reused, so its value is replaced
                        ' rather than a second spelling being added. When no key is present, the
                        ' OLE DB provider tokens or the Npgsql connection type choose the name.
                        ' Each string test needs its match after the first character.
                        If cs.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) > 0 Then
                            name = "Connection Timeout"
                        ElseIf cs.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) > 0 Then
                            name = "Connect Timeout"
                        ElseIf cs.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                            name = "Connect Timeout"
                        ElseIf cs.IndexOf("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
                            name = "Connect Timeout"
                        ElseIf ct.FullName.IndexOf("NpgSqlConnection", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            name = "Timeout"
                        Else
                            name = "Connection Timeout"
                        End If

                        ' The builder parses the string, Add sets or overwrites the key, and the
                        ' rebuilt string is assigned back. Assigning it relies on the connection
                        ' not being open, which was checked above.
                        Dim cb As DbConnectionStringBuilder = factory.CreateConnectionStringBuilder
                        cb.ConnectionString = connection.ConnectionString
                        cb.Add(name, timeout)
                        connection.ConnectionString = cb.ConnectionString
                    End If
            End Select

        End Sub

#End Region

#Region " Transaction "

        ''' <summary>
        ''' Gives the command a transaction on its connection, opening the connection first if it is
        ''' closed. READ COMMITTED is tried unless this exact connection string failed before. After
        ''' any failure, including one from Open, the string is remembered and the provider default
        ''' is tried. If both attempts fail, the command is left without a transaction and their
        ''' exceptions are swallowed.
        ''' </summary>
        Friend Shared Sub SetTransaction(command As DbCommand)

            Dim transaction As DbTransaction = Nothing

            Try
                ' Recreate with ISOLATION LEVEL READ COMMITTED (default)
                If Not ConnectionStringsWithoutReadCommitted.Contains(command.Connection.ConnectionString) Then
                    Try
                        If command.Connection.State = ConnectionState.Closed Then
                            command.Connection.Open()
                        End If
                        transaction = command.Connection.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
                    Catch ex As Exception
                        ConnectionStringsWithoutReadCommitted.Add(command.Connection.ConnectionString)
                        transaction?.Dispose()
                        transaction = Nothing
                    End Try
                End If

                ' Recreate with ISOLATION LEVEL Others
                If transaction Is Nothing Then
                    Try
                        If command.Connection.State = ConnectionState.Closed Then
                            command.Connection.Open()
                        End If
                        transaction = command.Connection.BeginTransaction()
                    Catch ex As Exception
                        transaction?.Dispose()
                        transaction = Nothing
                    End Try
                End If

                If transaction IsNot Nothing Then
                    command.Transaction = transaction
                End If
                ' Cleared once handed to the command, so the Finally block disposes a transaction
                ' only when an exception escaped before that handover.
                transaction = Nothing

            Finally
                transaction?.Dispose()
            End Try

        End Sub

#End Region

#Region " Command "

        ''' <summary>
        ''' Returns True after rewriting the connection string when an OLE DB error reports the
        ''' handshake failure shown below and the string names the SQLOLEDB provider; the caller can
        ''' then retry. Any other exception, or Nothing, returns False and changes nothing.
        ''' </summary>
        Friend Shared Function CorrectSqlOleDB(connection As DbConnection, ex As Exception) As Boolean

            If ex?.GetType().Name <> "OleDbException" Then
                Return False
            End If

            'SQLOLEDB error '80004005'
            'Communication link failure
            '[DBNETLIB][ConnectionRead (SECDoClientHandshake()).]SSL Handshake failed.

            If ex.Message.IndexOf("SECDoClientHandshake()", StringComparison.Ordinal) < 0 Then
                Return False
            End If

            Dim p As Integer = connection.ConnectionString.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase)

            If p < 0 Then
                Return False
            End If

            ' Remove(p, 8) takes out exactly the matched 'SQLOLEDB' whatever its case, since the
            ' search ignored case; only the first occurrence is replaced.
            connection.ConnectionString = connection.ConnectionString.Remove(p, 8).Insert(p, "MSOLEDBSQL")

            Return True
        End Function

        ''' <summary>
        ''' Strips one kind of encryption setting and returns True, so a caller can retry the
        ''' connection without it. Each call removes every occurrence of only the first listed term
        ''' that is found. The search is case-sensitive and needs the term's leading ';', so a term
        ''' at the very start of the string or spelled 'encrypt=true' is not touched.
        ''' </summary>
        Friend Shared Function CorrectConnectionEncrypt(connection As DbConnection) As Boolean

            For Each name In {";Encrypt=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True", ";Encrypt Database=True"}

                If connection.ConnectionString.IndexOf(name, StringComparison.Ordinal) > 0 Then
                    connection.ConnectionString = connection.ConnectionString.Replace(name, "")
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Follows the same pattern as CorrectConnectionEncrypt for certificate-related terms.
        ''' ';Encrypt=Yes' and ';SSCE:Encrypt Database=True' appear in both lists, so either
        ''' function may remove them.
        ''' </summary>
        Friend Shared Function CorrectConnectionCertificate(connection As DbConnection) As Boolean

            For Each name In {";TrustServerCertificate=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True"}
                If connection.ConnectionString.IndexOf(name, StringComparison.Ordinal) > 0 Then
                    connection.ConnectionString = connection.ConnectionString.Replace(name, "")
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' The cheap '.database.' test rejects most strings before the endpoint list is scanned;
        ''' both tests ignore case. Example: 'Server=tcp:x.database.windows.net' returns True.
        ''' </summary>
        Friend Shared Function IsAzureDatabase(connectionString As String) As Boolean

            If connectionString.IndexOf(".database.", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return False
            End If

            For Each s In AzureDatabaseEndPoints
                If connectionString.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns the value of the first term in DatabaseTerms that is found (case-insensitive),
        ''' up to the next ';' or the end of the string. Returns Nothing when neither term appears.
        ''' Example: 'Server=s;Database=db1;Uid=u' gives 'db1'.
        ''' </summary>
        Friend Shared Function GetConnectionStringDatabase(connectionString As String) As String

            For Each s In DatabaseTerms

                Dim p As Integer = connectionString.IndexOf(s, StringComparison.OrdinalIgnoreCase)

                If p >= 0 Then

                    p += s.Length

                    Dim p2 As Integer = connectionString.IndexOf(";"c, p)

                    If p2 < 0 Then
                        Return connectionString.Substring(p)
                    Else
                        Return connectionString.Substring(p, p2 - p)
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Swaps the value of the first database term found, keeping the key's own spelling and the
        ''' rest of the string. Example: 'Server=s;Initial Catalog=a;Uid=u' with 'b' gives
        ''' 'Server=s;Initial Catalog=b;Uid=u'. Without either term the string is returned
        ''' unchanged, so no database key is added.
        ''' </summary>
        Friend Shared Function ReplaceConnectionStringDatabase(connectionString As String, database As String) As String

            For Each s In DatabaseTerms

                Dim p As Integer = connectionString.IndexOf(s, StringComparison.OrdinalIgnoreCase)

                If p >= 0 Then

                    p += s.Length

                    Dim p2 As Integer = connectionString.IndexOf(";"c, p)

                    If p2 < 0 Then
                        Return connectionString.Substring(0, p) & database
                    Else
                        Return connectionString.Substring(0, p) & database & connectionString.Substring(p2)
                    End If
                End If
            Next

            Return connectionString
        End Function

        ''' <summary>
        ''' Points the command's connection at a new string. An open connection first has its
        ''' pending transaction committed, then is closed, because a connection string can only be
        ''' set while the connection is closed, and afterwards it is reopened. If the command had a
        ''' transaction, a new one is begun with the old isolation level, where Unspecified means
        ''' the provider default. Work done before the call is therefore committed, not rolled back.
        ''' </summary>
        Friend Shared Sub ChangeConnectionConnectionString(command As DbCommand, connectionString As String)
            Dim connection As DbConnection = command.Connection
            Dim transactionExists As Boolean = command.Transaction IsNot Nothing
            ' -1 is only a placeholder; the value is read only when transactionExists is True.
            Dim transactionIsolationLevel As IsolationLevel =
            If(transactionExists, command.Transaction.IsolationLevel, CType(-1, IsolationLevel))

            ' c keeps the state from before the close, so the connection is reopened only if it
            ' was open on entry.
            Dim c As ConnectionState = connection.State
            If connection.State = ConnectionState.Open Then
                If command.Transaction IsNot Nothing Then
                    command.Transaction.Commit()
                End If
                connection.Close()
            End If

            connection.ConnectionString = connectionString

            If c = ConnectionState.Open Then
                connection.Open()
            End If

            If transactionExists Then
                If transactionIsolationLevel = IsolationLevel.Unspecified Then
                    command.Transaction = connection.BeginTransaction()
                Else
                    command.Transaction = connection.BeginTransaction(transactionIsolationLevel)
                End If
            End If
        End Sub

        Friend Shared Function GetParameterNameFormat(providerName As String) As String

            If providerName.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse
            providerName.StartsWith("Microsoft.Data.SqlClient", StringComparison.OrdinalIgnoreCase) Then
                Return "@P{0}"
            End If

            If providerName.StartsWith("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) OrElse
            providerName.StartsWith("Oracle.ManagedDataAccess.Client", StringComparison.OrdinalIgnoreCase) Then
                Return ":p{0}"
            End If

            If providerName.StartsWith("Npgsql", StringComparison.OrdinalIgnoreCase) Then
                Return "@P{0}"
            End If

            Return "?"
        End Function

#End Region

        ''' <summary>
        ''' Acts only on a command whose type is named OracleCommand. The property is set through
        ''' reflection, so this class needs no compile-time reference to the Oracle client. Other
        ''' commands and Nothing are ignored.
        ''' </summary>
        Friend Shared Sub PrepareOracleCommandForLong(command As DbCommand)

            If command Is Nothing Then
                Return
            End If

            Dim commandType As Type = command.GetType

            Select Case commandType.Name
                Case "OracleCommand"

                    Dim propertyInfo As PropertyInfo = commandType.GetProperty("InitialLONGFetchSize")
                    If propertyInfo IsNot Nothing Then
                        propertyInfo.SetValue(command, -1) ' Unlimited LONG column fetch size
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Applies only to PL/SQL blocks whose text starts with BEGIN. The LONG fetch size is set
        ''' even when the command already has parameters. An output parameter is added only when
        ''' there are none and GetOracleOutParameterName finds a name. OracleDbType is set through
        ''' reflection when the parameter type has that property; otherwise the parameter keeps its
        ''' default type.
        ''' </summary>
        Friend Shared Sub PrepareOracleCommand(command As DbCommand)

            If command Is Nothing OrElse Not command.CommandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            PrepareOracleCommandForLong(command)

            If command.Parameters.Count > 0 Then
                Return
            End If

            Dim parameterName As String = GetOracleOutParameterName(command.CommandText)

            If String.IsNullOrEmpty(parameterName) Then
                Return
            End If

            Dim parameter As DbParameter = command.CreateParameter
            parameter.ParameterName = parameterName
            parameter.Direction = ParameterDirection.Output
            Dim pi As PropertyInfo = parameter.GetType().GetProperty("OracleDbType")
            If Not pi Is Nothing Then
                pi.SetValue(parameter, 121)
            End If
            command.Parameters.Add(parameter)
        End Sub

        ''' <summary>
        ''' Finds an output parameter bound with '=&gt;' in named notation. The first ':' is tried
        ''' first, with '=&gt;' right before it or with one space in between. After that, '=&gt; :',
        ''' '=&gt;:' and ':DATA' are searched anywhere in the text. The name keeps its leading ':'
        ''' and ends before the first ')', space or ';'. Example: 'BEGIN p(x =&gt; :cur); END;'
        ''' gives ':cur'.
        ''' </summary>
        Private Shared Function GetOracleOutParameterName(commandText As String) As String

            If String.IsNullOrEmpty(commandText) Then
                Return Nothing
            End If

            Dim p As Integer = commandText.IndexOf(":"c)

            ' Requiring p of at least 3 keeps the look-behinds at p - 1, p - 2 and p - 3 inside
            ' the string. A colon nearer the start returns Nothing without trying the later
            ' searches.
            If p < 3 Then
                Return Nothing
            End If

            Dim s As String
            Dim s2 As String

            With commandText

                If .Chars(p - 1) = ">"c AndAlso .Chars(p - 2) = "="c Then
                    s = .Substring(p)
                    GoTo FoundName
                End If

                If .Chars(p - 2) = ">"c AndAlso .Chars(p - 3) = "="c AndAlso .Chars(p - 1) = " "c Then
                    s = .Substring(p)
                    GoTo FoundName
                End If

                p = .IndexOf("=> :", StringComparison.Ordinal)
                If p > 0 Then
                    ' p + 3 skips '=> ' so that s starts at the ':'; likewise p + 2 below skips
                    ' '=>'.
                    s = .Substring(p + 3)
                    GoTo FoundName
                End If

                p = .IndexOf("=>:", StringComparison.Ordinal)
                If p > 0 Then
                    s = .Substring(p + 2)
                    GoTo FoundName
                End If

                p = .IndexOf(":DATA", StringComparison.Ordinal)
                If p > 0 Then
                    s = .Substring(p)
                    GoTo FoundName
                End If
            End With

            Return Nothing

FoundName:

            p = s.IndexOfAny(ParameterNameStopChars)
            ' When no stop character follows, the rest of the text is the name.
            If p > 0 Then
                s = s.Substring(0, p)
            End If

            Return s
        End Function

        ''' <summary>
        ''' Sets the text, after FixCommandText, and CommandType.Text only when commandText is
        ''' non-empty, so an empty text keeps the command's current text. Parameters are always
        ''' cleared and rebuilt through the command's own CreateParameter, copying only name and
        ''' value. Direction, type and size take the provider defaults, and the given objects are
        ''' not added themselves.
        ''' </summary>
        Friend Shared Sub PrepareCommand(command As DbCommand, commandText As String, parameters As IEnumerable(Of DbParameter))

            If Not String.IsNullOrEmpty(commandText) Then
                FixCommandText(commandText)
                command.CommandText = commandText
                command.CommandType = CommandType.Text
            End If

            command.Parameters.Clear()

            If parameters IsNot Nothing Then
                For Each parameter As DbParameter In parameters
                    Dim dbParameter As DbParameter = command.CreateParameter
                    dbParameter.ParameterName = parameter.ParameterName
                    dbParameter.Value = parameter.Value
                    command.Parameters.Add(dbParameter)
                Next
            End If
        End Sub

        ''' <summary>
        ''' When a command starts with SELECT followed directly by a line break, a space is inserted
        ''' after the keyword, so 'SELECT' + CR LF + '*' becomes 'SELECT ' + CR LF + '*'. Texts
        ''' shorter than 8 characters, or of any other form, are left as they are.
        ''' </summary>
        Friend Shared Sub FixCommandText(ByRef commandText As String)

            Dim text As String = commandText

            If String.IsNullOrEmpty(text) OrElse text.Length < 8 Then
                Return
            End If

            If text.Chars(6) <> ControlChars.Cr AndAlso text.Chars(6) <> ControlChars.Lf Then
                Return
            End If

            If Not text.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            commandText = text.Insert(6, " ")
        End Sub

        ''' <summary>
        ''' Returns a new command on the same connection with the same timeout and transaction;
        ''' text, type and parameters are not copied.
        ''' </summary>
        Friend Shared Function CloneCommand(command As DbCommand) As DbCommand
            Dim x = command.Connection.CreateCommand

            x.Connection = command.Connection
            x.CommandTimeout = command.CommandTimeout
            x.Transaction = command.Transaction

            Return x
        End Function

        ''' <summary>
        ''' Matching ignores case: 'Skip', 'skip: reason' and 'Test skipped' count, while an empty
        ''' or null string does not.
        ''' </summary>
        Friend Shared Function IsSkipResult(s As String) As Boolean
            Return Not String.IsNullOrEmpty(s) AndAlso
                    (s.StartsWith("skip", StringComparison.OrdinalIgnoreCase) OrElse
                    s.EndsWith("skipped", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Uses the same rule with 'fail' and 'failed', so 'FAILURE' and 'Check failed' both count.
        ''' </summary>
        Friend Shared Function IsFailResult(s As String) As Boolean
            Return Not String.IsNullOrEmpty(s) AndAlso
                    (s.StartsWith("fail", StringComparison.OrdinalIgnoreCase) OrElse
                    s.EndsWith("failed", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' A shared pattern in which {0} stands for the exception message. Setting it to empty
        ''' makes FormatExecuteException return the bare message without the command text.
        ''' </summary>
        Friend Shared Property ExecuteExceptionFormat As String = "Execute exception: {0}"

        ''' <summary>
        ''' When a command with text is given, a second line 'CommandText: ...' follows, listing the
        ''' parameters as GetLogCommandText produces them. The pattern is formatted with the
        ''' invariant culture.
        ''' </summary>
        Friend Shared Function FormatExecuteException(e As Exception, command As DbCommand) As String

            If String.IsNullOrEmpty(ExecuteExceptionFormat) Then
                Return FormatMessage(e)
            ElseIf command IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.CommandText) Then
                Return String.Format(CultureInfo.InvariantCulture, ExecuteExceptionFormat, FormatMessage(e)) &
                        Environment.NewLine &
                        String.Format(CultureInfo.InvariantCulture, "CommandText: {0}", GetLogCommandText(command))
            Else
                Return String.Format(CultureInfo.InvariantCulture, ExecuteExceptionFormat, FormatMessage(e))
            End If
        End Function

        Friend Shared Function GetLogCommandText(command As DbCommand) As String

            If command Is Nothing Then
                Return Nothing
            End If
            If command.Parameters.Count = 0 Then
                Return command.CommandText
            End If

            Dim sb As New StringBuilder
            For Each parameter As DbParameter In command.Parameters
                sb.AppendLine()
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0} ({1}) = {2}",
                    parameter.ParameterName, parameter.DbType, If(parameter.Value Is DBNull.Value, "NULL", parameter.Value))
            Next

            Return command.CommandText & sb.ToString
        End Function

        ''' <summary>
        ''' Returns only the exception's own message; inner exceptions are not included.
        ''' </summary>
        Friend Shared Function FormatMessage(e As Exception) As String
            Return e.Message
        End Function

        ''' <summary>
        ''' When '[SQL Server]' appears after the first character, the listed ODBC and native-client
        ''' driver prefixes are removed so that only the server's text remains. Other messages are
        ''' returned unchanged.
        ''' </summary>
        Friend Shared Function FormatMessage(message As String) As String

            If String.IsNullOrEmpty(message) Then
                Return message
            End If

            If message.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then

                For Each s In {"[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]",
                        "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]",
                        "[Microsoft][ODBC SQL Server Driver][SQL Server]",
                        "[Microsoft][SQL Server Native Client 11.0][SQL Server]",
                        "[Microsoft][SQL Server Native Client 10.0][SQL Server]"}

                    message = message.Replace(s, "")
                Next
            End If

            Return message
        End Function

        ''' <summary>
        ''' Returns False for an InvalidOperationException, for a message containing 'cannot be
        ''' null' (case-sensitive) or 'Duplicate' (any case), and for an exception whose Number
        ''' property holds 50000. Otherwise it returns True, and a null message returns True before
        ''' any text test.
        ''' </summary>
        Friend Shared Function IsShowCommandException(e As Exception) As Boolean
            If TypeOf e Is InvalidOperationException Then
                Return False
            End If
            If e.Message Is Nothing Then
                Return True
            End If
            If e.Message.IndexOf("cannot be null", StringComparison.Ordinal) >= 0 Then
                Return False
            End If
            If e.Message.IndexOf("Duplicate", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return False
            End If
            ' Number is read through reflection, so any exception type that has it is covered.
            ' 50000.Equals(v) is True only for a boxed Integer equal to 50000, so a Number of
            ' another numeric type does not match.
            Dim pi As PropertyInfo = e.GetType.GetProperty("Number")
            If pi IsNot Nothing Then
                Dim v As Object = pi.GetValue(e)
                If 50000.Equals(v) Then
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns True as soon as one parameter holds a value that is neither Nothing nor DBNull.
        ''' No parameters, all-null values or a null command give False.
        ''' </summary>
        Friend Shared Function IsCommandHasParameters(command As DbCommand) As Boolean

            If command Is Nothing Then
                Return False
            End If
            If command.Parameters.Count = 0 Then
                Return False
            End If

            For Each parameter As DbParameter In command.Parameters
                If parameter.Value IsNot DBNull.Value AndAlso parameter.Value IsNot Nothing Then
                    Return True
                End If
            Next

            Return False
        End Function

        Friend Shared Function GetCommandForMessage(command As DbCommand) As String

            If command Is Nothing Then
                Return Nothing
            End If

            Dim text As String = command.CommandText

            Dim sb As New StringBuilder
            sb.AppendLine(text)

            If command.Parameters.Count = 0 Then
                Return sb.ToString
            End If

            sb.AppendLine()

            For Each p As DbParameter In command.Parameters

                Dim sourceColumnText As String = If(String.IsNullOrEmpty(p.SourceColumn) OrElse p.SourceColumn = p.ParameterName,
                        Nothing, " [" & p.SourceColumn & "]")

                Dim valueText As String = If(p.Value Is DBNull.Value OrElse p.Value Is Nothing, "NULL",
                        If(TypeOf p.Value Is String, Chr(34) & CType(p.Value, String) & Chr(34), p.Value.ToString) &
                        " (" & p.Value.GetType.Name & ")")

                sb.AppendFormat(CultureInfo.InvariantCulture, "{0} ({1}) = {2}{3}{4}",
                        p.ParameterName, p.DbType.ToString, valueText, sourceColumnText, vbLf)
            Next

            Return sb.ToString
        End Function

        ''' <summary>
        ''' If IsReadRefcursor finds a returned refcursor, the reader is closed and replaced,
        ''' through ByRef, by a new one. A FETCH text replaces the command text and clears its
        ''' parameters; otherwise the original command is run again as it is. IsReadRefcursor has
        ''' already consumed the rows, which is why the command is executed again. A False result
        ''' comes before any row is read, so the reader is then untouched.
        ''' </summary>
        Friend Shared Sub FetchRefCursor(command As DbCommand, ByRef reader As DbDataReader)

            Dim newCommandText As String = Nothing
            If Not IsReadRefcursor(reader, newCommandText) Then
                Return
            End If

            reader.Close()

            If Not String.IsNullOrEmpty(newCommandText) AndAlso newCommandText.StartsWith("FETCH", StringComparison.OrdinalIgnoreCase) Then
                command.Parameters.Clear()
                command.CommandText = newCommandText
                command.CommandType = CommandType.Text
            End If

            reader = command.ExecuteReader(CommandBehavior.[Default])
        End Sub

        ''' <summary>
        ''' Only a reader with exactly one column, from Npgsql or from ODBC on a PostgreSQL
        ''' connection, is checked; from Npgsql only when that column is a refcursor. Its command is
        ''' read through non-public members. If a member is not found, the result is False.
        ''' </summary>
        Friend Shared Function IsReadRefcursor(reader As IDataReader, ByRef newCommandText As String) As Boolean

            newCommandText = Nothing

            If reader Is Nothing OrElse reader.FieldCount <> 1 Then
                Return False
            End If

            Dim command As Object

            Dim commandType As Type = reader.GetType
            Select Case commandType.FullName

                ' This reader type keeps its command in the private field _command.
                Case "Npgsql.ForwardsOnlyDataReader"
                    Dim fieldInfo As FieldInfo = commandType.GetField("_command",
                            BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetField)
                    command = If(fieldInfo Is Nothing, Nothing, fieldInfo.GetValue(reader))

                Case "Npgsql.NpgsqlDefaultDataReader", "Npgsql.NpgsqlDataReader"
                    ' Npgsql names the column type, so a plain value, as of "SELECT count(*)", is
                    ' not taken for a cursor name.
                    If Not String.Equals(reader.GetDataTypeName(0), "refcursor", StringComparison.OrdinalIgnoreCase) Then Return False
                    Dim propertyInfo As PropertyInfo = commandType.GetProperty("Command",
                            BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
                    command = propertyInfo?.GetValue(reader)

                ' When the command cannot be read, c is Nothing and the PostgreSQL test is
                ' skipped; the null check below then returns False.
                Case "System.Data.Odbc.OdbcDataReader"
                    Dim propertyInfo As PropertyInfo = commandType.GetProperty("Command",
                            BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
                    command = propertyInfo?.GetValue(reader)

                    Dim c As DbCommand = TryCast(command, DbCommand)

                    If c IsNot Nothing AndAlso c.Connection.ConnectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) < 0 Then
                        Return False
                    End If

                Case Else
                    Return False
            End Select

            If command Is Nothing Then
                Return False
            End If

            Dim c2 As DbCommand = TryCast(command, DbCommand)

            ' A refcursor can be fetched only inside the transaction that opened it, so a command
            ' without a transaction is not treated as returning one.
            If c2 IsNot Nothing AndAlso c2.Transaction Is Nothing Then
                Return False
            End If

            ' CommandText is read through reflection because command need not be a DbCommand; the
            ' TryCast above can give Nothing.
            Dim commandText As String = Convert.ToString(command.GetType().GetProperty("CommandText").GetValue(command), CultureInfo.InvariantCulture)

            Return IsReadRefcursor(reader, commandText, newCommandText)
        End Function

        ''' <summary>
        ''' Decides, by reading the reader, what text to run next. It refuses texts containing
        ''' FETCH, which keeps a FETCH from being fetched again, and SELECT texts that do not
        ''' mention the column name. Anything but exactly one row with a non-null value makes the
        ''' caller rerun commandText. A single value in angle brackets, 3 to 63 characters long and
        ''' not starting with '&lt;?', also reruns commandText. Any other value becomes 'FETCH ALL
        ''' IN name', quoted when it starts with '&lt;'. Example: 'mycur' gives 'FETCH ALL IN
        ''' mycur'.
        ''' </summary>
        Private Shared Function IsReadRefcursor(reader As IDataReader, commandText As String, ByRef newCommandText As String) As Boolean

            newCommandText = Nothing

            If commandText Is Nothing OrElse commandText.IndexOf("FETCH", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) AndAlso
                       commandText.IndexOf(reader.GetName(0), StringComparison.OrdinalIgnoreCase) < 0 Then

                Return False
            End If

            Dim value As Object = Nothing
            Dim itemCount As Integer = 0

            ' The loop stops on the second row, so itemCount is at most 2 and only the first row's
            ' value is kept.
            While reader.Read()
                itemCount += 1

                If itemCount > 1 Then
                    Exit While
                End If

                If Not reader.IsDBNull(0) Then
                    value = reader(0)
                End If
            End While

            If itemCount <> 1 OrElse value Is Nothing Then
                newCommandText = commandText
                Return True
            End If

            Dim cursorName As String = Convert.ToString(value, CultureInfo.InvariantCulture)

            If cursorName.Length > 2 AndAlso cursorName.Length < 64 AndAlso cursorName.Chars(0) = "<"c AndAlso cursorName.Chars(
                        cursorName.Length - 1) = ">"c AndAlso cursorName.Chars(1) <> "?"c Then

                newCommandText = commandText
            Else

                If cursorName.Chars(0) = "<"c Then cursorName = Chr(34) & cursorName & Chr(34)

                newCommandText = "FETCH ALL IN " & cursorName
            End If

            Return True
        End Function

        ''' <summary>
        ''' Same as the three-argument overload, without timing output.
        ''' </summary>
        Friend Shared Sub PrepareCommandSession(command As DbCommand, preamble As String)
            PrepareCommandSession(command, preamble, Nothing)
        End Sub

        ''' <summary>
        ''' Runs a preamble statement on the command's connection and transaction before the command
        ''' itself, opening the connection if needed; the connection stays open afterwards. Trailing
        ''' whitespace and one trailing ';' are removed, so 'SET x = 1; ' becomes 'SET x = 1'. With
        ''' a Stopwatch, the open time, the preamble and its run time are written to Trace. A null
        ''' or blank preamble does nothing.
        ''' </summary>
        Friend Shared Sub PrepareCommandSession(command As DbCommand, preamble As String, watch As Stopwatch)

            If command Is Nothing OrElse String.IsNullOrWhiteSpace(preamble) Then
                Return
            End If

            preamble = preamble.TrimEnd

            If preamble.Chars(preamble.Length - 1) = ";"c Then
                preamble = preamble.Substring(0, preamble.Length - 1)
            End If

            If command.Connection.State <> ConnectionState.Open Then
                If watch IsNot Nothing Then
                    watch.Restart()
                    command.Connection.Open()
                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Opening connection: {0} ms", watch.ElapsedMilliseconds))
                Else
                    command.Connection.Open()
                End If
            End If

            If watch IsNot Nothing Then
                Trace.WriteLine(preamble)
                watch.Restart()
            End If

            Dim preambleCommand As DbCommand = command.Connection.CreateCommand
            preambleCommand.Transaction = command.Transaction
            preambleCommand.CommandType = CommandType.Text
            preambleCommand.CommandText = preamble
            Try
                preambleCommand.ExecuteNonQuery()
            Finally
                ' The transaction is detached before the helper command is disposed; the
                ' transaction itself stays with command. An exception from ExecuteNonQuery still
                ' propagates after this cleanup.
                preambleCommand.Transaction = Nothing
                preambleCommand.Dispose()
                If watch IsNot Nothing Then
                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} ms", watch.ElapsedMilliseconds))
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Runs a program without a window and captures its output. It returns the exit code and
        ''' puts standard output in result, or standard error when the exit code is not 0. Standard
        ''' error is read asynchronously while standard output is read to the end, so neither pipe
        ''' can fill and block the process. A failure to start or read gives -1, with the exception
        ''' message in result.
        ''' </summary>
        Friend Shared Function CaptureCmdOutput(fileName As String, arguments As String, ByRef result As String) As Integer

            Dim processStartInfo As New ProcessStartInfo
            processStartInfo.FileName = fileName
            processStartInfo.Arguments = arguments
            processStartInfo.RedirectStandardOutput = True
            processStartInfo.RedirectStandardError = True
            processStartInfo.UseShellExecute = False
            processStartInfo.CreateNoWindow = True

            Using process As New Process
                process.StartInfo = processStartInfo
                Try
                    process.Start()
                    Dim errorTask As Task(Of String) = process.StandardError.ReadToEndAsync()
                    result = process.StandardOutput.ReadToEnd
                    ' Waits for standard error only after standard output is drained; WaitForExit
                    ' then makes ExitCode available.
                    Dim errorText As String = errorTask.Result
                    process.WaitForExit()

                    If process.ExitCode <> 0 Then
                        result = errorText
                    End If

                    Return process.ExitCode

                Catch ex As Exception
                    result = ex.Message
                    Return -1
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Filled by GetLocalIanaTimeZone on first use; no member clears it, so a later change of
        ''' the machine's time zone is not picked up.
        ''' </summary>
        Private Shared _IanaTimeZone As String

        Friend Shared Function GetLocalIanaTimeZone() As String

            If _IanaTimeZone Is Nothing Then
                _IanaTimeZone = GetIanaTimeZone()
            End If

            Return _IanaTimeZone
        End Function

        ''' <summary>
        ''' Returns the local zone's IANA id, converting a Windows id when needed. If no conversion
        ''' exists, an Etc/GMT name is built from the current UTC offset with the sign inverted, as
        ''' Etc names require: UTC+2 gives 'Etc/GMT-2', UTC-5 gives 'Etc/GMT+5' and UTC gives
        ''' 'Etc/GMT+0'.
        ''' </summary>
        Friend Shared Function GetIanaTimeZone() As String

            If TimeZoneInfo.Local.HasIanaId Then
                Return TimeZoneInfo.Local.Id

            Else
                Dim ianaId As String = Nothing
                If TimeZoneInfo.TryConvertWindowsIdToIanaId(TimeZoneInfo.Local.Id, ianaId) Then
                    Return ianaId
                Else

                    Dim ts As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now)
                    ' The offset is taken for the current moment, so daylight saving time in force
                    ' now changes the result. Only whole hours are kept, so +05:30 gives
                    ' 'Etc/GMT-5'.
                    Return String.Format(CultureInfo.InvariantCulture, "Etc/GMT{0}{1}", If(ts <= TimeSpan.Zero, "+", "-"),
                            Math.Abs(ts.Hours))
                End If
            End If
        End Function

    End Class

End Namespace
