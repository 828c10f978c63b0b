' Builds provider-specific connection strings from a DbProvider description plus server, database,
' file, credential and extra-option (specific) inputs, and can probe a local file for a connection
' string that actually opens. The public entry points funnel into the private
' MakeConnectionString, which picks a path by ProviderClassType. Web and text providers get a
' fixed shape, and DSN providers get ProviderID plus whatever the DSN leaves undefined. All other
' providers go through AddServerSpecificFeatures to one Add*Features routine chosen by
' ProviderType. Every fragment passes through AddParameter, which drops blank fragments and
' inserts a semicolon only where one is missing, and specific is appended last, after feature
' routines may have rewritten it by reference. GetLocalFileConnectionString instead chooses by
' file extension and tries candidate OLE DB and ODBC strings in order until one opens.
Imports System.Globalization
Imports System.Net
Imports System.Data.Common

Namespace DbCore
''' <summary>
''' Holds only shared members and has a private constructor, so it is never instantiated; each build
''' works on a StringBuilder local to that call, and no state is shared between calls.
''' </summary>
Friend NotInheritable Class ConnectionStringBuilder

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Returns Nothing when no provider is given; otherwise it returns MakeConnectionString's result
  ''' unchanged, which is itself Nothing for NotInitialized or Unknown provider classes.
  ''' </summary>
  Public Shared Function DatabaseConnectionString(provider As DbProvider, server As String,
    database As String, fileName As String, userName As String, password As String, specific As String,
    encrypt As Boolean, trust As Boolean) As String

    If provider Is Nothing Then
      Return Nothing
    End If

    Return MakeConnectionString(provider, server, database, fileName, userName, password, specific, encrypt, trust)
  End Function

  ''' <summary>
  ''' Builds the same string as DatabaseConnectionString, then tags it with a connection-type
  ''' prefix, so the caller receives an OLEDB-, ODBC- or ProviderID-prefixed form.
  ''' </summary>
  Public Shared Function ExcelConnectionString(provider As DbProvider, server As String,
    database As String, fileName As String, userName As String, password As String, specific As String,
    encrypt As Boolean, trust As Boolean) As String

    If provider Is Nothing Then
      Return Nothing
    End If

    Dim result As String = MakeConnectionString(provider, server, database, fileName, userName, password, specific, encrypt, trust)
    If result Is Nothing Then
      Return Nothing
    End If

    ' The OLE DB test runs first, so a string holding both Provider= and Driver= is tagged OLEDB.
    ' For example, "Provider=X;Data Source=a.xls" becomes "OLEDB;Provider=X;Data
    ' Source=a.xls;Persist Security Info=True", and the Persist term is only added when none is
    ' already present.
    If result.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
      If result.IndexOf("Persist Security Info", StringComparison.OrdinalIgnoreCase) < 0 Then
        Return "OLEDB;" & result & ";Persist Security Info=True"
      Else
        Return "OLEDB;" & result
      End If
    End If

    ' Any occurrence of Driver= or DSN=, in any case and anywhere in the string, marks it as ODBC,
    ' so the whole string is simply prefixed with "ODBC;".
    If result.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 _
        OrElse result.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
      Return "ODBC;" & result
    End If

    ' Neither keyword was found, so ProviderID is used as the tag, added only once. With
    ' ProviderID "P", the result "P;Data Source=x" is returned as is, while "Data Source=x"
    ' becomes "P;Data Source=x"; the check is ordinal and therefore case-sensitive.
    If result.StartsWith(provider.ProviderID & ";", StringComparison.Ordinal) Then
      Return result
    End If

    Return provider.ProviderID & ";" & result
  End Function

  Private Shared Function MakeConnectionString(provider As DbProvider, server As String, database As String,
    fileName As String, userName As String, password As String, specific As String, encrypt As Boolean, trust As Boolean) As String

    ' Providers whose class is not yet known yield Nothing, and both public wrappers pass that
    ' Nothing straight back to their callers.
    If provider Is Nothing OrElse provider.ProviderClassType = DbProviderClassType.NotInitialized OrElse provider.ProviderClassType = DbProviderClassType.Unknown Then
      Return Nothing
    End If

    If provider.ProviderClassType = DbProviderClassType.Web Then
      Return String.Format(CultureInfo.InvariantCulture, "{0};Data Source={1}", provider.ProviderID, server)
    End If

    Dim sb As New Text.StringBuilder

    ' Text providers get ProviderID, the file as Data Source and then specific, with no
    ' credentials. They return here, so the shared append of specific further down does not run a
    ' second time.
    If provider.ProviderClassType = DbProviderClassType.Text Then
      AddParameter(sb, provider.ProviderID)
      AddParameter(sb, "Data Source={0}", fileName)
      AddParameter(sb, specific)
      Return sb.ToString
    End If

    ' Computed once for every remaining path. The result is either a fragment starting with ";",
    ' an empty string or Nothing, and AddParameter silently skips the last two, so no credential
    ' terms appear in those cases.
    Dim credentials As String = GetCredentials(provider, userName, password, specific)

    ' DSN providers only add what the DSN itself does not define: Server is written when DsnServer
    ' is empty, the server type supports one and a server was given, and a database or file only
    ' when DsnDatabase is empty.
    If provider.ProviderClassType = DbProviderClassType.Dsn Then
      AddParameter(sb, provider.ProviderID)
      If String.IsNullOrEmpty(provider.DsnServer) AndAlso provider.Server.IsServerSupported _
          AndAlso Not String.IsNullOrEmpty(server) Then
        AddParameter(sb, "Server={0}", server)
      End If
      If String.IsNullOrEmpty(provider.DsnDatabase) Then
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        ElseIf Not String.IsNullOrEmpty(fileName) Then
          ' File-based server types name their file with the Dbq key, while all others reuse the
          ' Database key for the file name.
          Select Case provider.ServerType
            Case DbServerType.DBF, DbServerType.Excel, DbServerType.CSV
              AddParameter(sb, "Dbq={0}", fileName)
            Case Else
              AddParameter(sb, "Database={0}", fileName)
          End Select
        End If
      End If
      AddParameter(sb, credentials)
    Else
      ' database, specific and credentials are passed by reference, so a feature routine that
      ' rewrites specific (DB2Net, MySqlNet, the DBF and CSV routines) changes what is appended
      ' just below.
      AddServerSpecificFeatures(provider, server, database, fileName, userName, password, specific, encrypt, trust, credentials, sb)
    End If

    ' specific comes after every generated term so that its own terms follow them. Feature
    ' routines search specific for their keys before adding defaults, which keeps a caller's
    ' setting from being duplicated.
    AddParameter(sb, specific)

    ' Only SQLiteNet strings are forced to end with a semicolon, e.g. "Data Source=a.db;Version=3"
    ' becomes "Data Source=a.db;Version=3;". An empty builder is left empty.
    Select Case provider.ProviderType
      Case DbProviderType.SQLiteNet
        If sb.Length > 0 AndAlso sb(sb.Length - 1) <> ";"c Then
          sb.Append(";"c)
        End If
    End Select
    Return sb.ToString

  End Function

  ''' <summary>
  ''' Formats with the invariant culture before appending. A Nothing value still produces "Key="
  ''' with an empty value, which is not blank and is therefore appended.
  ''' </summary>
  Private Shared Sub AddParameter(sb As Text.StringBuilder, format As String, value As Object)
    AddParameter(sb, String.Format(CultureInfo.InvariantCulture, format, value))
  End Sub

  Private Shared Sub AddParameter(sb As Text.StringBuilder, value As String)
    ' Null, empty or whitespace-only fragments are ignored, which lets callers pass credentials or
    ' specific without checking them first.
    If String.IsNullOrWhiteSpace(value) Then
      Return
    End If

    ' Strips trailing spaces, CR, LF and tabs from the builder, so the separator test below sees
    ' the last real character.
    For i As Integer = sb.Length - 1 To 0 Step -1
      Dim c = sb(i)
      If c <> " "c AndAlso c <> vbCr AndAlso c <> vbLf AndAlso c <> vbTab Then
        Exit For
      End If
      sb.Remove(i, 1)
    Next

    ' value is known to be non-blank here, so after trimming value(0) always exists.
    value = value.Trim

    ' After an empty builder or a trailing semicolon, one leading semicolon of value is dropped:
    ' builder "A=1;" plus ";B=2" gives "A=1;B=2".
    If sb.Length = 0 OrElse sb(sb.Length - 1) = ";"c Then
      ' Nothing or just added a parameter
      If value(0) = ";"c Then
        sb.Append(value.Substring(1))
      Else
        sb.Append(value)
      End If
    Else
      ' Otherwise a separator is inserted only when value lacks one: "A=1" plus "B=2" and "A=1"
      ' plus ";B=2" both give "A=1;B=2".
      If value(0) <> ";"c Then
        sb.Append(";"c)
      End If
      sb.Append(value)
    End If
  End Sub

  ''' <summary>
  ''' Returns a credential fragment that starts with ";" when it has content, "" when the provider
  ''' needs none, or Nothing when the DSN or an authentication mode named in specific supplies the
  ''' credentials. Every ODBC/DSN branch returns, so only other class types reach the second Select.
  ''' </summary>
  Private Shared Function GetCredentials(provider As DbProvider, userName As String, password As String, specific As String) As String
    Select Case provider.ProviderClassType
      Case DbProviderClassType.Odbc, DbProviderClassType.Dsn
        Select Case provider.ProviderType
          Case DbProviderType.NuoDbOdbc
            If String.IsNullOrEmpty(userName) Then
              ' NuoDbOdbc falls back to trusted connection without a user. With one, the terms are
              ' emitted as PWD before UIC.
              Return ";Trusted_Connection=Yes"
            Else
              Return String.Format(CultureInfo.InvariantCulture, ";PWD={1};UIC={0}", userName, password)
            End If
          ' A non-empty userName is what triggers the PWD term, but the user name itself is never
          ' written for SQLiteOdbc.
          Case DbProviderType.SQLiteOdbc
            If String.IsNullOrEmpty(userName) Then
              Return ""
            Else
              Return String.Format(CultureInfo.InvariantCulture, ";PWD={0}", password)
            End If
          Case DbProviderType.SqlServerOdbc13
            ' When specific names no Authentication mode, a user gives UID/Pwd, a DSN with no user
            ' gives Nothing so the DSN's own settings apply, and otherwise the trusted connection
            ' is used. When a mode is named, Windows-style trusted terms are never added.
            If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("Authentication", StringComparison.OrdinalIgnoreCase) < 0 Then
              If Not String.IsNullOrEmpty(userName) Then
                Return String.Format(CultureInfo.InvariantCulture, ";Pwd={1};UID={0}", userName, password)
              ElseIf provider.IsDsn Then
                Return Nothing
              Else
                Return ";Trusted_Connection=Yes"
              End If
            ElseIf specific.IndexOf("ActiveDirectoryIntegrated", StringComparison.OrdinalIgnoreCase) > 0 Then
              Return Nothing
            ElseIf String.IsNullOrEmpty(userName) Then
              Return Nothing
            Else
              Return String.Format(CultureInfo.InvariantCulture, ";Pwd={1};UID={0}", userName, password)
            End If
          ' For a DSN that stores its own user, a password alone still yields a pwd term; with
          ' neither a user nor a DSN password nothing is added.
          Case DbProviderType.SnowflakeOdbc
            If Not String.IsNullOrEmpty(userName) Then
              Return String.Format(CultureInfo.InvariantCulture, ";pwd={1};uid={0}", userName, password)
            ElseIf provider.IsDsn AndAlso Not String.IsNullOrEmpty(password) Then
              Return String.Format(CultureInfo.InvariantCulture, ";pwd={0}", password)
            Else
              Return String.Empty
            End If
          ' The dBase, Excel and CSV ODBC drivers take no user; Excel only gets a fixed Admin user
          ' when a workbook password is supplied.
          Case DbProviderType.DbfOdbc
            Return ""
          Case DbProviderType.ExcelOdbc
            If String.IsNullOrEmpty(password) Then
              Return ""
            Else
              Return String.Format(CultureInfo.InvariantCulture, ";UID=Admin;Pwd={0}", password)
            End If
          Case DbProviderType.CsvOdbc
            Return ""
          ' The DataDirect ODBC family uses UID/Pwd, returns Nothing for a DSN with no user, and
          ' otherwise requests the integrated authentication terms shown.
          Case DbProviderType.SqlServerOdbcDataDirect, DbProviderType.OracleOdbcDataDirect,
            DbProviderType.Db2OdbcDataDirect, DbProviderType.MySqlOdbcDataDirect, DbProviderType.PostgreSqlOdbcDataDirect
            If Not String.IsNullOrEmpty(userName) Then
              Return String.Format(CultureInfo.InvariantCulture, ";Pwd={1};UID={0}", userName, password)
            ElseIf provider.IsDsn Then
              Return Nothing
            Else
              Return ";AuthenticationMethod=4;ServicePrincipalName=Windows"
            End If

          ' Default for other ODBC providers: trusted connection without a user, UID/Pwd with one.
          Case Else
            If String.IsNullOrEmpty(userName) Then
              Return ";Trusted_Connection=Yes"
            Else
              Return String.Format(CultureInfo.InvariantCulture, ";Pwd={1};UID={0}", userName, password)
            End If
        End Select

    End Select

    ' Non-ODBC providers; each case uses that provider's own key spelling for user and password.
    Select Case provider.ProviderType
      Case DbProviderType.SqlServerCeNet
        If String.IsNullOrEmpty(password) Then
          Return ""
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";Password={0}", password)
        End If
      Case DbProviderType.SqlServerCeOleDb
        If String.IsNullOrEmpty(userName) Then
          Return ""
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";SSCE:Database Password={0}", password)
        End If
      ' With no user, OracleNet gets "User ID=/". AddOracleFeatures later treats an explicit "/"
      ' user with no password as integrated security instead.
      Case DbProviderType.OracleNet
        If String.IsNullOrEmpty(userName) Then
          Return ";User ID=/"
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";User ID={0};Password={1}", userName, password)
        End If
      Case DbProviderType.DB2Net
        If String.IsNullOrEmpty(userName) Then
          Return ";Integrated Security=SSPI"
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";UserID={0};Password={1}", userName, password)
        End If
      Case DbProviderType.NuoDbNet
        If String.IsNullOrEmpty(userName) Then
          Return ";Integrated Security=SSPI"
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";User={0};Password={1}", userName, password)
        End If
      Case DbProviderType.PostgreSqlNet
        If String.IsNullOrEmpty(userName) Then
          Return ";Integrated Security=true"
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";User Id={0};Password={1}", userName, password)
        End If
      Case DbProviderType.SQLiteNet
        If String.IsNullOrEmpty(password) Then
          Return ""
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";Password={0}", password)
        End If
      Case DbProviderType.SnowflakeNet
        If String.IsNullOrEmpty(userName) Then
          Return ""
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";user={0};password={1}", userName, password)
        End If
      ' DBF OLE DB providers always get the fixed Admin user, and the Jet variant also gets an
      ' empty Password term.
      Case DbProviderType.DbfAceOleDb
        Return ";User ID=Admin"
      Case DbProviderType.DbfJetOleDb
        Return ";User ID=Admin;Password="
      Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb
        If String.IsNullOrEmpty(password) Then
          Return ""
        Else
          Return String.Format(CultureInfo.InvariantCulture, ";User ID=Admin;Pwd={0}", password)
        End If
      Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb
        Return ""
      Case DbProviderType.VfpOleDb
        Return ""
      ' Default for the SQL Server OLE DB and .NET variants among others: same decision tree as
      ' SqlServerOdbc13, except that it looks for the spaced spelling "Active Directory
      ' Integrated" and uses User ID/Password keys.
      Case Else
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("Authentication", StringComparison.OrdinalIgnoreCase) < 0 Then
          If String.IsNullOrEmpty(userName) Then
            Return ";Integrated Security=SSPI"
          Else
            Return String.Format(CultureInfo.InvariantCulture, ";Password={1};User ID={0}", userName, password)
          End If
        ElseIf specific.IndexOf("Active Directory Integrated", StringComparison.OrdinalIgnoreCase) > 0 Then
          Return Nothing
        Else
          If String.IsNullOrEmpty(userName) Then
            Return Nothing
          Else
            Return String.Format(CultureInfo.InvariantCulture, ";Password={1};User ID={0}", userName, password)
          End If
        End If
    End Select
  End Function

  ''' <summary>
  ''' Dispatches by ProviderType to a feature routine that writes the provider-specific terms into
  ''' sb. Grouped cases all call the same routine, which branches on ProviderType again to pick the
  ''' exact syntax.
  ''' </summary>
  Private Shared Sub AddServerSpecificFeatures(provider As DbProvider, server As String, ByRef database As String,
    fileName As String, userName As String, password As String, ByRef specific As String,
    encrypt As Boolean, trust As Boolean, ByRef credentials As String, sb As Text.StringBuilder)

    Select Case provider.ProviderType
      Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore
        AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)

      Case DbProviderType.SqlServerMsOleDbSql, DbProviderType.SqlServerOleDb,
          DbProviderType.SqlServerOleDb11
        AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)

      Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11,
          DbProviderType.SqlServerOdbc13
        AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)

      Case DbProviderType.SqlServerCeNet
        AddSqlServerCeFeatures(sb, provider, database, fileName, encrypt, password, credentials)

      Case DbProviderType.SqlServerCeOleDb
        AddSqlServerCeFeatures(sb, provider, database, fileName, encrypt, password, credentials)

      Case DbProviderType.OracleNet
        AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

      Case DbProviderType.OracleOleDb
        AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

      Case DbProviderType.OracleOleDbMS
        AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

      Case DbProviderType.OracleOdbc
        AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

      Case DbProviderType.OracleOdbcMS
        AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

      Case DbProviderType.DB2OleDbMS
        AddDb2Features(sb, provider, server, database, specific, credentials)

      Case DbProviderType.DB2Net
        AddDb2Features(sb, provider, server, database, specific, credentials)

      Case DbProviderType.DB2OleDb
        AddDb2Features(sb, provider, server, database, specific, credentials)

      Case DbProviderType.DB2Odbc
        AddDb2Features(sb, provider, server, database, specific, credentials)

      Case DbProviderType.MySqlOdbc
        AddMySqlFeatures(sb, provider, server, database, specific, credentials)

      Case DbProviderType.MySqlNet
        AddMySqlFeatures(sb, provider, server, database, specific, credentials)

      Case DbProviderType.NuoDbOdbc
        AddNuoDbFeatures(sb, provider, server, database, credentials)

      Case DbProviderType.NuoDbNet
        AddNuoDbFeatures(sb, provider, server, database, credentials)

      Case DbProviderType.PostgreSqlNet
        AddPostgreSqlFeatures(sb, provider, server, database, credentials)

      Case DbProviderType.PostgreSqlOdbc
        AddPostgreSqlFeatures(sb, provider, server, database, credentials)

      Case DbProviderType.SQLiteNet
        AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)

      Case DbProviderType.SQLiteOdbc
        AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)

      Case DbProviderType.SQLiteOleDb
        AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)

      Case DbProviderType.SnowflakeNet
        AddSnowflakeFeatures(sb, provider, server, database, specific, credentials)

      Case DbProviderType.SnowflakeOdbc
        AddSnowflakeFeatures(sb, provider, server, database, specific, credentials)

      Case DbProviderType.VfpOleDb, DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
        AddDbfFeatures(sb, provider, fileName, specific)

      Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
        AddExcelFeatures(sb, provider, fileName, specific)

      Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
        AddCsvFeatures(sb, provider, fileName, specific)

      Case DbProviderType.SqlServerOdbcDataDirect, DbProviderType.OracleOdbcDataDirect, DbProviderType.Db2OdbcDataDirect,
           DbProviderType.MySqlOdbcDataDirect, DbProviderType.PostgreSqlOdbcDataDirect
        AddDataDirectFeatures(sb, provider, server, database, credentials)

      ' NotInitialized and Unknown add nothing. Every type not listed throws
      ' NotImplementedException, so a new DbProviderType value needs a case here before strings
      ' can be built for it.
      Case DbProviderType.NotInitialized, DbProviderType.Unknown
      Case Else
        ' Not (yet) implemented
        Throw New NotImplementedException(String.Format(CultureInfo.InvariantCulture, "MakeConnectionString: unknown provider '{0}' ", provider.ProviderID))
    End Select
  End Sub

  ''' <summary>
  ''' DataDirect ODBC providers: splits host, port and, for the Oracle variant, service out of
  ''' server before writing Host or IpAddress, Port, DB, SERVICENAME and credentials.
  ''' </summary>
  Private Shared Sub AddDataDirectFeatures(sb As Text.StringBuilder, provider As DbProvider, server As String, database As String, credentials As String)
    Dim port As String = Nothing
    Dim service As String = Nothing
    Dim pos As Integer
    ' The Oracle variant splits off a service after "/" first: "db1:1521/orcl" gives service
    ' "orcl" and server "db1:1521". Without a slash, a non-empty database doubles as the service.
    If provider.ProviderType = DbProviderType.OracleOdbcDataDirect Then
      pos = If(String.IsNullOrEmpty(server), -1, server.IndexOf("/"c))
      If pos > 0 Then
        service = server.Substring(pos + 1)
        server = server.Substring(0, pos)
      ElseIf Not String.IsNullOrEmpty(database) Then
        service = database
      End If
    End If

    ' The port follows the first comma or colon, so "db1:1521" or "db1,1521" gives host "db1" and
    ' port "1521". A separator at position 0 is not split because the test is pos > 0.
    pos = If(String.IsNullOrEmpty(server), -1, server.IndexOfAny(New Char() {","c, ":"c}))
    If pos > 0 Then
      port = server.Substring(pos + 1)
      server = server.Substring(0, pos)
    End If

    AddParameter(sb, provider.ProviderID)

    ' Db2OdbcDataDirect needs an address rather than a host name, so server is resolved through
    ' HostIP; a failed lookup leaves "IpAddress=" with an empty value.
    Select Case provider.ProviderType
      Case DbProviderType.Db2OdbcDataDirect
        AddParameter(sb, "IpAddress={0}", HostIP(server))
      Case Else
        AddParameter(sb, "Host={0}", server)
    End Select

    If Not String.IsNullOrEmpty(port) Then
      AddParameter(sb, "Port={0}", port)
    End If
    ' For the Oracle variant with a database and no slash in server, both DB= and SERVICENAME=
    ' carry the same value.
    If Not String.IsNullOrEmpty(database) Then
      AddParameter(sb, "DB={0}", database)
    End If
    If Not String.IsNullOrEmpty(service) Then
      AddParameter(sb, "SERVICENAME={0}", service)
    End If
    AddParameter(sb, credentials)

  End Sub

  ''' <summary>
  ''' Writes the same logical settings (server, database, attached file, credentials, encryption,
  ''' certificate trust) in three key syntaxes chosen by ProviderType.
  ''' </summary>
  Private Shared Sub AddSqlServerFeatures(sb As Text.StringBuilder, provider As DbProvider, server As String,
      database As String, fileName As String, encrypt As Boolean, trust As Boolean, credentials As String)

    Select Case provider.ProviderType
      ' The .NET variants start directly with Data Source and carry no ProviderID term.
      ' Credentials are written before the Encrypt and TrustServerCertificate flags.
      Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore
        AddParameter(sb, "Data Source={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Initial Catalog={0}", database)
        End If
        If Not String.IsNullOrEmpty(fileName) Then
          AddParameter(sb, "AttachDbFileName={0}", fileName)
        End If
        AddParameter(sb, credentials)
        If encrypt Then
          AddParameter(sb, "Encrypt=True")
        End If
        If trust Then
          AddParameter(sb, "TrustServerCertificate=True")
        End If

      ' The OLE DB variants lead with ProviderID and name an attached file with Initial File Name
      ' instead of AttachDbFileName.
      Case DbProviderType.SqlServerMsOleDbSql, DbProviderType.SqlServerOleDb,
          DbProviderType.SqlServerOleDb11
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "Data Source={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Initial Catalog={0}", database)
        End If
        If Not String.IsNullOrEmpty(fileName) Then
          AddParameter(sb, "Initial File Name={0}", fileName)
        End If
        AddParameter(sb, credentials)
        If encrypt Then
          AddParameter(sb, "Encrypt=True")
        End If
        If trust Then
          AddParameter(sb, "TrustServerCertificate=True")
        End If

      ' The ODBC variants use the Server and Database keys and spell the encryption flag
      ' Encrypt=Yes.
      Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11,
          DbProviderType.SqlServerOdbc13
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "Server={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        If Not String.IsNullOrEmpty(fileName) Then
          AddParameter(sb, "AttachDbFileName={0}", fileName)
        End If
        AddParameter(sb, credentials)
        If encrypt Then
          AddParameter(sb, "Encrypt=Yes")
        End If
        If trust Then
          AddParameter(sb, "TrustServerCertificate=True")
        End If
    End Select

  End Sub

  ''' <summary>
  ''' fileName takes precedence over database as Data Source. The encryption flag is written only
  ''' when encrypt is set and a password is non-empty.
  ''' </summary>
  Private Shared Sub AddSqlServerCeFeatures(sb As Text.StringBuilder, provider As DbProvider,
    database As String, fileName As String, encrypt As Boolean, password As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.SqlServerCeNet
        AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))
        AddParameter(sb, credentials)
        If encrypt AndAlso Not String.IsNullOrEmpty(password) Then
          AddParameter(sb, "Encrypt Database=True")
        End If
      Case DbProviderType.SqlServerCeOleDb
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))
        AddParameter(sb, credentials)
        If encrypt AndAlso Not String.IsNullOrEmpty(password) Then
          AddParameter(sb, "SSCE:Encrypt Database=True")
        End If
    End Select

  End Sub

  Private Shared Sub AddOracleFeatures(sb As Text.StringBuilder, provider As DbProvider,
      server As String, userName As String, password As String, specific As String, credentials As String)

    ' The Oracle variants differ in key names, in term order and in how a missing or "/" user is
    ' expressed. credentials is a by-value copy, so the overrides below affect only this call.
    Select Case provider.ProviderType
      Case DbProviderType.OracleNet
        ' An explicit "/" user with no password replaces the ";User ID=/;Password=" fragment from
        ' GetCredentials with Integrated Security=SSPI.
        If userName = "/" AndAlso String.IsNullOrEmpty(password) Then
          credentials = "Integrated Security=SSPI"
        End If
        AddParameter(sb, "Data Source={0}", server)
        AddParameter(sb, credentials)

      Case DbProviderType.OracleOleDb
        ' For OracleOleDb, no user means OS authentication (OSAuthent=1) in place of the SSPI
        ' default, and "/" with no password reduces the credentials to "User ID=/".
        If String.IsNullOrEmpty(userName) Then
          credentials = "OSAuthent=1"
        ElseIf userName = "/" AndAlso String.IsNullOrEmpty(password) Then
          credentials = String.Format(CultureInfo.InvariantCulture, "User ID={0}", userName)
        End If
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, credentials)
        AddParameter(sb, "Data Source={0}", server)
        ' PLSQLRSet=True is added by default unless specific already mentions PLSQLRSet with any
        ' value.
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("PLSQLRSet", StringComparison.OrdinalIgnoreCase) < 0 Then
          AddParameter(sb, "PLSQLRSet=True")
        End If

      Case DbProviderType.OracleOleDbMS
        If String.IsNullOrEmpty(userName) Then
          credentials = "OSAuthent=1"
        ElseIf userName = "/" And String.IsNullOrEmpty(password) Then
          credentials = String.Format(CultureInfo.InvariantCulture, "User ID={0}", userName)
        End If
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, credentials)
        AddParameter(sb, "Data Source={0}", server)

      ' The two ODBC variants only differ in whether the server goes under DBQ or Server.
      Case DbProviderType.OracleOdbc
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "DBQ={0}", server)
        AddParameter(sb, credentials)

      Case DbProviderType.OracleOdbcMS
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "Server={0}", server)
        AddParameter(sb, credentials)
    End Select

  End Sub

  ''' <summary>
  ''' Each DB2 variant has its own term layout. specific arrives by reference through
  ''' AddServerSpecificFeatures, so clearing it here also removes it from the final string.
  ''' </summary>
  Private Shared Sub AddDb2Features(sb As Text.StringBuilder, provider As DbProvider,
      server As String, database As String, ByRef specific As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.DB2OleDbMS
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, credentials)
        AddParameter(sb, "Data Source={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Initial Catalog={0}", database)
        End If
        ' Splits server as host:port: "db2host:50001" gives the resolved address of db2host and
        ' port 50001, "db2host" alone gets the default port 50000, and ":50001" writes an empty
        ' Network Address with port 50001.
        Dim pos As Integer = If(server?.IndexOf(":"c), -1)
        If pos < 0 Then
          AddParameter(sb, "Network Address={0}", HostIP(server))
          AddParameter(sb, "Network Port={0}", "50000")
        ElseIf pos = 0 Then
          AddParameter(sb, "Network Address={0}", Nothing)
          AddParameter(sb, "Network Port={0}", server.Substring(pos + 1))
        Else
          AddParameter(sb, "Network Address={0}", HostIP(server.Substring(0, pos)))
          AddParameter(sb, "Network Port={0}", server.Substring(pos + 1))
        End If
        ' A non-empty database is also written as the Package Collection, in addition to Initial
        ' Catalog.
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Package Collection={0}", database)
        End If

      Case DbProviderType.DB2Net
        AddParameter(sb, "Server={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)
        ' If specific mentions LONGDATACOMPAT anywhere, the whole specific string is cleared, so
        ' none of its terms reach the final append.
        If Not String.IsNullOrEmpty(specific) AndAlso specific.IndexOf("LONGDATACOMPAT", StringComparison.OrdinalIgnoreCase) >= 0 Then
          specific = Nothing
        End If

      Case DbProviderType.DB2OleDb
        ' GetCredentials gives this provider the default ";Password=p;User ID=u" fragment;
        ' renaming turns it into ";Pwd=p;User ID=u". This copy is by value and does not flow back
        ' to the caller.
        credentials = credentials?.Replace(";Password=", ";Pwd=")
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, credentials)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Data Source={0}", database)
        End If
        ' For DB2OleDb, server goes under Location and database under Data Source, the reverse of
        ' the other variants.
        AddParameter(sb, "Location={0}", server)
        AddParameter(sb, "Mode=ReadWrite")

      Case DbProviderType.DB2Odbc
        AddParameter(sb, provider.ProviderID)
        ' Same host:port split as above, but the host name is written as given with no DNS lookup,
        ' and Protocol=TCPIP rides in the same fragment as Port.
        Dim pos As Integer = If(server?.IndexOf(":"c), -1)
        If pos < 0 Then
          AddParameter(sb, "Hostname={0}", server)
          AddParameter(sb, "Port={0};Protocol=TCPIP", "50000")
        ElseIf pos = 0 Then
          AddParameter(sb, "Hostname={0}", String.Empty)
          AddParameter(sb, "Port={0};Protocol=TCPIP", server.Substring(pos + 1))
        Else
          AddParameter(sb, "Hostname={0}", server.Substring(0, pos))
          AddParameter(sb, "Port={0};Protocol=TCPIP", server.Substring(pos + 1))
        End If
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)
        ' LONGDATACOMPAT=1 is added unless specific already assigns it; the search includes "=",
        ' so a bare mention of the word does not count.
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("LONGDATACOMPAT=", StringComparison.OrdinalIgnoreCase) < 0 Then
          AddParameter(sb, "LONGDATACOMPAT=1")
        End If
    End Select

  End Sub

  Private Shared Sub AddMySqlFeatures(sb As Text.StringBuilder, provider As DbProvider,
      server As String, database As String, ByRef specific As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.MySqlNet
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        AddParameter(sb, credentials)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        ' Add allowuservariables to current specified values
        Dim uservariables As String
        Dim myUservariables As String
        Const variables As String = "allowuservariables="
        Const myVariables As String = "Allow User Variables="
        ' The provider name compared here selects which of the two spellings of the user-variables
        ' key is written; the other spelling is treated as foreign and rewritten.
        Dim isMyProvider As Boolean = String.Equals(provider.ProviderName, "MySqlConnector", StringComparison.OrdinalIgnoreCase)
        If isMyProvider Then
          uservariables = myVariables
          myUservariables = variables
        Else
          uservariables = variables
          myUservariables = myVariables
        End If
        ' Empty specific gets key=True. If specific uses the other spelling, that key is renamed
        ' in place, keeping the caller's value, e.g. "allowuservariables=false" becomes "Allow
        ' User Variables=false" for the matched provider name. If neither spelling is present,
        ' key=True is added.
        If String.IsNullOrEmpty(specific) Then
          AddParameter(sb, uservariables & "True")
        ElseIf specific.IndexOf(uservariables, StringComparison.OrdinalIgnoreCase) < 0 Then
          Dim pos As Integer = specific.IndexOf(myUservariables, StringComparison.OrdinalIgnoreCase)
          If pos >= 0 Then
            specific = specific.Remove(pos, myUservariables.Length)
            specific = specific.Insert(pos, uservariables)
          Else
            AddParameter(sb, uservariables & "True")
          End If
        End If

      ' ODBC form: ProviderID first, and credentials come after Database rather than before it as
      ' in the .NET form.
      Case DbProviderType.MySqlOdbc
        AddParameter(sb, provider.ProviderID)
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)
    End Select

  End Sub

  ''' <summary>
  ''' NuoDbNet writes credentials before Database, while NuoDbOdbc leads with ProviderID and writes
  ''' them last.
  ''' </summary>
  Private Shared Sub AddNuoDbFeatures(sb As Text.StringBuilder, provider As DbProvider,
      server As String, database As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.NuoDbNet
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        AddParameter(sb, credentials)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If

      Case DbProviderType.NuoDbOdbc
        AddParameter(sb, provider.ProviderID)
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)
    End Select

  End Sub

  ''' <summary>
  ''' An empty database defaults to "postgres". database is by value here, so the caller's value
  ''' stays unchanged.
  ''' </summary>
  Private Shared Sub AddPostgreSqlFeatures(sb As Text.StringBuilder, provider As DbProvider,
      server As String, database As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.PostgreSqlNet
        If String.IsNullOrEmpty(database) Then
          database = "postgres"
        End If
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)

      Case DbProviderType.PostgreSqlOdbc
        If String.IsNullOrEmpty(database) Then
          database = "postgres"
        End If
        AddParameter(sb, provider.ProviderID)
        If Not String.IsNullOrEmpty(server) Then
          AddParameter(sb, "Server={0}", server)
        End If
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "Database={0}", database)
        End If
        AddParameter(sb, credentials)

    End Select

  End Sub

  ''' <summary>
  ''' All three SQLite variants take fileName over database as the data source; only the .NET and
  ''' ODBC forms add default options.
  ''' </summary>
  Private Shared Sub AddSqliteFeatures(sb As Text.StringBuilder, provider As DbProvider, database As String,
      filename As String, specific As String, credentials As String)

    Select Case provider.ProviderType
      Case DbProviderType.SQLiteNet
        AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(filename), database, filename))
        AddParameter(sb, credentials)
        ' Adds Version=3, FailIfMissing=True and Foreign Keys=True for each name that specific
        ' does not mention (case-insensitive substring test). For example, specific "Version=3"
        ' still gets the other two defaults.
        If String.IsNullOrEmpty(specific) Then
          AddParameter(sb, "Version=3;FailIfMissing=True;Foreign Keys=true")
        Else
          If specific.IndexOf("Version", StringComparison.OrdinalIgnoreCase) < 0 Then
            AddParameter(sb, "Version=3")
          End If
          If specific.IndexOf("FailIfMissing", StringComparison.OrdinalIgnoreCase) < 0 Then
            AddParameter(sb, "FailIfMissing=True")
          End If
          If specific.IndexOf("Foreign Keys", StringComparison.OrdinalIgnoreCase) < 0 Then
            AddParameter(sb, "Foreign Keys=True")
          End If
        End If

      ' The ODBC form enables FKSupport=true unless specific mentions FKSupport.
      Case DbProviderType.SQLiteOdbc
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "Database={0}", If(String.IsNullOrEmpty(filename), database, filename))
        AddParameter(sb, credentials)
        If String.IsNullOrEmpty(specific) Then
          AddParameter(sb, "FKSupport=true")
        ElseIf specific.IndexOf("FKSupport", StringComparison.OrdinalIgnoreCase) < 0 Then
          AddParameter(sb, "FKSupport=true")
        End If

      ' The OLE DB form has no ProviderID term here and adds no defaults.
      Case DbProviderType.SQLiteOleDb
        AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(filename), database, filename))
        AddParameter(sb, credentials)

    End Select

  End Sub

  Private Shared Sub AddSnowflakeFeatures(sb As Text.StringBuilder, provider As DbProvider,
      server As String, database As String, specific As String, credentials As String)

    ' domainName is 23 characters long, the constant removed below. .NET takes the account name
    ' without this suffix, while ODBC takes a full server name that ends with it.
    Dim domainName As String = ".snowflakecomputing.com"

    Select Case provider.ProviderType
      Case DbProviderType.SnowflakeNet
        ' Strips the suffix when present: "acct" followed by domainName becomes "acct", and a bare
        ' "acct" is used unchanged.
        If Not String.IsNullOrEmpty(server) AndAlso server.EndsWith(domainName, StringComparison.OrdinalIgnoreCase) Then
          server = server.Substring(0, server.Length - 23)
        End If
        AddParameter(sb, "account={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "db={0}", database)
        End If
        AddParameter(sb, credentials)

      Case DbProviderType.SnowflakeOdbc
        ' Appends the suffix when missing, so "acct" becomes "acct" followed by domainName.
        If Not String.IsNullOrEmpty(server) AndAlso Not server.EndsWith(domainName, StringComparison.OrdinalIgnoreCase) Then
          server &= domainName
        End If
        AddParameter(sb, provider.ProviderID)
        AddParameter(sb, "server={0}", server)
        If Not String.IsNullOrEmpty(database) Then
          AddParameter(sb, "database={0}", database)
        End If
        AddParameter(sb, credentials)
        ' Unless specific sets TIMEZONE, the local time zone from DbConnectHelper is added in IANA
        ' form; the term is skipped when the helper returns nothing.
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("TIMEZONE", StringComparison.OrdinalIgnoreCase) < 0 Then
          Dim timeZone As String = DbConnectHelper.GetLocalIanaTimeZone()
          If Not String.IsNullOrEmpty(timeZone) Then
            AddParameter(sb, "TIMEZONE={0}", timeZone)
          End If
        End If

    End Select

  End Sub

  Private Shared Sub AddDbfFeatures(sb As Text.StringBuilder, provider As DbProvider, fileName As String,
      ByRef specific As String)
    ' Removes the exact, case-sensitive text "ENGINEBEHAVIOR=0;" and "MVCOUNT=0;". specific is by
    ' reference, so the final append sees the shortened text.
    If Not String.IsNullOrEmpty(specific) Then
      specific = specific.Replace("ENGINEBEHAVIOR=0;", "").Replace("MVCOUNT=0;", "")
    End If
    ' Derives the folder-style data source. Empty gives "dBase Files", "C:\data\t.dbf" gives
    ' "C:\data\", a bare "t.dbf" gives ".\", a .dbc container is kept as is, an existing folder
    ' gets a trailing "\", an existing file gives its folder, and anything else passes through.
    Dim dbq As String
    If String.IsNullOrEmpty(fileName) Then
      dbq = "dBase Files"
    ElseIf fileName.EndsWith(".dbf", StringComparison.OrdinalIgnoreCase) Then
      dbq = If(String.IsNullOrEmpty(IO.Path.GetDirectoryName(fileName)), ".", IO.Path.GetDirectoryName(fileName)) & "\"
    ElseIf fileName.EndsWith(".dbc", StringComparison.OrdinalIgnoreCase) Then
      dbq = fileName
    ElseIf IO.Directory.Exists(fileName) Then
      If fileName.EndsWith("\", StringComparison.Ordinal) Then
        dbq = fileName
      Else
        dbq = fileName & "\"
      End If
    ElseIf IO.File.Exists(fileName) Then
      dbq = If(String.IsNullOrEmpty(IO.Path.GetDirectoryName(fileName)), ".", IO.Path.GetDirectoryName(fileName)) & "\"
    Else
      dbq = fileName
    End If
    ' A current-folder result is written as "." without the trailing backslash.
    If dbq = ".\" Then
      dbq = "."
    End If

    AddParameter(sb, provider.ProviderID)

    Select Case provider.ProviderType
      Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb
        AddParameter(sb, "Data Source={0}", dbq)
        ' Extended Properties=dBASE IV is added unless specific already supplies an Extended
        ' Properties term.
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) < 0 Then
          AddParameter(sb, "Extended Properties=dBASE IV")
        End If

      Case DbProviderType.VfpOleDb
        AddParameter(sb, "Data Source={0}", dbq)

      ' With no file, the ODBC form refers to the data source "dBase Files". specific is then
      ' replaced by DbConnectionStrings.RemoveTerm's result for "defaultdir".
      Case DbProviderType.DbfOdbc
        If String.IsNullOrEmpty(fileName) Then
          AddParameter(sb, "datasource=dBase Files")
        Else
          AddParameter(sb, "dbq={0}", dbq)
        End If
        specific = DbConnectionStrings.RemoveTerm(specific, "defaultdir")

    End Select
  End Sub

  ''' <summary>
  ''' specific is by value here and only searched, never changed.
  ''' </summary>
  Private Shared Sub AddExcelFeatures(sb As Text.StringBuilder, provider As DbProvider,
      fileName As String, specific As String)
    AddParameter(sb, provider.ProviderID)

    Select Case provider.ProviderType
      Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb
        AddParameter(sb, "Data Source={0}", fileName)
        ' A caller-supplied Extended Properties wins: the Sub returns and no default is written.
        If Not String.IsNullOrEmpty(specific) AndAlso specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) >= 0 Then
          Return
        End If

        ' The default is quoted so its inner semicolons stay inside one property; Ace gets Excel
        ' 12.0 and Jet gets Excel 8.0, both with HDR=YES;IMEX=1.
        If provider.ProviderType = DbProviderType.ExcelAceOleDb Then
          AddParameter(sb, "Extended Properties=""Excel 12.0;HDR=YES;IMEX=1""")
        Else
          AddParameter(sb, "Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
        End If

      Case DbProviderType.ExcelOdbc
        AddParameter(sb, "dbq={0}", fileName)
        ' The ODBC form adds ReadOnly=0 unless specific mentions ReadOnly.
        If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("ReadOnly", StringComparison.OrdinalIgnoreCase) < 0 Then
          AddParameter(sb, "ReadOnly=0")
        End If

    End Select
  End Sub

  Private Shared Sub AddCsvFeatures(sb As Text.StringBuilder, provider As DbProvider,
      fileName As String, ByRef specific As String)
    ' CSV drivers take a folder rather than a file, so the file name is first turned into a folder
    ' path by GetDbq.
    Dim dbq As String = GetDbq(fileName)
    AddParameter(sb, provider.ProviderID)

    Select Case provider.ProviderType
      Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb
        AddParameter(sb, "Data Source={0}", dbq)
        If Not String.IsNullOrEmpty(specific) AndAlso specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) >= 0 Then
          Return
        End If

        AddParameter(sb, "Extended Properties=""text;HDR=Yes;FMT=Delimited""")

      ' The ODBC form passes specific through RemoveTerm for "defaultdir"; specific is by
      ' reference, so the final append uses the result.
      Case DbProviderType.CsvOdbc
        AddParameter(sb, "dbq={0}", dbq)
        specific = DbConnectionStrings.RemoveTerm(specific, "defaultdir")

    End Select
  End Sub

  ''' <summary>
  ''' Turns a file or folder name into a folder path ending in "\": an existing folder "C:\data"
  ''' gives "C:\data\", and "C:\data\f.csv" gives "C:\data\". Empty, "." and names already ending in
  ''' "\" are returned unchanged.
  ''' </summary>
  Private Shared Function GetDbq(fileName As String) As String
    Dim result As String = fileName
    If Not String.IsNullOrEmpty(result) AndAlso Not result.EndsWith("\") AndAlso result <> "." Then
      Try
        If IO.Directory.Exists(result) Then
          result &= "\"
        Else
          result = IO.Path.GetDirectoryName(IO.Path.GetFullPath(result))
          If Not result.EndsWith("\") Then
            result &= "\"
          End If
        End If
      Catch ex As Exception
      End Try
    End If

    Return result
  End Function

  ''' <summary>
  ''' Resolves a host name or address through DNS. It returns Nothing for a Nothing input, an empty
  ''' lookup result or a lookup exception, and callers then write an empty address.
  ''' </summary>
  Private Shared Function HostIP(hostNameOrAddress As String) As String
    If hostNameOrAddress Is Nothing Then
      Return Nothing
    End If

    Try
      Dim ipes As IPAddress() = Dns.GetHostAddresses(hostNameOrAddress)
      For i As Integer = 0 To ipes.Length - 1
        ' The first address whose text contains a dot is returned, which selects a dotted IPv4
        ' form over IPv6 text. Otherwise the first address in any form is returned.
        If ipes(i).ToString.Contains("."c) Then
          Return ipes(i).ToString
        End If
      Next
      If ipes.Length = 0 Then
        Return Nothing
      End If
      Return ipes(0).ToString
    Catch ex As ArgumentException
      Return Nothing
    Catch ex As Sockets.SocketException
      Return Nothing
    End Try
  End Function
#Region "Web Connection String"
  ''' <summary>
  ''' Public overload for web services; argument types select the six-parameter MakeConnectionString
  ''' below rather than the database one.
  ''' </summary>
  Friend Shared Function WebConnectionString(provider As DbProvider, serviceUrl As String, type As String,
      version As Integer?, accept As String, userAgent As String) As String

    Return MakeConnectionString(provider, serviceUrl, type, version, accept, userAgent)

  End Function

  ''' <summary>
  ''' Unlike the database path, this one starts with ProviderName instead of ProviderID. Empty type,
  ''' accept or userAgent and a missing version are left out.
  ''' </summary>
  Private Shared Function MakeConnectionString(provider As DbProvider, serviceUrl As String, type As String,
      version As Integer?, accept As String, userAgent As String) As String

    If provider Is Nothing Then
      Return Nothing
    End If

    Dim sb As New Text.StringBuilder

    AddParameter(sb, provider.ProviderName)
    AddParameter(sb, "Data Source={0}", serviceUrl)
    If Not String.IsNullOrEmpty(type) Then
      AddParameter(sb, "Type={0}", type)
    End If
    If version.HasValue Then
      AddParameter(sb, "Version={0}", version.Value)
    End If
    If Not String.IsNullOrEmpty(accept) Then
      ' Values containing ";" are wrapped in double quotes so they are not split as separators:
      ' accept "a;b" gives Accept="a;b".
      AddParameter(sb, "Accept={0}", If(accept.IndexOf(";"c) >= 0, """" & accept & """", accept))
    End If
    If Not String.IsNullOrEmpty(userAgent) Then
      AddParameter(sb, "UserAgent={0}", If(userAgent.IndexOf(";"c) >= 0, """" & userAgent & """", userAgent))
    End If

    Return sb.ToString

  End Function
#End Region
#Region "Get Local File Connection String"
  ''' <summary>
  ''' Maps a local file to a working connection string by extension, returning fileName unchanged
  ''' when nothing better is found.
  ''' </summary>
  Friend Shared Function GetLocalFileConnectionString(fileName As String) As String
    Dim ext As String = IO.Path.GetExtension(fileName)
    ' GetExtension gives an empty result for names without an extension, and such names come back
    ' unchanged.
    If String.IsNullOrEmpty(ext) Then
      Return fileName
    End If

    ext = ext.ToUpperInvariant
    Select Case ext
      ' .SDF and .DB files get fixed strings built on the name as given, with no full-path
      ' expansion and no probe.
      Case ".SDF"
        Return "System.Data.SqlServerCe.4.0;Data Source=" & fileName

      Case ".DB"
        Return "System.Data.SQLite;Data Source=" & fileName & ";Version=3;Foreign Keys=true;"

      Case Else
        Dim connStr As String = Nothing
        ' Other extensions work from the full path, resolved against the current directory, and
        ' from its folder.
        Dim fileFullName As String = IO.Path.GetFullPath(fileName)
        Dim fileFullDir As String = IO.Path.GetDirectoryName(fileFullName)
        Select Case ext
          Case ".XLS", ".XLSX", ".XLSM", ".XLSB"
            ' 64-bit processes try only the listed 64-bit-capable candidates. 32-bit processes try
            ' the older .XLS-only candidates first and return the first one that opens, then fall
            ' through to the same list.
            If Environment.Is64BitProcess Then
              connStr = GetLocalFileConnectionString(New String() {
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileFullName & ";Extended Properties=Excel 12.0",
                "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fileFullName & ";Extended Properties=Excel 12.0",
                "Driver=Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb);dbq=" & fileFullName})
            Else
              If ext = ".XLS" Then
                connStr = GetLocalFileConnectionString(New String() {
                  "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fileFullName & ";Extended Properties=Excel 8.0",
                  "Driver=Microsoft Excel Driver (*.xls);dbq=" & fileFullName})
                If Not String.IsNullOrEmpty(connStr) Then
                  Return connStr
                End If
              End If
              connStr = GetLocalFileConnectionString(New String() {
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileFullName & ";Extended Properties=Excel 12.0",
                "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fileFullName & ";Extended Properties=Excel 12.0",
                "Driver=Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb);dbq=" & fileFullName})
            End If
          ' dBase data sources are the folder with a trailing backslash, not the file itself.
          Case ".DBF"
            If Environment.Is64BitProcess Then
              connStr = GetLocalFileConnectionString(New String() {
                          "Driver=Microsoft Access dBASE Driver (*.dbf, *.ndx, *.mdx);dbq=" & fileFullDir & "\",
                          "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileFullDir & "\;Extended Properties=dBASE IV",
                          "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fileFullDir & "\;Extended Properties=dBASE IV"})
            Else
              connStr = GetLocalFileConnectionString(New String() {
                          "Driver=Microsoft dBase Driver (*.dbf);dbq=" & fileFullDir & "\",
                          "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fileFullDir & "\;Extended Properties=dBASE IV",
                          "Provider=VFPOLEDB;Data Source=" & fileFullDir & "\"})
            End If
          ' For text files the OLE DB candidates take the folder without a trailing backslash,
          ' while the ODBC candidate adds one.
          Case ".CSV", ".TXT"
            If Environment.Is64BitProcess Then
              connStr = GetLocalFileConnectionString(New String() {
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileFullDir & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fileFullDir & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                "Driver=Microsoft Access Text Driver (*.txt, *.csv);dbq=" & fileFullDir & "\"})
            Else
              connStr = GetLocalFileConnectionString(New String() {
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fileFullDir & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fileFullDir & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fileFullDir & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                "Driver={Microsoft Text Driver (*.txt; *.csv)};dbq=" & fileFullDir & "\"})
            End If
        End Select
        ' Covers both an unlisted extension (connStr never set) and a list where no candidate
        ' opened.
        If String.IsNullOrEmpty(connStr) Then
          Return fileName
        Else
          Return connStr
        End If
    End Select
  End Function

  ''' <summary>
  ''' Tries each candidate in order and returns the first one that opens and closes without an
  ''' exception, or Nothing when none does.
  ''' </summary>
  Private Shared Function GetLocalFileConnectionString(connectionStrings As IList(Of String)) As String
    Dim cn As DbConnection = Nothing
    Dim oldb = DbProviderFactories.GetFactory("System.Data.OleDb")
    Dim odbc = DbProviderFactories.GetFactory("System.Data.Odbc")
    Try
      For Each str As String In connectionStrings
        Try
          If String.IsNullOrEmpty(str) Then
            Continue For
          End If
          ' Candidates beginning with "Provider" (any case) are opened through the OLE DB factory;
          ' all others go through ODBC.
          If str.StartsWith("Provider", StringComparison.OrdinalIgnoreCase) Then
            cn = oldb.CreateConnection
          Else
            cn = odbc.CreateConnection
          End If
          cn.ConnectionString = str
          ' Opening is the real test that the driver is installed and accepts the string for this
          ' file; it does full connection work, not just parsing.
          cn.Open()
          cn.Close()
          cn = Nothing
          Return str
        Catch ex As Exception
          cn?.Dispose()
          cn = Nothing
        End Try
      Next
    Finally
      ' Disposes a connection still held if the loop is left with one assigned.
      cn?.Dispose()
    End Try
    Return Nothing
  End Function
#End Region
End Class
End Namespace
