' Works out which data provider and database server a provider name or connection string refers
' to, and keeps one shared DbProvider instance for each result. ParseConnectionString routes the
' input to a .NET, OLE DB, ODBC or DSN parser; all of them fill the same ByRef outputs, and
' CheckProviderSupport then turns types hidden by the Show switches into Unknown. GetProvider and
' AddProvider both key the Providers dictionary by the numeric provider type plus the provider ID,
' so the two paths hand out the same instances. ProviderList loads the enumerated providers
' through LoadProviders and returns a sorted read-only snapshot, which is rebuilt after the
' dictionary gains entries. The Show switches take effect when a provider is first parsed and
' cached, so they should be set before the first lookup.
Imports System.Collections.ObjectModel

Namespace DbCore
    ''' <summary>
    ''' All members are Shared and all state lives in static fields, so every caller in the process
    ''' shares one provider cache, one last-call memo and one set of generic providers.
    ''' </summary>
    Friend NotInheritable Class DbProviders

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; callers use only its
        ''' Shared members.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Canonical names of .NET data providers. The parsers compare against them ignoring case
        ''' and write these exact spellings back, so "npgsql" comes out as the Npgsql constant and
        ''' the cached ID has a single spelling.
        ''' </summary>
        Friend Class NetProviderNames
            Public Const SystemDataOdbc = "System.Data.Odbc"
            Public Const SystemDataOleDb = "System.Data.OleDb"
            Public Const SystemDataSqlClient = "System.Data.SqlClient"
            Public Const MicrosoftDataSqlClient = "Microsoft.Data.SqlClient"
            Public Const Npgsql = "Npgsql"
            Public Const MySqlConnector = "MySqlConnector"
            Public Const MySqlDataMySqlClient = "MySql.Data.MySqlClient"
            Public Const OracleDataAccessClient = "Oracle.DataAccess.Client"
            Public Const OracleManagedDataAccessClient = "Oracle.ManagedDataAccess.Client"
            Public Const IbmDataDb2 = "IBM.Data.DB2"
            Public Const NuoDbDataClient = "NuoDb.Data.Client"
            Public Const SnowflakeDataClient = "Snowflake.Data.Client"
            Public Const SystemDataSQLite = "System.Data.SQLite"
            Public Const SystemDataSqlServerCe40 = "System.Data.SqlServerCe.4.0"
            Public Const GaltarioDataWeb = "Galtario.Data.Web"
            ''' <summary>
            ''' Accepted only as an alias: ParseNetProviderName and ParseNetString both map it to
            ''' GaltarioDataWeb, so web and OData requests share one provider.
            ''' </summary>
            Public Const GaltarioDataOData = "Galtario.Data.OData"
            Public Const GaltarioDataText = "Galtario.Data.Text"
        End Class

        ''' <summary>
        ''' Provider= values for OLE DB. ParseOleDbString and ParseJetOleDbString test them with
        ''' StartsWith ignoring case, so a versioned value such as "SQLOLEDB.1" or "SQLNCLI11" still
        ''' matches its entry.
        ''' </summary>
        Friend Class OleDbProviderNames
            Public Const SQLOLEDB = "SQLOLEDB"
            Public Const MSOLEDBSQL = "MSOLEDBSQL"
            Public Const SQLNCLI = "SQLNCLI"
            Public Const SQLCEOLEDB = "MICROSOFT.SQLSERVER.CE.OLEDB"
            Public Const ORAOLEDB = "ORAOLEDB"
            Public Const MSDAORA = "MSDAORA"
            Public Const IBMDADB2 = "IBMDADB2"
            Public Const DB2OLEDB = "DB2OLEDB"
            ''' <summary>
            ''' Matched together with DB2OLEDB in ParseOleDbString; both yield Unknown types while
            ''' the provider ID is kept.
            ''' </summary>
            Public Const MSOLEDBDB2 = "Microsoft OLE DB Provider for DB2"
            Public Const VFPOLEDB = "VFPOLEDB"
            Public Const JETOLEDB40 = "Microsoft.Jet.OLEDB.4.0"
            Public Const ACEOLEDB12 = "Microsoft.ACE.OLEDB.12.0"
            Public Const ACEOLEDB16 = "Microsoft.ACE.OLEDB.16.0"
        End Class

#Region " PROPERTIES "

        ''' <summary>
        ''' ProviderList calls LoadProviders only while this is False, and LoadProviders sets it
        ''' first, so one load serves all later ProviderList calls.
        ''' </summary>
        Private Shared ProvidersLoaded As Boolean

        ''' <summary>
        ''' Read by CheckProviderSupport and, for DBF and Excel, by ParseJetOleDbString. A value
        ''' applies when a provider is first parsed; providers already held in Providers or
        ''' LastProvider keep the types they were given.
        ''' </summary>
        Friend Shared Property ShowSnowflake As Boolean
        Friend Shared Property ShowDBF As Boolean
        ''' <summary>
        ''' Besides Excel, ParseJetOleDbString also requires this switch for the Jet and ACE text
        ''' types (CsvJetOleDb, CsvAceOleDb); the ODBC CSV type is not gated by any switch.
        ''' </summary>
        Friend Shared Property ShowExcel As Boolean
        ''' <summary>
        ''' Affects only wizard visibility: SetProviderProperties hides .NET SQL Server providers
        ''' when this is False, while parsing still recognizes them.
        ''' </summary>
        Friend Shared Property ShowSqlClient As Boolean

        ''' <summary>
        ''' One-entry memo of the last GetProvider call. Both strings are compared ordinally, so a
        ''' change of case or spacing misses the memo and goes through full parsing and the
        ''' dictionary lookup.
        ''' </summary>
        Private Shared LastProviderName As String = Nothing
        Private Shared LastConnectionString As String = Nothing
        Private Shared LastProvider As DbProvider = Nothing
        ''' <summary>
        ''' Every provider created so far, keyed by "&lt;CInt(ProviderType)&gt; &lt;ProviderID&gt;",
        ''' such as "&lt;n&gt; Provider=SQLOLEDB.1". The comparer ignores case, so IDs that differ
        ''' only in case share one instance. LoadProviders clears it, so instances handed out before
        ''' a load remain only in LastProvider and the generic-provider fields.
        ''' </summary>
        Private Shared ReadOnly Providers As New Dictionary(Of String, DbProvider)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Sorted read-only snapshot of Providers.Values. GetProvider sets it to Nothing after an
        ''' insert, and so does the end of LoadProviders, so GetCachedProviderList builds it again
        ''' on the next read.
        ''' </summary>
        Private Shared CachedProviderList As IList(Of DbProvider)

        ''' <summary>
        ''' Backing fields of the lazily created generic-provider properties. Each is assigned only
        ''' while it is Nothing, so it keeps its first instance even after LoadProviders rebuilds
        ''' Providers.
        ''' </summary>
        Private Shared _SqlServerOleDbProvider As DbProvider
        Private Shared _SqlServerNetProvider As DbProvider
        Private Shared _SqlServerSQLiteNetProvider As DbProvider
        Private Shared _SqlServerCeNetProvider As DbProvider
        Private Shared _NuoDbNetProvider As DbProvider
        Private Shared _PostgreSqlNetProvider As DbProvider
        Private Shared _WebProvider As DbProvider
        Private Shared _TextProvider As DbProvider
        Private Shared _NotInitializedProvider As DbProvider

#End Region

#Region " ParseString "

        ''' <summary>
        ''' Classifies a provider name and connection string pair and fills every ByRef output.
        ''' Branch order matters: a "DSN=" anywhere wins, then an explicit OLEDB/ODBC prefix, which
        ''' is cut off before parsing, then the provider name, then Provider= or Driver= keys, and
        ''' last a search for .NET names. providerName is overwritten with the normalized name, and
        ''' driver is assigned only on the DSN path.
        ''' </summary>
        Friend Shared Sub ParseConnectionString(ByRef providerName As String,
                                                connectionString As String,
                                                ByRef providerID As String,
                                                ByRef providerClassType As DbProviderClassType,
                                                ByRef providerType As DbProviderType,
                                                ByRef serverType As DbServerType,
                                                ByRef driver As String)
            ' Returns "Provider=AAAAA" or Driver="AAAAA" (Microsoft.Jet.OLEDB.4.0 or ace.oledb.12.0 have special treatment)
            ' if providerName=System.Data.OleDb, returns "Provider=" part in the connectionString if present
            If String.IsNullOrEmpty(connectionString) Then
                ' With no connection string only the name can decide; an empty name here ends as
                ' an Unknown .NET type with an empty ID.
                ParseNetProviderName(providerName, providerID, providerClassType, providerType, serverType)
            ElseIf connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Tested as a substring anywhere in the text, so this branch is taken even when a
                ' provider name is also supplied.
                ParseDsnString(providerName, connectionString, providerID, providerClassType, providerType, serverType, driver)

            ElseIf (connectionString.StartsWith("System.Data.OleDb;", StringComparison.OrdinalIgnoreCase)) Then
                ' 18 is the length of "System.Data.OleDb;", so only the text after the prefix is
                ' searched for Provider=. The prefix test ignores case and the cut is by length.
                ParseOleDbString(providerName, connectionString.Substring(18), providerID, providerClassType, providerType, serverType)
            ElseIf (connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase)) Then
                ' 6 is the length of "OLEDB;".
                ParseOleDbString(providerName, connectionString.Substring(6), providerID, providerClassType, providerType, serverType)
            ElseIf (connectionString.StartsWith("System.Data.ODbc;", StringComparison.OrdinalIgnoreCase)) Then
                ' 17 is the length of "System.Data.ODbc;"; because the test ignores case,
                ' "System.Data.Odbc;" takes this branch too.
                ParseOdbcString(providerName, connectionString.Substring(17), providerID, providerClassType, providerType, serverType)
            ElseIf (connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase)) Then
                ' 5 is the length of "ODBC;".
                ParseOdbcString(providerName, connectionString.Substring(5), providerID, providerClassType, providerType, serverType)
            ElseIf String.Equals(providerName, NetProviderNames.SystemDataOleDb, StringComparison.OrdinalIgnoreCase) Then
                ' An explicit OLE DB or ODBC provider name picks the family before the string's
                ' own Provider= or Driver= keys are considered.
                ParseOleDbString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            ElseIf String.Equals(providerName, NetProviderNames.SystemDataOdbc, StringComparison.OrdinalIgnoreCase) Then
                ParseOdbcString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            ElseIf Not String.IsNullOrEmpty(providerName) Then
                ' Any other non-empty name goes to the .NET path, which then decides from the name
                ' alone and ignores the connection string.
                ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            ElseIf connectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) OrElse
                   connectionString.IndexOf(";Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' The key must start the string or follow a semicolon, so "Data
                ' Source=x;Provider=SQLOLEDB" qualifies.
                ParseOleDbString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            ElseIf connectionString.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) OrElse
                   connectionString.IndexOf(";Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ParseOdbcString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            Else
                ' No name and no Provider= or Driver= key: ParseNetString searches the text for a
                ' known .NET provider name and returns Unknown if none is found.
                ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            End If
        End Sub

        ''' <summary>
        ''' Filter applied after parsing. Types whose feature switch is off become Unknown with an
        ''' Unknown server, while providerClassType and providerID keep their parsed values.
        ''' AddProvider drops entries whose server ends as Unknown, and that is how hidden families
        ''' are left out of ProviderList.
        ''' </summary>
        Friend Shared Sub CheckProviderSupport(ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
            Select Case providerType
                Case DbProviderType.SnowflakeOdbc,
                     DbProviderType.SnowflakeNet
                    If Not ShowSnowflake Then
                        providerType = DbProviderType.Unknown
                        serverType = DbServerType.Unknown
                    End If
                Case DbProviderType.DbfOdbc,
                     DbProviderType.DbfJetOleDb,
                     DbProviderType.DbfAceOleDb,
                     DbProviderType.VfpOleDb
                    If Not ShowDBF Then
                        providerType = DbProviderType.Unknown
                        serverType = DbServerType.Unknown
                    End If
                Case DbProviderType.ExcelOdbc,
                     DbProviderType.ExcelJetOleDb,
                     DbProviderType.ExcelAceOleDb
                    If Not ShowExcel Then
                        providerType = DbProviderType.Unknown
                        serverType = DbServerType.Unknown
                    End If
                ' Always rejected, whatever the switches say.
                Case DbProviderType.DB2OleDbMS
                    providerType = DbProviderType.Unknown
                    serverType = DbServerType.Unknown
                ' Listed, but these types pass through unchanged, as does any type not named in
                ' this Select.
                Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb,
                     DbProviderType.SQLiteNet, DbProviderType.SQLiteOleDb, DbProviderType.SQLiteOdbc
            End Select
        End Sub

        ''' <summary>
        ''' Maps a .NET provider name to its types by exact, case-insensitive comparison and
        ''' rewrites providerName to the canonical constant. IbmDataDb2 and SystemDataSqlServerCe40
        ''' are matched by prefix and keep the caller's full spelling. providerID always ends equal
        ''' to the resulting providerName, so an unrecognized name gives an empty ID.
        ''' </summary>
        Friend Shared Sub ParseNetProviderName(ByRef providerName As String,
                                               ByRef providerID As String,
                                               ByRef providerClassType As DbProviderClassType,
                                               ByRef providerType As DbProviderType,
                                               ByRef serverType As DbServerType)
            If String.IsNullOrEmpty(providerName) Then
                providerName = String.Empty
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.Unknown
                serverType = DbServerType.Unknown
            ElseIf String.Equals(providerName, NetProviderNames.SystemDataSqlClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.SystemDataSqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerNet
                serverType = DbServerType.SqlServer
            ElseIf String.Equals(providerName, NetProviderNames.MicrosoftDataSqlClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.MicrosoftDataSqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerNetCore
                serverType = DbServerType.SqlServer
            ElseIf String.Equals(providerName, NetProviderNames.MySqlDataMySqlClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.MySqlDataMySqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.MySqlNet
                serverType = DbServerType.MySQL
            ElseIf String.Equals(providerName, NetProviderNames.MySqlConnector, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.MySqlConnector
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.MySqlNet
                serverType = DbServerType.MySQL
            ElseIf String.Equals(providerName, NetProviderNames.OracleDataAccessClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.OracleDataAccessClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.OracleNet
                serverType = DbServerType.Oracle
            ElseIf String.Equals(providerName, NetProviderNames.OracleManagedDataAccessClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.OracleManagedDataAccessClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.OracleNet
                serverType = DbServerType.Oracle
            ElseIf providerName.StartsWith(NetProviderNames.IbmDataDb2, StringComparison.OrdinalIgnoreCase) Then
                providerName = providerName
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.DB2Net
                serverType = DbServerType.DB2
            ElseIf String.Equals(providerName, NetProviderNames.GaltarioDataWeb, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(providerName, NetProviderNames.GaltarioDataOData, StringComparison.OrdinalIgnoreCase) Then
                ' The web and OData names both collapse to the web name with the Web class type,
                ' giving one cache key and one shared instance.
                providerName = NetProviderNames.GaltarioDataWeb
                providerClassType = DbProviderClassType.Web
                providerType = DbProviderType.GaltarioWeb
                serverType = DbServerType.OData
            ElseIf String.Equals(providerName, NetProviderNames.GaltarioDataText, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.GaltarioDataText
                providerClassType = DbProviderClassType.Text
                providerType = DbProviderType.GaltarioText
                serverType = DbServerType.Text
            ElseIf String.Equals(providerName, NetProviderNames.NuoDbDataClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.NuoDbDataClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.NuoDbNet
                serverType = DbServerType.NuoDB
            ElseIf String.Equals(providerName, NetProviderNames.Npgsql, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.Npgsql
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.PostgreSqlNet
                serverType = DbServerType.PostgreSQL
            ElseIf String.Equals(providerName, NetProviderNames.SystemDataSQLite, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.SystemDataSQLite
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SQLiteNet
                serverType = DbServerType.SQLite
            ElseIf providerName.StartsWith(NetProviderNames.SystemDataSqlServerCe40, StringComparison.OrdinalIgnoreCase) Then
                providerName = providerName
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerCeNet
                serverType = DbServerType.SqlServerCE
            ElseIf String.Equals(providerName, NetProviderNames.SnowflakeDataClient, StringComparison.OrdinalIgnoreCase) Then
                providerName = NetProviderNames.SnowflakeDataClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SnowflakeNet
                serverType = DbServerType.Snowflake
            Else
                ' with provider name, the generic provider has a special treatment and always returns Unknown
                providerName = String.Empty
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.Unknown
                serverType = DbServerType.Unknown
            End If
            ' For .NET providers the ID is the name itself, which forms the second half of the
            ' cache key built in GetProvider.
            providerID = providerName
        End Sub

        ''' <summary>
        ''' With a provider name, this delegates to ParseNetProviderName. Otherwise it scans the
        ''' connection string for the first known .NET name found anywhere in it, so the order of
        ''' the tests decides which one wins when several appear. For DB2 the captured name runs
        ''' from the match to the end of the string and is then cut at the first semicolon.
        ''' </summary>
        Friend Shared Sub ParseNetString(ByRef providerName As String,
                                         connectionString As String,
                                         ByRef providerID As String,
                                         ByRef providerClassType As DbProviderClassType,
                                         ByRef providerType As DbProviderType,
                                         ByRef serverType As DbServerType)
            If Not String.IsNullOrEmpty(providerName) Then
                ParseNetProviderName(providerName, providerID, providerClassType, providerType, serverType)

            ElseIf String.IsNullOrEmpty(connectionString) Then
                providerName = String.Empty
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.Unknown
                serverType = DbServerType.Unknown

            ElseIf (connectionString.IndexOf(NetProviderNames.SystemDataSqlClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.SystemDataSqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerNet
                serverType = DbServerType.SqlServer

            ElseIf (connectionString.IndexOf(NetProviderNames.MicrosoftDataSqlClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.MicrosoftDataSqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerNetCore
                serverType = DbServerType.SqlServer

            ElseIf (connectionString.IndexOf(NetProviderNames.MySqlDataMySqlClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.MySqlDataMySqlClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.MySqlNet
                serverType = DbServerType.MySQL

            ElseIf (connectionString.IndexOf(NetProviderNames.MySqlConnector, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.MySqlConnector
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.MySqlNet
                serverType = DbServerType.MySQL

            ElseIf (connectionString.IndexOf(NetProviderNames.OracleDataAccessClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.OracleDataAccessClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.OracleNet
                serverType = DbServerType.Oracle

            ElseIf (connectionString.IndexOf(NetProviderNames.OracleManagedDataAccessClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.OracleManagedDataAccessClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.OracleNet
                serverType = DbServerType.Oracle

            ElseIf (connectionString.IndexOf(NetProviderNames.IbmDataDb2, StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' Example: "x=1;IBM.Data.DB2;y=2" gives "IBM.Data.DB2;y=2" here, and the semicolon
                ' cut below reduces it to "IBM.Data.DB2".
                providerName = connectionString.Substring(connectionString.IndexOf(NetProviderNames.IbmDataDb2, StringComparison.OrdinalIgnoreCase))
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.DB2Net
                serverType = DbServerType.DB2

            ElseIf (connectionString.IndexOf(NetProviderNames.SystemDataSqlServerCe40, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.SystemDataSqlServerCe40
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SqlServerCeNet
                serverType = DbServerType.SqlServerCE

            ElseIf (connectionString.IndexOf(NetProviderNames.GaltarioDataWeb, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                   (connectionString.IndexOf(NetProviderNames.GaltarioDataOData, StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' As with the name path, an OData match is stored under the web name.
                providerName = NetProviderNames.GaltarioDataWeb
                providerClassType = DbProviderClassType.Web
                providerType = DbProviderType.GaltarioWeb
                serverType = DbServerType.OData

            ElseIf (connectionString.IndexOf(NetProviderNames.GaltarioDataText, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.GaltarioDataText
                providerClassType = DbProviderClassType.Text
                providerType = DbProviderType.GaltarioText
                serverType = DbServerType.Text

            ElseIf (connectionString.IndexOf(NetProviderNames.NuoDbDataClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.NuoDbDataClient
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.NuoDbNet
                serverType = DbServerType.NuoDB

            ElseIf (connectionString.IndexOf(NetProviderNames.Npgsql, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.Npgsql
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.PostgreSqlNet
                serverType = DbServerType.PostgreSQL

            ElseIf (connectionString.IndexOf(NetProviderNames.SystemDataSQLite, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = NetProviderNames.SystemDataSQLite
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SQLiteNet
                serverType = DbServerType.SQLite

            ElseIf (connectionString.IndexOf(NetProviderNames.SnowflakeDataClient, StringComparison.OrdinalIgnoreCase) >= 0) Then
                providerName = "Snowflake.Data.Client"
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.SnowflakeNet
                serverType = DbServerType.Snowflake

            Else
                ' Unknown leaves an empty name and therefore an empty ID.
                providerName = ""
                providerClassType = DbProviderClassType.Net
                providerType = DbProviderType.Unknown
                serverType = DbServerType.Unknown
            End If

            ' Only the DB2 branch can produce a name that contains a semicolon, since every other
            ' branch assigns a constant.
            If providerName.IndexOf(";"c) > 0 Then
                providerName = providerName.Substring(0, providerName.IndexOf(";"c))
            End If
            providerID = providerName
        End Sub

        ''' <summary>
        ''' Reads the Provider= value and classifies it by prefix. For a recognized value, including
        ''' those mapped to Unknown such as DB2OLEDB, the ID becomes "Provider=" plus the value,
        ''' e.g. "Provider=SQLOLEDB.1". An unrecognized value clears providerID and exits before the
        ''' prefix is added. providerName is always replaced by System.Data.OleDb.
        ''' </summary>
        Private Shared Sub ParseOleDbString(ByRef providerName As String,
                                            connectionString As String,
                                            ByRef providerID As String,
                                            ByRef providerClassType As DbProviderClassType,
                                            ByRef providerType As DbProviderType,
                                            ByRef serverType As DbServerType)
            ' Saved before providerName is overwritten: ParseJetOleDbString looks for Extended
            ' Properties in it when the connection string has none.
            Dim fullProviderName = providerName
            providerName = NetProviderNames.SystemDataOleDb
            ' Example: "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=a.xlsx" gives
            ' "Microsoft.ACE.OLEDB.12.0", and the ACE branch below then takes it.
            providerID = GetTerm(connectionString, "Provider=")
            providerClassType = DbProviderClassType.OleDb

            ' A missing Provider= key still reaches the final concatenation, so the ID becomes the
            ' bare "Provider=" with Unknown types.
            If String.IsNullOrEmpty(providerID) Then
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown

            ElseIf providerID.StartsWith(OleDbProviderNames.SQLOLEDB, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerOleDb

            ElseIf providerID.StartsWith(OleDbProviderNames.MSOLEDBSQL, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerMsOleDbSql

            ElseIf providerID.StartsWith(OleDbProviderNames.SQLNCLI, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerOleDb11

            ElseIf providerID.StartsWith(OleDbProviderNames.ORAOLEDB, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.Oracle
                providerType = DbProviderType.OracleOleDb

            ElseIf providerID.StartsWith(OleDbProviderNames.MSDAORA, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.Oracle
                providerType = DbProviderType.OracleOleDbMS

            ElseIf (providerID.StartsWith(OleDbProviderNames.IBMDADB2, StringComparison.OrdinalIgnoreCase)) Then
                serverType = DbServerType.DB2
                providerType = DbProviderType.DB2OleDb

            ElseIf (providerID.StartsWith(OleDbProviderNames.DB2OLEDB, StringComparison.OrdinalIgnoreCase)) OrElse
                   (providerID.StartsWith(OleDbProviderNames.MSOLEDBDB2, StringComparison.OrdinalIgnoreCase)) Then
                ' not supported server
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown

            ElseIf providerID.StartsWith(OleDbProviderNames.SQLCEOLEDB, StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServerCE
                providerType = DbProviderType.SqlServerCeOleDb

            ElseIf (providerID.StartsWith(OleDbProviderNames.VFPOLEDB, StringComparison.OrdinalIgnoreCase)) Then
                serverType = DbServerType.FoxPro
                providerType = DbProviderType.VfpOleDb

            ElseIf (providerID.StartsWith(OleDbProviderNames.JETOLEDB40, StringComparison.OrdinalIgnoreCase)) OrElse
                   (providerID.StartsWith(OleDbProviderNames.ACEOLEDB12, StringComparison.OrdinalIgnoreCase)) OrElse
                   (providerID.StartsWith(OleDbProviderNames.ACEOLEDB16, StringComparison.OrdinalIgnoreCase)) Then

                ' Jet and ACE values are classified by their Extended Properties. That call sets
                ' the types and may clear providerID, in which case the concatenation below leaves
                ' just "Provider=".
                ParseJetOleDbString(fullProviderName, connectionString, providerID, providerType, serverType)

            Else
                ' Unrecognized ProgID: unlike the branches above, the ID stays empty and gets no
                ' "Provider=" prefix.
                providerID = String.Empty
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown
                Exit Sub
            End If
            providerID = "Provider=" & providerID
        End Sub

        ''' <summary>
        ''' Decides whether a Jet or ACE connection targets dBASE, Excel or text files by substring
        ''' tests on the Extended Properties value, checked in that order; "Excel 12.0 Xml;HDR=YES"
        ''' gives Excel. Each family is accepted only while its switch is on, with text using
        ''' ShowExcel. Anything else, including no Extended Properties at all, clears providerID and
        ''' returns Unknown.
        ''' </summary>
        Private Shared Sub ParseJetOleDbString(providerName As String,
                                               connectionString As String,
                                               ByRef providerID As String,
                                               ByRef providerType As DbProviderType,
                                               ByRef serverType As DbServerType)
            ' GetTerm unwraps a quoted value such as Extended Properties="dBASE IV;", so a
            ' semicolon inside the quotes does not cut the value short.
            Dim providerProperties = GetTerm(connectionString, "Extended Properties=")
            If String.IsNullOrEmpty(providerProperties) AndAlso
               Not String.IsNullOrEmpty(providerName) Then
                ' Second source: the original provider name passed through ParseOleDbString, read
                ' only when the connection string gave nothing.
                providerProperties = GetTerm(providerName, "Extended Properties=")
            End If

            If providerID.StartsWith(OleDbProviderNames.JETOLEDB40, StringComparison.OrdinalIgnoreCase) Then

                If Not String.IsNullOrEmpty(providerProperties) Then
                    If ShowDBF AndAlso
                       providerProperties.IndexOf("dbase", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.DBF
                        providerType = DbProviderType.DbfJetOleDb
                        Exit Sub
                    ElseIf ShowExcel AndAlso
                           providerProperties.IndexOf("excel", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.Excel
                        providerType = DbProviderType.ExcelJetOleDb
                        Exit Sub
                    ElseIf ShowExcel AndAlso
                           providerProperties.IndexOf("text", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.CSV
                        providerType = DbProviderType.CsvJetOleDb
                        Exit Sub
                    End If
                End If
            ElseIf providerID.StartsWith(OleDbProviderNames.ACEOLEDB12, StringComparison.OrdinalIgnoreCase) OrElse
                   providerID.StartsWith(OleDbProviderNames.ACEOLEDB16, StringComparison.OrdinalIgnoreCase) Then

                If Not String.IsNullOrEmpty(providerProperties) Then
                    If ShowDBF AndAlso
                   providerProperties.IndexOf("dbase", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.DBF
                        providerType = DbProviderType.DbfAceOleDb
                        Exit Sub
                    ElseIf ShowExcel AndAlso
                           providerProperties.IndexOf("excel", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.Excel
                        providerType = DbProviderType.ExcelAceOleDb
                        Exit Sub
                    ElseIf ShowExcel AndAlso
                       providerProperties.IndexOf("text", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        serverType = DbServerType.CSV
                        providerType = DbProviderType.CsvAceOleDb
                        Exit Sub
                    End If
                End If
            End If

            ' Reached when no family matched or the matching family's switch is off.
            providerID = String.Empty
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        End Sub

        ''' <summary>
        ''' Reads the Driver= value and classifies it by name patterns. On success the ID becomes
        ''' "Driver=" plus the name, so "Driver={SQL Server Native Client 11.0}" gives "Driver=SQL
        ''' Server Native Client 11.0" with SqlServerOdbc11. Unrecognized names fall back to the
        ''' file reported by OdbcTools.OdbcDriverFile, and only a file containing SQORA32.DLL is
        ''' accepted there.
        ''' </summary>
        Private Shared Sub ParseOdbcString(ByRef providerName As String,
                                           connectionString As String,
                                           ByRef providerID As String,
                                           ByRef providerClassType As DbProviderClassType,
                                           ByRef providerType As DbProviderType,
                                           ByRef serverType As DbServerType)
            providerName = NetProviderNames.SystemDataOdbc
            ' GetTerm strips the braces, so Driver={PostgreSQL Unicode} yields "PostgreSQL
            ' Unicode", which the "PostgreSQL " prefix test below, with its trailing space,
            ' accepts.
            providerID = GetTerm(connectionString, "Driver=")
            providerClassType = DbProviderClassType.Odbc

            If String.IsNullOrEmpty(providerID) Then
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown

            ElseIf providerID.StartsWith("SQL SERVER NATIVE CLIENT", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerOdbc11

            ElseIf providerID.StartsWith("ODBC Driver", StringComparison.OrdinalIgnoreCase) AndAlso
                   providerID.EndsWith("SQL Server", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerOdbc13

            ElseIf providerID.StartsWith("SQL Server", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SqlServer
                providerType = DbProviderType.SqlServerOdbc

            ElseIf providerID.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.Oracle
                providerType = DbProviderType.OracleOdbcMS

            ElseIf providerID.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.DB2
                providerType = DbProviderType.DB2Odbc

            ElseIf providerID.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.MySQL
                providerType = DbProviderType.MySqlOdbc

            ElseIf providerID.StartsWith("MariaDB ODBC", StringComparison.OrdinalIgnoreCase) Then
                ' not supported for the moment
                serverType = DbServerType.Unknown
                ' Recognized but mapped to Unknown; the ID keeps the driver name and still gets
                ' the "Driver=" prefix, and AddProvider then drops the entry.
                providerType = DbProviderType.Unknown

            ElseIf providerID.StartsWith("NuoDB ODBC", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.NuoDB
                providerType = DbProviderType.NuoDbOdbc

            ElseIf providerID.StartsWith("PostgreSQL ", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.PostgreSQL
                providerType = DbProviderType.PostgreSqlOdbc

            ElseIf providerID.StartsWith("SQLite3 ODBC", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.SQLite
                providerType = DbProviderType.SQLiteOdbc

            ElseIf providerID.StartsWith("SQLite ODBC", StringComparison.OrdinalIgnoreCase) Then
                ' not supported vesion
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown

            ElseIf providerID.StartsWith("SnowflakeDSIIDriver", StringComparison.OrdinalIgnoreCase) Then
                serverType = DbServerType.Snowflake
                providerType = DbProviderType.SnowflakeOdbc

            ElseIf providerID.IndexOf("*.dbf", StringComparison.OrdinalIgnoreCase) > 0 Then
                serverType = DbServerType.DBF
                providerType = DbProviderType.DbfOdbc

            ElseIf providerID.IndexOf("*.xls", StringComparison.OrdinalIgnoreCase) > 0 Then
                serverType = DbServerType.Excel
                providerType = DbProviderType.ExcelOdbc

            ElseIf providerID.IndexOf("*.txt", StringComparison.OrdinalIgnoreCase) > 0 Then
                serverType = DbServerType.CSV
                providerType = DbProviderType.CsvOdbc

            ElseIf providerID.StartsWith("DataDirect", StringComparison.OrdinalIgnoreCase) Then
                ' DataDirect names are split by the server name they contain, with SQL Server
                ' tested first. A name containing none of these clears the ID and returns without
                ' the "Driver=" prefix.
                If providerID.IndexOf("SQL Server", StringComparison.OrdinalIgnoreCase) > 0 Then
                    serverType = DbServerType.SqlServer
                    providerType = DbProviderType.SqlServerOdbcDataDirect
                ElseIf providerID.IndexOf("Oracle", StringComparison.OrdinalIgnoreCase) > 0 Then
                    serverType = DbServerType.Oracle
                    providerType = DbProviderType.OracleOdbcDataDirect
                ElseIf providerID.IndexOf("DB2", StringComparison.OrdinalIgnoreCase) > 0 Then
                    serverType = DbServerType.DB2
                    providerType = DbProviderType.Db2OdbcDataDirect
                ElseIf providerID.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
                    serverType = DbServerType.PostgreSQL
                    providerType = DbProviderType.PostgreSqlOdbcDataDirect
                ElseIf providerID.IndexOf("MySQL", StringComparison.OrdinalIgnoreCase) > 0 Then
                    serverType = DbServerType.MySQL
                    providerType = DbProviderType.MySqlOdbcDataDirect
                Else
                    providerID = ""
                    serverType = DbServerType.Unknown
                    providerType = DbProviderType.Unknown
                    Exit Sub
                End If

            Else
                ' Set first, so every exit below leaves Unknown unless the driver-file check
                ' succeeds.
                serverType = DbServerType.Unknown
                providerType = DbProviderType.Unknown

                ' Fallback that classifies by the driver's file name instead of its display name;
                ' an empty result means the driver cannot be classified.
                Dim driverFile = OdbcTools.OdbcDriverFile(providerID)
                If String.IsNullOrEmpty(driverFile) Then
                    providerID = ""
                    Exit Sub

                ElseIf driverFile.ToUpper(Globalization.CultureInfo.InvariantCulture).Contains("SQORA32.DLL") Then
                    serverType = DbServerType.Oracle
                    providerType = DbProviderType.OracleOdbc

                Else
                    providerID = ""
                    Exit Sub
                End If
            End If

            ' Every recognized branch ends here, and the prefixed ID matches the "<type>
            ' Driver=<name>" keys that AddProvider looks up for DSN entries.
            providerID = "Driver=" & providerID
        End Sub

        ''' <summary>
        ''' Resolves a DSN to its driver through OdbcTools.DsnDriver and, when one is returned,
        ''' classifies that driver exactly like a Driver= string. Otherwise it guesses the server
        ''' from the upper-cased DSN name. Either way providerID ends as "DSN=" plus the DSN and the
        ''' class type as Dsn, replacing what ParseOdbcString set. The resolved driver goes back to
        ''' the caller, where AddProvider uses it.
        ''' </summary>
        Private Shared Sub ParseDsnString(ByRef providerName As String,
                                          connectionString As String,
                                          ByRef providerID As String,
                                          ByRef providerClassType As DbProviderClassType,
                                          ByRef providerType As DbProviderType,
                                          ByRef serverType As DbServerType,
                                          ByRef driver As String)
            Dim dsn = GetTerm(connectionString, "DSN=")
            ' Whatever OdbcTools.DsnDriver returns is passed out unchanged through the ByRef
            ' driver; an empty value sends the code to the name heuristics below.
            driver = OdbcTools.DsnDriver(dsn)

            providerName = NetProviderNames.SystemDataOdbc
            If Not String.IsNullOrEmpty(driver) Then
                ' Reuses every ParseOdbcString rule for the resolved driver; the providerID and
                ' class type it sets are overwritten at the end of this method.
                ParseOdbcString(providerName, "Driver=" & driver, providerID, providerClassType, providerType, serverType)
            ElseIf String.IsNullOrEmpty(dsn) Then
                providerType = DbProviderType.Unknown
                serverType = DbServerType.Unknown

            Else
                ' Order matters in the tests below: "ORACLE_DB2_LINK" hits ORACLE before DB2, and
                ' a DSN "MyMsSqlProd" upper-cases to "MYMSSQLPROD", which contains MSSQL and
                ' becomes SqlServerOdbc.
                Dim dsnName = dsn.ToUpperInvariant
                If dsnName.IndexOf("SQLSERVER", StringComparison.Ordinal) >= 0 OrElse
                   dsnName.IndexOf("MSSQL", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.SqlServer
                    providerType = DbProviderType.SqlServerOdbc

                ElseIf dsnName.IndexOf("ORACLE", StringComparison.Ordinal) >= 0 OrElse
                       dsnName.IndexOf("ORA_", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.Oracle
                    providerType = DbProviderType.OracleOdbcMS

                ElseIf dsnName.IndexOf("DB2", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.DB2
                    providerType = DbProviderType.DB2Odbc

                ElseIf dsnName.IndexOf("MYSQL", StringComparison.Ordinal) >= 0 OrElse
                       dsnName.IndexOf("MARIADB", StringComparison.Ordinal) >= 0 Then
                    ' MariaDB appears as MySQL in the ODBC Data Source Administrator
                    serverType = DbServerType.MySQL
                    providerType = DbProviderType.MySqlOdbc

                ElseIf dsnName.IndexOf("POSTGRE", StringComparison.Ordinal) >= 0 OrElse
                       dsnName.IndexOf("PGSQL", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.PostgreSQL
                    providerType = DbProviderType.PostgreSqlOdbc

                ElseIf dsnName.IndexOf("NUODB", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.NuoDB
                    providerType = DbProviderType.NuoDbOdbc

                ElseIf dsnName.IndexOf("SQLITE", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.SQLite
                    providerType = DbProviderType.SQLiteOdbc

                ElseIf dsnName.IndexOf("SNOWFLAKE", StringComparison.Ordinal) >= 0 Then
                    serverType = DbServerType.Snowflake
                    providerType = DbProviderType.SnowflakeOdbc

                Else
                    providerType = DbProviderType.Unknown
                    serverType = DbServerType.Unknown
                End If
            End If

            ' Applied on all paths, so two DSNs that use the same driver still get separate IDs
            ' and separate cache entries.
            providerID = "DSN=" & dsn
            providerClassType = DbProviderClassType.Dsn
        End Sub

        ''' <summary>
        ''' Returns the value after the first case-insensitive occurrence of name, trimmed. A value
        ''' that opens with a double quote or a brace runs to the next matching closer, so
        ''' Driver={SQL Server};x=1 gives "SQL Server"; any other value ends at the next semicolon.
        ''' A missing key, an empty value or an unclosed quote or brace gives String.Empty. s must
        ''' not be Nothing.
        ''' </summary>
        <DebuggerStepThrough>
        Private Shared Function GetTerm(s As String, name As String) As String
            Dim index = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If index < 0 Then
                Return String.Empty
            End If

            s = s.Substring(index + name.Length).Trim()
            If String.IsNullOrEmpty(s) Then
                Return String.Empty
            End If
            If s(0) = """"c Then
                If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                    Return String.Empty
                Else
                    ' Semicolons inside the quotes are kept, so a quoted Excel 8.0;HDR=Yes comes
                    ' back whole.
                    s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()
                End If
            ElseIf s(0) = "{"c Then
                If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                    Return String.Empty
                Else
                    s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()
                End If
            Else
                If s.IndexOf(";"c) >= 0 Then
                    s = s.Substring(0, s.IndexOf(";"c)).Trim()
                End If
            End If

            ' Drops one trailing quote left on an unquoted value, so dBASE IV" becomes dBASE IV.
            If s.EndsWith("""", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim()

            Return s
        End Function

#End Region

        ''' <summary>
        ''' Prefix test, ignoring case, against the .NET names only. The web, OData and text names
        ''' and the ODBC and OLE DB names are not in the list and return False. providerName must
        ''' not be Nothing, since StartsWith is called on it.
        ''' </summary>
        Friend Shared Function IsSupportedNetProvider(providerName As String) As Boolean
            If providerName.StartsWith(NetProviderNames.SystemDataSqlClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.MicrosoftDataSqlClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.SystemDataSQLite, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.SystemDataSqlServerCe40, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.Npgsql, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.MySqlDataMySqlClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.MySqlConnector, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.OracleDataAccessClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.OracleManagedDataAccessClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.IbmDataDb2, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.SnowflakeDataClient, StringComparison.OrdinalIgnoreCase) OrElse
               providerName.StartsWith(NetProviderNames.NuoDbDataClient, StringComparison.OrdinalIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        End Function

#Region " GET PROVIDER "

        ''' <summary>
        ''' Overload with no provider name, so the connection string alone decides the provider.
        ''' </summary>
        Public Shared Function GetProvider(connectionString As String) As DbProvider
            Return GetProvider(Nothing, connectionString)
        End Function

        ''' <summary>
        ''' Returns the shared DbProvider for a name and connection string, creating and caching it
        ''' the first time. Requests that parse to the same type and ID get the same instance even
        ''' when their strings differ elsewhere, as with two SQLOLEDB strings that have different
        ''' Data Source values.
        ''' </summary>
        Public Shared Function GetProvider(providerName As String, connectionString As String) As DbProvider
            If String.IsNullOrEmpty(connectionString) AndAlso
               String.IsNullOrEmpty(providerName) Then
                ' When both inputs are empty, the NotInitialized placeholder is returned without
                ' touching the memo or the cache.
                Return NotInitializedProvider
            End If

            ' Fast path for a repeated call; LastProvider is checked too, because both strings may
            ' legitimately be Nothing from an earlier call.
            If LastProvider IsNot Nothing AndAlso
               String.Equals(LastConnectionString, connectionString, StringComparison.Ordinal) AndAlso
               String.Equals(LastProviderName, providerName, StringComparison.Ordinal) Then
                Return LastProvider
            End If

            ' The memo keys are recorded before parsing, and LastProvider is set below by
            ' TryGetValue or by New, so all three fields describe this call on return.
            LastProviderName = providerName
            LastConnectionString = connectionString

            Dim providerID As String = Nothing
            Dim providerClassType As DbProviderClassType
            Dim providerType As DbProviderType
            Dim serverType As DbServerType
            Dim driver As String = Nothing
            ParseConnectionString(providerName, connectionString, providerID, providerClassType, providerType, serverType, driver)
            ' Gating runs before the key is built, so a hidden type is cached under the Unknown
            ' type code with its parsed ID.
            CheckProviderSupport(providerType, serverType)

            ' Cache key "<type code> <ID>", the same format AddProvider and LoadProviders use, so
            ' providers from either path are found here.
            Dim key = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", CInt(providerType), providerID)
            If Not Providers.TryGetValue(key, LastProvider) Then
                LastProvider = New DbProvider(providerName, providerID, providerClassType, providerType, serverType)

                ' Called before the insert, so it can link only to an unversioned OLE DB sibling
                ' that is already cached.
                UpdateGenericProvider(LastProvider)

                Providers.Add(key, LastProvider)
                ' Invalidated so the next ProviderList call includes this new provider.
                CachedProviderList = Nothing
            End If

            Return LastProvider
        End Function

        ''' <summary>
        ''' Builds the sorted list once and returns the same ReadOnlyCollection until Providers
        ''' gains entries. The collection cannot be changed through it, but its items are the live
        ''' DbProvider instances.
        ''' </summary>
        Private Shared Function GetCachedProviderList() As IList(Of DbProvider)
            If CachedProviderList IsNot Nothing Then Return CachedProviderList
            Dim plist = Providers.Values.ToList
            ' DbProviderComparer orders by type, class type and then ID, so the list order does
            ' not depend on dictionary insertion order.
            plist.Sort(New DbProviderComparer)
            CachedProviderList = New ReadOnlyCollection(Of DbProvider)(plist)
            Return CachedProviderList
        End Function

        ''' <summary>
        ''' Loads the enumerated providers on the first call, then serves the cached sorted list;
        ''' providers created later through GetProvider also appear in it.
        ''' </summary>
        Public Shared Function ProviderList() As IList(Of DbProvider)
            If ProvidersLoaded Then Return GetCachedProviderList()
            LoadProviders()
            Return GetCachedProviderList()
        End Function

        ''' <summary>
        ''' Rebuilds Providers from DbProviderList.GetProviders and then adjusts visibility.
        ''' OracleOleDbMS and OracleOdbcMS are marked not installed unless their OracleOleDb or
        ''' OracleOdbc counterparts were also registered, and PostgreSQL ODBC drivers of the other
        ''' bitness are hidden. The web and text providers are added, and versioned OLE DB IDs are
        ''' linked to their generic forms. The steps run in this order because each one looks up
        ''' entries the earlier ones created.
        ''' </summary>
        Friend Shared Sub LoadProviders()
            ' Set first, so later ProviderList calls use the cache whatever this load finds.
            ProvidersLoaded = True
            Providers.Clear()

            ' Holds the last provider registered for each type; used only for the presence checks
            ' below.
            Dim providerTypeList As New Dictionary(Of DbProviderType, DbProvider)
            ' Each pair holds a code that is parsed like a connection string and a description.
            ' AddProvider returns Nothing for entries it drops, and those never reach
            ' providerTypeList.
            For Each pair In DbProviderList.GetProviders(True, True)
                Dim p = AddProvider(pair.Key, pair.Value)
                If p IsNot Nothing Then providerTypeList(p.ProviderType) = p
            Next

            ' disabilitate generic providers
            Dim provider As DbProvider = Nothing
            ' provider is reused as the TryGetValue output for every check below, so it is read
            ' only right after a successful lookup.
            If Not providerTypeList.ContainsKey(DbProviderType.OracleOleDb) AndAlso
               providerTypeList.TryGetValue(DbProviderType.OracleOleDbMS, provider) Then
                provider.Installed = False
            End If
            If Not providerTypeList.ContainsKey(DbProviderType.OracleOdbc) AndAlso
               providerTypeList.TryGetValue(DbProviderType.OracleOdbcMS, provider) Then
                provider.Installed = False
            End If

            ' nascondiamo uno tra i driver 32bit e 64bit. se 64bit allora nascondiamo 32. se 32bit allora nascondiamo 64
            If Environment.Is64BitProcess Then
                ' In a 64-bit process a plain PostgreSQL ODBC entry is hidden only when its (x64)
                ' twin exists; the keys are type code 29 followed by the Driver= ID.
                If Providers.ContainsKey(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL ANSI(x64)")) AndAlso
                   Providers.TryGetValue(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL ANSI"), provider) Then
                    provider.ShowInConnectionWizard = False
                End If
                If Providers.ContainsKey(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL Unicode(x64)")) AndAlso
                   Providers.TryGetValue(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL Unicode"), provider) Then
                    provider.ShowInConnectionWizard = False
                End If

            Else
                ' In a 32-bit process the (x64) entries are hidden whether or not a plain twin
                ' exists, the same rule SetProviderProperties applies.
                If Providers.TryGetValue(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL ANSI(x64)"), provider) Then
                    provider.ShowInConnectionWizard = False
                End If
                If Providers.TryGetValue(String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", 29, "Driver=PostgreSQL Unicode(x64)"), provider) Then
                    provider.ShowInConnectionWizard = False
                End If
            End If

            ' If the enumeration produced no provider of this type, the lazily created WebProvider
            ' is inserted. The indexer assignment overwrites rather than throws when WebProvider's
            ' own GetProvider call has already added the same key.
            If Not providerTypeList.ContainsKey(DbProviderType.GaltarioWeb) Then
                Dim p = WebProvider
                Dim key = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", CInt(p.ProviderType), p.ProviderID)
                Providers(key) = p
            End If

            ' Same rule as for the web provider, using TextProvider.
            If Not providerTypeList.ContainsKey(DbProviderType.GaltarioText) Then
                Dim p = TextProvider
                Dim key = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", CInt(p.ProviderType), p.ProviderID)
                Providers(key) = p
            End If

            ' Runs after every insert, so each versioned OLE DB ID finds its generic sibling
            ' whatever the enumeration order. UpdateGenericProvider only reads Providers, which
            ' keeps this enumeration valid.
            For Each p In Providers.Values
                UpdateGenericProvider(p)
            Next

            ' The list is dropped once, at the end, because AddProvider inserts without resetting
            ' it.
            CachedProviderList = Nothing
        End Sub

        ''' <summary>
        ''' Parses one enumerated code, registers or reuses its provider, and marks it installed
        ''' with the given description. Returns Nothing for dropped entries: those whose server is
        ''' Unknown after gating, NuoDbOdbc reached through a plain ODBC driver, and DSN entries
        ''' whose driver has no cached provider yet.
        ''' </summary>
        Private Shared Function AddProvider(code As String, description As String) As DbProvider
            Dim providerName As String = Nothing
            Dim providerID As String = Nothing
            Dim providerClassType As DbProviderClassType
            Dim providerType As DbProviderType
            Dim serverType As DbServerType
            Dim driver As String = Nothing
            ' providerName starts as Nothing, so the code alone decides the family, just as in the
            ' GetProvider overload without a name.
            ParseConnectionString(providerName, code, providerID, providerClassType, providerType, serverType, driver)

            ' For a DSN code the resolved driver must already be cached under "<type>
            ' Driver=<driver>", so a DSN appears only when its driver's entry was added earlier in
            ' the enumeration.
            If Not String.IsNullOrEmpty(driver) Then
                Dim key1 = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} Driver={1}", CInt(providerType), driver)
                If Not Providers.ContainsKey(key1) Then Return Nothing
            End If
            CheckProviderSupport(providerType, serverType)
            If serverType = DbServerType.Unknown Then Return Nothing
            ' Only the Odbc class is excluded; a NuoDB DSN, whose class is Dsn, passes.
            If providerType = DbProviderType.NuoDbOdbc AndAlso providerClassType = DbProviderClassType.Odbc Then Return Nothing

            Dim key = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", CInt(providerType), providerID)
            Dim provider As DbProvider = Nothing
            ' Reuses an entry cached by GetProvider or by an earlier code that parsed to the same
            ' key; the description of the last code to reach it wins.
            If Not Providers.TryGetValue(key, provider) Then
                provider = New DbProvider(providerName, providerID, providerClassType, providerType, serverType)
                Providers(key) = provider
            End If

            ' Runs for new and reused entries alike, resetting ShowInConnectionWizard each time
            ' before LoadProviders adjusts it again.
            SetProviderProperties(provider)

            provider.Description = description
            provider.Installed = True
            Return provider
        End Function

        ''' <summary>
        ''' Sets wizard visibility from scratch: visible by default, .NET SQL Server providers
        ''' follow ShowSqlClient, and PostgreSqlOdbc IDs containing "(x64)" after their first
        ''' character are hidden in a 32-bit process.
        ''' </summary>
        Private Shared Sub SetProviderProperties(provider As DbProvider)
            provider.ShowInConnectionWizard = True
            If provider.ProviderClassType = DbProviderClassType.Net AndAlso
               provider.ServerType = DbServerType.SqlServer Then
                provider.ShowInConnectionWizard = ShowSqlClient
            ElseIf provider.ProviderType = DbProviderType.PostgreSqlOdbc AndAlso
                   provider.ProviderID.IndexOf("(x64)", StringComparison.Ordinal) > 0 AndAlso
                   Not Environment.Is64BitProcess Then
                provider.ShowInConnectionWizard = False
            End If
        End Sub

        ''' <summary>
        ''' Sets ProviderGenericID to the ID itself. For an OLE DB ID ending in ".1" or ".2" whose
        ''' form two characters shorter is cached under the same type, it takes that shorter ID
        ''' instead and hides the versioned entry: "Provider=SQLOLEDB.1" with "Provider=SQLOLEDB"
        ''' present gives "Provider=SQLOLEDB". It only reads Providers, so it can run while
        ''' Providers.Values is being enumerated.
        ''' </summary>
        Friend Shared Sub UpdateGenericProvider(provider As DbProvider)
            provider.ProviderGenericID = provider.ProviderID
            If provider.ProviderClassType = DbProviderClassType.OleDb AndAlso
               (provider.ProviderID.EndsWith(".1", StringComparison.Ordinal) OrElse
                provider.ProviderID.EndsWith(".2", StringComparison.Ordinal)) Then
                ' Removing the last two characters strips the ".1" or ".2" suffix, and the key is
                ' rebuilt in the shared "<type code> <ID>" format.
                Dim id = provider.ProviderID.Substring(0, provider.ProviderID.Length - 2)
                Dim key = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", CInt(provider.ProviderType), id)
                If Providers.ContainsKey(key) Then
                    provider.ProviderGenericID = id
                    provider.ShowInConnectionWizard = False
                End If
            End If
        End Sub

#Region " GENERIC PROVIDER "

        ''' <summary>
        ''' Created on first read through GetProvider, which also updates the last-call memo and may
        ''' add to Providers. The OleDb provider name sends "Provider=SQLOLEDB" through
        ''' ParseOleDbString, giving the ID "Provider=SQLOLEDB".
        ''' </summary>
        Public Shared ReadOnly Property SqlServerOleDbProvider As DbProvider
            Get
                If _SqlServerOleDbProvider Is Nothing Then
                    _SqlServerOleDbProvider = GetProvider(NetProviderNames.SystemDataOleDb, "Provider=SQLOLEDB")
                End If

                Return _SqlServerOleDbProvider
            End Get
        End Property

        ''' <summary>
        ''' A Nothing connection string sends the name through ParseNetProviderName, so the ID
        ''' equals the canonical name. The same holds for the .NET properties below.
        ''' </summary>
        Public Shared ReadOnly Property SqlServerNetProvider As DbProvider
            Get
                If _SqlServerNetProvider Is Nothing Then
                    _SqlServerNetProvider = GetProvider(NetProviderNames.SystemDataSqlClient, Nothing)
                End If

                Return _SqlServerNetProvider
            End Get
        End Property

        Public Shared ReadOnly Property SqlServerSQLiteNetProvider As DbProvider
            Get
                If _SqlServerSQLiteNetProvider Is Nothing Then
                    _SqlServerSQLiteNetProvider = GetProvider(NetProviderNames.SystemDataSQLite, Nothing)
                End If

                Return _SqlServerSQLiteNetProvider
            End Get
        End Property

        Public Shared ReadOnly Property SqlServerCeNetProvider As DbProvider
            Get
                If _SqlServerCeNetProvider Is Nothing Then
                    _SqlServerCeNetProvider = GetProvider(NetProviderNames.SystemDataSqlServerCe40, Nothing)
                End If

                Return _SqlServerCeNetProvider
            End Get
        End Property

        Public Shared ReadOnly Property NuoDbNetProvider As DbProvider
            Get
                If _NuoDbNetProvider Is Nothing Then
                    _NuoDbNetProvider = GetProvider(NetProviderNames.NuoDbDataClient, Nothing)
                End If

                Return _NuoDbNetProvider
            End Get
        End Property

        Public Shared ReadOnly Property PostgreSqlNetProvider As DbProvider
            Get
                If _PostgreSqlNetProvider Is Nothing Then
                    _PostgreSqlNetProvider = GetProvider(NetProviderNames.Npgsql, Nothing)
                End If

                Return _PostgreSqlNetProvider
            End Get
        End Property

        ''' <summary>
        ''' Installed, visibility and description are set only when the instance is first created;
        ''' afterwards the same instance is returned, and LoadProviders reinserts it when the
        ''' enumeration offers no web provider.
        ''' </summary>
        Public Shared ReadOnly Property WebProvider As DbProvider
            Get
                If _WebProvider Is Nothing Then
                    _WebProvider = GetProvider(NetProviderNames.GaltarioDataWeb, Nothing)
                    _WebProvider.Installed = True
                    _WebProvider.ShowInConnectionWizard = True
                    _WebProvider.Description = "Galtario Web Data Provider"
                End If

                Return _WebProvider
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as WebProvider; LoadProviders reinserts this instance when the enumeration
        ''' offers no text provider.
        ''' </summary>
        Public Shared ReadOnly Property TextProvider As DbProvider
            Get
                If _TextProvider Is Nothing Then
                    _TextProvider = GetProvider(NetProviderNames.GaltarioDataText, Nothing)
                    _TextProvider.Installed = True
                    _TextProvider.ShowInConnectionWizard = True
                    _TextProvider.Description = "Galtario Text Data Provider"
                End If

                Return _TextProvider
            End Get
        End Property

        ''' <summary>
        ''' Built directly instead of parsed, so it is not affected by the Show switches, and none
        ''' of the shown code adds it to Providers.
        ''' </summary>
        Public Shared ReadOnly Property NotInitializedProvider As DbProvider
            Get
                If _NotInitializedProvider Is Nothing Then
                    _NotInitializedProvider = New DbProvider(String.Empty, String.Empty, DbProviderClassType.NotInitialized, DbProviderType.NotInitialized, DbServerType.NotInitialized)
                End If

                Return _NotInitializedProvider
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Orders providers by ProviderType, then ProviderClassType, both by enum value, then by
        ''' ordinal ProviderID, which gives GetCachedProviderList a fixed order. Nothing arguments
        ''' throw ArgumentNullException.
        ''' </summary>
        Friend Class DbProviderComparer
            Implements IComparer(Of DbProvider)

            Public Function Compare(x As DbProvider, y As DbProvider) As Integer Implements IComparer(Of DbProvider).Compare
                If x Is Nothing Then Throw New ArgumentNullException(NameOf(x))
                If y Is Nothing Then Throw New ArgumentNullException(NameOf(y))

                If x.ProviderType < y.ProviderType Then
                    Return -1
                ElseIf x.ProviderType > y.ProviderType Then
                    Return 1
                ElseIf x.ProviderClassType < y.ProviderClassType Then
                    Return -1
                ElseIf x.ProviderClassType > y.ProviderClassType Then
                    Return 1
                Else
                    ' An ordinal comparison does not depend on culture and puts upper-case ASCII
                    ' before lower-case, so two entries tie only when their IDs are exactly equal.
                    Return String.Compare(x.ProviderID, y.ProviderID, StringComparison.Ordinal)
                End If
            End Function

        End Class

    End Class

End Namespace
