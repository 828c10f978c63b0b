' Describes each supported database server kind as one DbServer object holding its SQL dialect
' settings: capability flags, identifier and statement format strings, parameter regexes, data
' types and a per-type queries object. GetServer builds each object lazily under a lock and caches
' it per DbServerType, so every caller shares the same instance and sees any change made to its
' settable properties. The constructor fills ANSI-style defaults. The name helpers strip, split
' and re-quote schema-qualified identifiers, taking the last character of ObjectNameFormat or
' ColumnNameFormat as the closing delimiter. GetSelectCommandText pads clauses with separators and
' fills SelectFormat, SelectTopFormat or SelectTopSkipFormat, and IsPrimaryKeyViolation reads
' provider exception properties by reflection.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports System.StringComparer
Imports System.Text
Imports System.Text.RegularExpressions

Namespace DbCore
    ''' <summary>
    ''' Base class for all database servers
    ''' </summary>
    Friend Class DbServer

        ''' <summary>
        ''' The constructor indexes this array by the integer value of DbServerType, so the entries
        ''' must stay in the enum's numeric order; a type whose value lies outside these 19 entries
        ''' throws IndexOutOfRangeException there.
        ''' </summary>
        Private Shared ReadOnly ServerTypeNames() As String = New String() {"NotInitialized",
            "Unknown", "SqlServer", "PostgreSQL", "MySQL", "Oracle", "DB2", "NuoDB", "Snowflake", "SqlServerCE",
            "SQLite", "OData", "DBGate", "Text", "DBF", "FoxPro", "Excel", "CSV", "Access"}

#Region " Server Factory "

        ''' <summary>
        ''' Holds 19 slots, indices 0 to 18, one per entry in ServerTypeNames. A DbServerType value
        ''' above 18 makes GetServer throw IndexOutOfRangeException.
        ''' </summary>
        Private Shared ReadOnly Servers(18) As DbServer
        ''' <summary>
        ''' Serializes only the creation step in GetServer; reads of an already filled slot do not
        ''' take it.
        ''' </summary>
        Private Shared ReadOnly GetServerLock As New Object()

        ''' <summary>
        ''' Returns the single cached instance for a server type, creating it on first request; an
        ''' unfilled slot is checked twice, once without and once inside the lock.
        ''' </summary>
        Friend Shared Function GetServer(serverType As DbServerType) As DbServer
            ' Fast path: a filled slot is returned without locking.
            Dim [shared] As DbServer = Servers(CInt(serverType))

            If [shared] Is Nothing Then
                SyncLock GetServerLock
                    ' Re-read inside the lock because another thread may have filled the slot
                    ' while this one waited; without it, two instances could be built and callers
                    ' could end up holding different objects for one type.
                    [shared] = Servers(CInt(serverType))

                    If [shared] Is Nothing Then
                        ' Types without their own case here, such as Unknown or NotInitialized,
                        ' fall to the Else branch and get a DbServerUnknown that keeps the
                        ' requested type.
                        Select Case serverType
                            Case DbServerType.SqlServer
                                [shared] = New DbServerSqlServer

                            Case DbServerType.SqlServerCE
                                [shared] = New DbServerSqlServerCE

                            Case DbServerType.Oracle
                                [shared] = New DbServerOracle

                            Case DbServerType.DB2
                                [shared] = New DbServerDB2

                            Case DbServerType.MySQL
                                [shared] = New DbServerMySQL

                            Case DbServerType.NuoDB
                                [shared] = New DbServerNuoDB

                            Case DbServerType.PostgreSQL
                                [shared] = New DbServerPostgreSQL

                            Case DbServerType.SQLite
                                [shared] = New DbServerSQLite

                            Case DbServerType.Snowflake
                                [shared] = New DbServerSnowflake

                            Case DbServerType.DBF
                                [shared] = New DbServerDbf(serverType)

                            Case DbServerType.FoxPro
                                [shared] = New DbServerFoxPro

                            Case DbServerType.Excel
                                [shared] = New DbServerExcel

                            Case DbServerType.CSV
                                [shared] = New DbServerCsv

                            Case DbServerType.OData
                                [shared] = New DbServerOData

                            Case DbServerType.Text
                                [shared] = New DbServerText

                            Case Else
                                [shared] = New DbServerUnknown(serverType)

                        End Select

                        ' The slot is written only after the instance is fully constructed and
                        ' while the lock is held, so later lock-free reads in the fast path see
                        ' either Nothing or the finished object.
                        Servers(CInt(serverType)) = [shared]
                    End If
                End SyncLock
            End If

            Return [shared]
        End Function

#End Region  ' Server Factory

#Region " Provider Type "

        Private _ServerType As DbServerType
        Private _ServerTypeName As String

        Public ReadOnly Property ServerType() As DbServerType
            Get
                Return Me._ServerType
            End Get
        End Property

        Public ReadOnly Property ServerTypeName() As String
            Get
                Return Me._ServerTypeName
            End Get
        End Property

        ''' <summary>
        ''' Sets the defaults shared by every server kind: a SQL server with schemas, stored
        ''' procedures, transactions, integrated security and password, quoting identifiers
        ''' ANSI-style with double quotes.
        ''' </summary>
        Friend Sub New(serverType As DbServerType)
            Me._ServerType = serverType
            ' The display name is taken by position, so a DbServerType value of 3 yields the
            ' fourth entry of ServerTypeNames.
            _ServerTypeName = ServerTypeNames(CInt(serverType))
            DefaultProvider = Nothing
            PortDelimiter = Nothing

            IsServerSupported = True
            IsServerRequired = True
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = True
            IsDatabaseDiscoverable = False
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = True
            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = True
            IsCommandTimeoutSupported = True
            IsFolderAsDatabase = False
            IsFileNameSupported = False
            FileNameFilter = String.Empty
            IsSqlDB = True
            IsStoredProcedureSupported = True
            IsTransactionSupported = True
            IsMultiCommandsSupported = False
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True
            IsSchemaRequired = True
            IsSchemaSupported = True
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False

            ' Identifiers default to ANSI double quotes; GetCanonicColumnName and
            ' GetCanonicObjectInternal read the closing character of these formats to decide which
            ' character to double inside a name.
            DelimitedChar = """"c
            ObjectNameFormat = """{0}"""
            ColumnNameFormat = """{0}"""
            ParameterNameFormat = Nothing
            CodeParameterFormat = Nothing
            ' Parameter names are numbered, so 3 formats as "@P3".
            CommandParameterNameFormat = "@P{0}"
            StringValueFormat = "'{0}'"

            ' By default, parameters in SQL text are found in the @name form; the pattern and the
            ' regex are separate properties and both are assigned here.
            SqlParameterPattern = SqlServerParameterPattern
            SqlParameterRegex = SqlServerParameterRegex

            ScriptGroupTerminator = String.Empty
            ScriptBatchTerminator = ";"
            ScriptPrintCommand = "-- print"
            ExecuteProcedureFormat = Nothing
            ' The doubled braces are format escapes, so formatting with a procedure name and an
            ' argument list yields "{CALL name(args)}", the ODBC call escape syntax.
            OdbcExecuteProcedureFormat = "{{CALL {0}({1})}}"
            OdbcExecuteEmptyProcedureFormat = "{{CALL {0}()}}"
            ' SelectTopFormat and SelectTopSkipFormat stay unset in the base, so
            ' GetSelectCommandText can only format a query without a row limit until they are set.
            SelectFormat = AnsiSelectFormat
            SelectTopFormat = Nothing
            SelectFieldValues = Nothing

            InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2})"
            UpdateRowFormat = "UPDATE {0} SET {1} WHERE {2}"
            DeleteRowFormat = "DELETE FROM {0} WHERE {1}"
            InsertIdentityOnFormat = Nothing
            InsertIdentityOffFormat = Nothing

            ' Formatting with 500 gives "-- print Processed 500 total records;" followed by CRLF.
            PrintTotalFormat = "-- print Processed {0} total records;" & vbCrLf

            GetDatabaseName = Nothing
            GetDatabases = Nothing
            InformationSchemaObjectParameters = Nothing
            InformationSchemaObjectParameterFormatString = Nothing
            DataTypeNameInt64 = "bigint"
            DataTypeNameDouble = "double"
            DataTypeNameDecimal = "decimal"
        End Sub

#End Region  ' Provider Type

#Region " Properties "

        Friend Shared Property LocalIanaTimeZone As String

        Public Property Name As String
        Public Property DefaultProvider As String
        Public Property PortDelimiter As String
        Public Property IsServerSupported As Boolean
        Public Property IsServerRequired As Boolean
        Public Property IsServerNameCaseSensitive As Boolean
        Public Property IsDatabaseSupported As Boolean
        Public Property IsDatabaseDiscoverable As Boolean
        Public Property IsIntegratedSecuritySupported As Boolean
        Public Property IsIntegratedSecurityByDefault As Boolean
        Public Property IsUserNameSupported As Boolean
        Public Property IsPasswordSupported As Boolean
        Public Property IsPasswordRequired As Boolean
        Public Property IsCommandTimeoutSupported As Boolean
        Public Property IsFolderAsDatabase As Boolean
        Public Property IsFileNameSupported As Boolean
        Public Property FileNameFilter As String
        Public Property IsSqlDB As Boolean
        Public Property IsStoredProcedureSupported As Boolean
        Public Property IsTransactionSupported As Boolean
        Public Property IsMultiCommandsSupported As Boolean
        Public Property IsFrameworkSupported As Boolean
        Public Property IsQueryListSupported As Boolean
        Public Property IsSavingChangesSupported As Boolean
        Public Property IsSchemaRequired As Boolean = True
        Public Property IsSchemaSupported As Boolean = True
        Public Property IsDatabaseObjectInUppercase As Boolean
        Public Property IsDatabaseObjectInLowercase As Boolean
        Public Property IsColumnNameInUppercase As Boolean
        Public Property IsColumnNameInLowercase As Boolean
        Public Property DelimitedChar As Char
        Public Property ObjectNameFormat As String
        Public Property ColumnNameFormat As String
        Public Property ParameterNameFormat As String
        Public Property CodeParameterFormat As String
        Public Property CommandParameterNameFormat As String
        Public Property StringValueFormat As String

        Friend Const SqlServerParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>@(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?=[^=\w]|$)"
        ''' <summary>
        ''' Same rules as the SQL Server pattern, but the parameter prefix is a colon, as in ":id".
        ''' </summary>
        Friend Const OracleParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>:(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?=[^=\w]|$)"
        ''' <summary>
        ''' Matches "{name}" or "{name=value}", allowing spaces around "=", with the value running
        ''' up to the closing brace or a line break. "{top = 10}" gives name "top" and value "10".
        ''' </summary>
        Friend Const UrlParameterPattern As String = "(?<d>{(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*)(?: *= *(?<value>[^}\r\n]*))?})"

        ''' <summary>
        ''' Each regex is built and compiled once for the process and shared by every server
        ''' instance.
        ''' </summary>
        Friend Shared ReadOnly SqlServerParameterRegex As New Regex(SqlServerParameterPattern, RegexOptions.Compiled)
        Friend Shared ReadOnly OracleParameterRegex As New Regex(OracleParameterPattern, RegexOptions.Compiled)
        Friend Shared ReadOnly UrlParameterRegex As New Regex(UrlParameterPattern, RegexOptions.Compiled)

        Private _SqlParameterPattern As String
        Private _SqlParameterRegex As Regex

        ''' <summary>
        ''' The setter only stores the value; it does not rebuild SqlParameterRegex, so a different
        ''' pattern needs the matching regex assigned as well.
        ''' </summary>
        Public Property SqlParameterPattern As String
            Get
                Return _SqlParameterPattern
            End Get
            Set(value As String)
                _SqlParameterPattern = value
            End Set
        End Property

        Public Property SqlParameterRegex As Regex
            Get
                Return _SqlParameterRegex
            End Get
            Set(value As Regex)
                _SqlParameterRegex = value
            End Set
        End Property

        ''' <summary>
        ''' Calls the overridable overload with no time zone.
        ''' </summary>
        Public Function GetSessionPreamble() As String
            Return GetSessionPreamble(timeZone:=Nothing)
        End Function

        ''' <summary>
        ''' The base server needs no session setup and returns Nothing; server kinds that do need it
        ''' override this.
        ''' </summary>
        Public Overridable Function GetSessionPreamble(timeZone As String) As String
            Return Nothing
        End Function

        Public Property ScriptGroupTerminator As String
        Public Property ScriptBatchTerminator As String
        Public Property ScriptPrintCommand As String
        Public Property SelectFunctionFormat As String
        Public Property ExecuteProcedureFormat As String
        Public Property OdbcExecuteProcedureFormat As String

        ''' <summary>
        ''' The SELECT formats carry no spaces around their placeholders because
        ''' GetSelectCommandText pads each clause with its separator before formatting. {4} is the
        ''' row limit and {5} is the offset.
        ''' </summary>
        Friend Const AnsiCallFormat As String = "CALL {0}({1})"
        Friend Const AnsiSelectFormat As String = "SELECT{0}FROM{1}{2}{3}"
        Friend Const AnsiSelectTopFormat As String = "SELECT{0}FROM{1}{2}{3} LIMIT {4}"
        Friend Const AnsiSelectTopSkipFormat As String = "SELECT{0}FROM{1}{2}{3} LIMIT {4} OFFSET {5}"

        Public Property OdbcExecuteEmptyProcedureFormat As String

        ''' <summary>
        ''' The lookup is case-insensitive. Keys are either an object type alone or the object type
        ''' joined to a provider class type with "_". The base constructor adds no entries.
        ''' </summary>
        Private Protected ReadOnly Property ExecuteFormats As New Dictionary(Of String, String)(OrdinalIgnoreCase)

        ''' <summary>
        ''' The most specific key wins. For objectType "Function", "Function_" plus the provider
        ''' type name is tried first, then "Function", and if neither is present
        ''' ExecuteProcedureFormat is returned, which is Nothing in the base. An empty objectType
        ''' skips the middle lookup.
        ''' </summary>
        Public Function ExecuteFormat(objectType As String, providerType As DbProviderClassType) As String
            Dim sFormat As String = Nothing

            If _ExecuteFormats.TryGetValue(objectType & "_" & providerType.ToString(), sFormat) Then
                Return sFormat
            ElseIf Not String.IsNullOrEmpty(objectType) AndAlso _ExecuteFormats.TryGetValue(objectType, sFormat) Then
                Return sFormat
            Else
                Return ExecuteProcedureFormat
            End If
        End Function

        Public Property SelectFormat As String
        Public Property SelectTopFormat As String
        Public Property SelectTopSkipFormat As String
        Public Property ExpandFromTopSkipFormat As String
        Public Property OrderByNullFirst As String
        Public Property SelectFieldValues As String

        Friend Property SelectIdentity As String
        Friend Property SelectRowNumberFormat As String

        Public Property InsertRowFormat As String
        Public Property UpdateRowFormat As String
        Public Property DeleteRowFormat As String
        Public Property InsertIdentityOnFormat As String
        Public Property InsertIdentityOffFormat As String
        Public Property InsertReturnRowFormat As String
        ''' <summary>
        ''' True once a server kind sets InsertReturnRowFormat to a non-empty format.
        ''' </summary>
        Public ReadOnly Property HasInsertReturn As Boolean
            Get
                Return Not String.IsNullOrEmpty(InsertReturnRowFormat)
            End Get
        End Property

        Public Property PrintTotalFormat As String

        ''' <summary>Formats a command, adding a terminator and a line break if needed.</summary>
        Public Shared Function FormatBatchCommand(command As String) As String
            ' Null or empty commands come back unchanged. Otherwise only the last character is
            ' inspected.
            If String.IsNullOrEmpty(command) Then Return command

            ' "SELECT 1" becomes "SELECT 1;" plus a newline, "SELECT 1;" only gains the newline,
            ' and text already ending in CR or LF is returned as is.
            Select Case command(command.Length - 1)
                Case ControlChars.Cr, ControlChars.Lf : Return command
                Case ";"c : Return command & Environment.NewLine
                Case Else : Return command & ";" & Environment.NewLine
            End Select
        End Function

        Public Property DataTypeNameInt64 As String
        Public Property DataTypeNameDouble As String
        Public Property DataTypeNameDecimal As String

        Public Property GetDatabaseName As String
        Public Property GetDatabases As String
        Public Property InformationSchemaObjectParameters As String
        Public Property InformationSchemaObjectParameterFormatString As String

        ''' <summary>
        ''' Builds a parenthesized derived table with one SELECT per parameter, joined by UNION ALL,
        ''' so parameter metadata can be queried like a table. An empty list returns Nothing.
        ''' </summary>
        Friend Function GetInformationSchemaObjectParameters(schema As String, name As String,
                                                             parameterNames As IList(Of String)) As String
            If parameterNames.Count = 0 Then Return Nothing

            Dim sb As New StringBuilder

            sb.Append("("c)

            For n = 0 To parameterNames.Count - 1
                If n > 0 Then
                    sb.AppendLine()
                    sb.Append("UNION ALL ")
                End If

                sb.Append("SELECT")
                ' Format arguments are {0} schema, {1} name, {2} the 1-based position, {3} the
                ' parameter name with every "@" removed and {4} the literal type "variant". "@id"
                ' as the second parameter gives position 2 and name "id".
                sb.AppendFormat(CultureInfo.InvariantCulture, InformationSchemaObjectParameterFormatString,
                                schema, name, n + 1, parameterNames(n).Replace("@", ""), "variant")

                ' Oracle and DB2 need a dummy table after a SELECT that has no table of its own;
                ' other servers need nothing appended.
                Select Case _ServerType
                    Case DbServerType.Oracle
                        sb.Append(" FROM DUAL")

                    Case DbServerType.DB2
                        sb.Append(" FROM SYSIBM.SYSDUMMY1")

                End Select

                sb.AppendLine()
            Next

            sb.Append(")"c)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Signature for a server-specific parser that turns a routine's raw parameter list text
        ''' into SQL.
        ''' </summary>
        Friend Delegate Function ParamListParserDelegate(schema As String, name As String, paramList As String) _
            As String

        Friend _ParamListParser As ParamListParserDelegate

        ''' <summary>
        ''' Returns Nothing when no parser is assigned, so callers must handle a missing result.
        ''' </summary>
        Friend Function ParamListParser(schema As String, name As String, paramList As String) As String
            If _ParamListParser Is Nothing Then Return Nothing

            Return _ParamListParser.Invoke(schema, name, paramList)
        End Function

        ''' <summary>
        ''' Schemas treated as read-only, compared case-insensitively, so "sys" and "SYS" both
        ''' match.
        ''' </summary>
        Private ReadOnly _ReadOnlySchemas As New HashSet(Of String)(OrdinalIgnoreCase) From {
            "SYS", "SYSTEM", "INFORMATION_SCHEMA", "db_owner", "IBMSYS", "SYSCAT", "mysql"}

        ''' <summary>
        ''' Exposes the live set rather than a copy. Because GetServer shares one instance per type,
        ''' an added schema is seen by every caller of that server type.
        ''' </summary>
        Public ReadOnly Property ReadOnlySchemas() As ISet(Of String)
            Get
                Return _ReadOnlySchemas
            End Get
        End Property

        Public ReadOnly Property IsSaveToDB() As Boolean
            Get
                ' Only the Unknown and NotInitialized types report false.
                Return _ServerType <> DbServerType.Unknown AndAlso _ServerType <> DbServerType.NotInitialized
            End Get
        End Property

        Public ReadOnly Property IsOData As Boolean
            Get
                Return ServerType = DbServerType.OData
            End Get
        End Property

        Public ReadOnly Property IsText As Boolean
            Get
                Return ServerType = DbServerType.Text
            End Get
        End Property

        ''' <summary>
        ''' Every relational server kind plus the file-based DBF, FoxPro, Excel and CSV kinds use
        ''' the database wizard.
        ''' </summary>
        Public ReadOnly Property UseDatabaseConnectionWizard As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE,
                        DbServerType.Snowflake, DbServerType.MySQL, DbServerType.PostgreSQL, DbServerType.DB2,
                        DbServerType.Oracle, DbServerType.NuoDB, DbServerType.SQLite
                        Return True

                    Case DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel, DbServerType.CSV
                        Return True

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Only OData uses the web wizard.
        ''' </summary>
        Public ReadOnly Property UseWebConnectionWizard As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.OData
                        Return True

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Only Text uses the file wizard; the DBF, FoxPro, Excel and CSV case returns false, the
        ''' same as the Else branch.
        ''' </summary>
        Public ReadOnly Property UseFileConnectionWizard As Boolean
            Get
                Select Case ServerType
                    Case DbServerType.Text : Return True

                    Case DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel, DbServerType.CSV
                        Return False

                    Case Else
                        Return False
                End Select
            End Get
        End Property

#End Region  ' Properties

#Region " Public Methods (Canonic Names) "

        ''' <summary>
        ''' Uses this server's ColumnNameFormat.
        ''' </summary>
        Public Function GetCanonicColumnName(name As String) As String
            Return GetCanonicColumnName(name, ColumnNameFormat)
        End Function

        ''' <summary>
        ''' The last character of the format is the closing delimiter, and each occurrence of it
        ''' inside the name is doubled before wrapping. With "[{0}]", "a]b" becomes "[a]]b]". A
        ''' format ending in "}", such as "{0}", leaves the name unchanged, as do a null name or a
        ''' null format.
        ''' </summary>
        Public Shared Function GetCanonicColumnName(name As String, columnNameFormat As String) As String
            If String.IsNullOrEmpty(name) OrElse String.IsNullOrEmpty(columnNameFormat) Then Return name

            Dim delimiter As String = columnNameFormat(columnNameFormat.Length - 1)

            If delimiter = "}" Then Return name

            Return String.Format(CultureInfo.InvariantCulture, columnNameFormat, name.Replace(delimiter, delimiter & delimiter))
        End Function

        ''' <summary>
        ''' True when the name has no dot; a null or empty name counts as true.
        ''' </summary>
        Private Shared Function IsNameUserFriendly(name As String) As Boolean
            If String.IsNullOrEmpty(name) Then
                Return True
            Else
                Return name.IndexOfAny(New Char() {"."c}) < 0
            End If
        End Function

        ''' <summary>
        ''' Quotes only when needed. Schema "dbo" with name "Orders" returns "dbo.Orders". With a
        ''' "[{0}]" format, name "my.table" returns "[dbo].[my.table]", because an unquoted dot
        ''' would split it. When schemas are not supported, the parts are always joined unquoted.
        ''' </summary>
        Public Function GetQueryObject(schema As String, name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing

            schema = RemoveNameBrackets(schema)
            name = RemoveNameBrackets(name)

            If IsSchemaSupported AndAlso (Not IsNameUserFriendly(name) OrElse
                Not IsNameUserFriendly(schema)) Then

                Return GetCanonicObjectInternal(schema, name)
            ElseIf String.IsNullOrEmpty(schema) Then
                Return name
            Else
                Return schema & "." & name
            End If
        End Function

        ''' <summary>
        ''' Without schema support the whole string, less one pair of outer quotes, is one name.
        ''' Otherwise it is split by ParseQueryObject, and any database part is dropped.
        ''' </summary>
        Public Function GetCanonicObject(objectName As String) As String
            If String.IsNullOrEmpty(objectName) Then Return Nothing

            If Not IsSchemaSupported Then
                Return GetCanonicObjectInternal(Nothing, RemoveNameBrackets(objectName))
            End If

            Dim schema As String = Nothing
            Dim name As String = Nothing

            ParseQueryObject(objectName, schema, name)
            Return GetCanonicObjectInternal(schema, name)
        End Function

        ''' <summary>
        ''' Strips existing quotes first so GetCanonicObjectInternal can requote the parts with this
        ''' server's own delimiter.
        ''' </summary>
        Public Function GetCanonicObject(schema As String, name As String) As String
            If schema Is Nothing AndAlso name Is Nothing Then Return Nothing

            schema = RemoveNameBrackets(schema)
            name = RemoveNameBrackets(name)

            Return GetCanonicObjectInternal(schema, name)
        End Function

        ''' <summary>
        ''' AndAlso binds tighter than OrElse, so this returns Nothing when both parts are null or
        ''' when ObjectNameFormat is null.
        ''' </summary>
        Private Function GetCanonicObjectInternal(schema As String, name As String) As String
            If schema Is Nothing AndAlso name Is Nothing OrElse ObjectNameFormat Is Nothing Then
                Return Nothing
            End If

            ' The closing character of ObjectNameFormat decides the escaping rule below.
            Dim delimiter As String = ObjectNameFormat(ObjectNameFormat.Length - 1)

            ' For "]" and for double-quote or backtick formats, the closing character is doubled
            ' inside a part unless that part is already wrapped in the same quotes. Schema "dbo"
            ' with name "a]b" gives "[dbo].[a]]b]". Any other format skips escaping.
            If delimiter = "]" Then
                If Not String.IsNullOrEmpty(schema) Then
                    If Not schema.StartsWith("[", StringComparison.Ordinal) OrElse Not schema.EndsWith(
                        delimiter, StringComparison.Ordinal) Then

                        schema = schema.Replace(delimiter, delimiter & delimiter)
                    End If
                End If

                If Not String.IsNullOrEmpty(name) Then
                    If Not name.StartsWith("[", StringComparison.Ordinal) OrElse Not name.EndsWith(
                        delimiter, StringComparison.Ordinal) Then

                        name = name.Replace(delimiter, delimiter & delimiter)
                    End If
                End If
            ElseIf delimiter = """" OrElse delimiter = "`" Then
                If Not String.IsNullOrEmpty(schema) Then
                    If Not schema.StartsWith(delimiter, StringComparison.Ordinal) OrElse
                        Not schema.EndsWith(delimiter, StringComparison.Ordinal) Then

                        schema = schema.Replace(delimiter, delimiter & delimiter)
                    End If
                End If

                If Not String.IsNullOrEmpty(name) Then
                    If Not name.StartsWith(delimiter, StringComparison.Ordinal) OrElse Not name.EndsWith(
                        delimiter, StringComparison.Ordinal) Then

                        name = name.Replace(delimiter, delimiter & delimiter)
                    End If
                End If
            End If

            ' Without a schema only the name is formatted. When schemas are unsupported,
            ' "schema.name" is wrapped as one identifier; otherwise each part is formatted
            ' separately and the two are joined with a dot.
            If String.IsNullOrEmpty(schema) Then
                Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
            Else
                If Not IsSchemaSupported Then
                    Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema & "." & name)
                Else
                    Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." &
                        String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
                End If
            End If
        End Function

        ''' <summary>
        ''' Formats both parts with ObjectNameFormat without stripping or escaping, so callers must
        ''' pass bare, already-safe names.
        ''' </summary>
        Friend Function QualifiedName(schema As String, name As String) As String
            If String.IsNullOrEmpty(schema) Then
                Return String.Format(CultureInfo.InvariantCulture, _ObjectNameFormat, name)
            Else
                Return (String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." &
                    String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name))
            End If
        End Function

        ''' <summary>
        ''' Removes one outer pair of [], `` or "" and undoubles the escaped closing character, so
        ''' "[a]]b]" becomes "a]b". Unquoted text comes back unchanged.
        ''' </summary>
        Friend Shared Function RemoveNameBrackets(name As String) As String
            If String.IsNullOrEmpty(name) Then Return name

            ' A single character such as "[" or a lone double quote starts and ends with the same
            ' character; this return keeps Substring from being given a negative length.
            If name.Length = 1 Then Return name

            If name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith("]", StringComparison.Ordinal) Then
                Return name.Substring(1, name.Length - 2).Replace("]]", "]")
            ElseIf name.StartsWith("`", StringComparison.Ordinal) AndAlso name.EndsWith("`", StringComparison.Ordinal) Then
                Return name.Substring(1, name.Length - 2).Replace("``", "`")
            ElseIf name.StartsWith("""", StringComparison.Ordinal) AndAlso name.EndsWith("""", StringComparison.Ordinal) Then
                Return name.Substring(1, name.Length - 2).Replace("""""", """")
            Else
                Return name
            End If
        End Function

        ''' <summary>
        ''' Split raw string into a schema-like string and a name-like string.
        ''' The separator is a dot (.), possibly enclosed with delimiters.
        ''' Example:
        '''     "[schema].[name]"   → schema   = "[schema]"
        '''                         → name     = "[name]"
        '''     "[na.me""]"         → schema   = null
        '''                         → name     = "[na.me""]"
        '''     "'15.62'"           → schema   = null
        '''                         → name     = "'15.62'"
        ''' </summary>
        ''' <param name="queryObject">Query object string to split</param>
        ''' <param name="schema">Receives the schema, or null if no separator was detected</param>
        ''' <param name="name">Receives the name, or queryObject if no separator was detected</param>
        Private Shared Sub SplitQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
            ' Both outputs are reset first, so callers can pass the input variable as one of the
            ' ByRef outputs, as ParseQueryObject does.
            schema = Nothing
            name = Nothing

            If String.IsNullOrEmpty(queryObject) Then Return

            ' String literals such as 'a.b' or N'a.b' are never split on their dots.
            If queryObject.EndsWith("'", StringComparison.Ordinal) Then
                If queryObject.StartsWith("'", StringComparison.Ordinal) OrElse
                        queryObject.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then
                    name = queryObject
                    Return
                End If
            End If

            Dim delimiter As String

            ' The first character picks the separator. A quoted first part must end with its
            ' closing quote followed by a dot, so dots inside "[na.me]" do not split it.
            If queryObject.StartsWith("[", StringComparison.Ordinal) Then
                delimiter = "]."
            ElseIf queryObject.StartsWith("""", StringComparison.Ordinal) Then
                delimiter = """."
            ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
                delimiter = "`."
            ElseIf queryObject = "." Then
                Return
            Else
                delimiter = "."
            End If

            ' The search starts at delimiter.Length minus 1, so a two-character separator is never
            ' looked for at the opening quote. With "[dbo].[t]", index is 4; schema takes the
            ' first 5 characters, "[dbo]", with its closing quote, and name is "[t]".
            Dim index = queryObject.IndexOf(delimiter, delimiter.Length - 1, StringComparison.Ordinal)

            ' Index 0 arises only with a plain "." separator: ".t" gives name "t" and no schema. A
            ' separator at the very end, as in "dbo.", gives a schema with no name.
            If index < 0 Then
                name = queryObject
            ElseIf index = 0 Then
                name = queryObject.Substring(delimiter.Length)
            ElseIf index + delimiter.Length = queryObject.Length Then
                schema = queryObject.Substring(0, index + delimiter.Length - 1)
            Else
                schema = queryObject.Substring(0, index + delimiter.Length - 1)
                name = queryObject.Substring(index + delimiter.Length)
            End If

            ' A dotted number, such as "10.00" or "15.62", is kept whole as the name instead of
            ' being split into schema "10" and name "00".
            If Not String.IsNullOrEmpty(name) AndAlso "0123456789".IndexOf(name(0)) >= 0 Then
                Dim decValue As Decimal
                ' The whole input is parsed with invariant culture, so "15.62" is rejoined while
                ' "dbo.1x" stays split into "dbo" and "1x".
                If Decimal.TryParse(queryObject, NumberStyles.Float, CultureInfo.InvariantCulture, decValue) Then
                    schema = Nothing
                    name = queryObject
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same as the four-part overload, with any leading database part discarded.
        ''' </summary>
        Friend Shared Sub ParseQueryObject(
            queryObject As String, ByRef schema As String, ByRef name As String)

            Dim database As String = Nothing
            ParseQueryObject(queryObject, database, schema, name)
        End Sub

        ''' <summary>
        ''' Splits up to three dot-separated parts and strips their quotes. "db.dbo.t" gives
        ''' database "db", schema "dbo" and name "t". "dbo.t" gives schema "dbo" and name "t". "t"
        ''' gives only a name.
        ''' </summary>
        Friend Shared Sub ParseQueryObject(
            queryObject As String, ByRef database As String, ByRef schema As String, ByRef name As String)

            database = Nothing
            schema = Nothing
            name = Nothing

            If String.IsNullOrEmpty(queryObject) Then Return

            Dim qs As String = Nothing
            Dim qo As String = Nothing
            Dim qn As String = Nothing

            SplitQueryObject(queryObject, qs, qo)

            ' With one part missing, the input had no usable separator or had one only at an edge,
            ' so there is nothing more to split.
            If qs Is Nothing OrElse qo Is Nothing Then
                schema = RemoveNameBrackets(qs)
                name = RemoveNameBrackets(qo)
            Else
                ' qo is passed both as input and as the schema output. The input is taken ByVal,
                ' so it still holds the old text when SplitQueryObject resets its schema output.
                SplitQueryObject(qo, qo, qn)
                ' The remainder held no further separator, so the first part is the schema rather
                ' than a database.
                If String.IsNullOrEmpty(qo) Then
                    schema = RemoveNameBrackets(qs)
                Else
                    database = RemoveNameBrackets(qs)
                    schema = RemoveNameBrackets(qo)
                End If

                name = RemoveNameBrackets(qn)
            End If
        End Sub

        ''' <summary>
        ''' Two servers are equal when their types match; two Nothing values are equal, and Nothing
        ''' never equals an instance.
        ''' </summary>
        Public Shared Overloads Function Equals(objA As DbServer, objB As DbServer) As Boolean
            If objA Is Nothing AndAlso objB Is Nothing Then Return True
            If objA Is Nothing OrElse objB Is Nothing Then Return False

            Return objA.ServerType = objB.ServerType
        End Function

        ''' <summary>
        ''' Orders by the numeric DbServerType value, with Nothing sorted before any instance.
        ''' </summary>
        Public Shared Overloads Function Compare(objA As DbServer, objB As DbServer) As Integer
            If objA Is Nothing AndAlso objB Is Nothing Then Return 0
            If objA Is Nothing Then Return -1
            If objB Is Nothing Then Return 1

            If objA.ServerType < objB.ServerType Then
                Return -1
            ElseIf objA.ServerType > objB.ServerType Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region  ' Public Methods (Canonic Names)

        ''' <summary>
        ''' Empty hook in the base; server kinds can override it to register their data types.
        ''' </summary>
        Protected Overridable Sub RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Builds a SELECT by padding each clause with a separator and filling the SELECT format
        ''' for the case. Arguments are {0} fields, {1} table, {2} WHERE with any GROUP BY, {3}
        ''' ORDER BY, then top, skip and skip plus top. A null or empty table returns Nothing.
        ''' </summary>
        Friend Function GetSelectCommandText(
                fields As String,
                table As String, whereClause As String,
                groupBy As String, orderBy As String,
                top As Long?, skip As Long?) As String

            If String.IsNullOrEmpty(table) Then Return Nothing

            If String.IsNullOrEmpty(fields) Then fields = "*"

            ' Multi-line fields or table text switch the separator to CRLF; an LF at position 0
            ' does not count.
            Dim separator = If(table.IndexOf(ControlChars.Lf) > 0 OrElse fields.IndexOf(
                ControlChars.Lf) > 0, vbCrLf, " ")

            ' A top of 0 means no limit, and skip is then ignored because the plain SelectFormat
            ' is used.
            Dim hasTop = top.HasValue AndAlso top.Value <> 0L
            ' Without a limit, clauses only get a leading separator. With a limit, ORDER BY, when
            ' present, also gets a trailing one and is the only clause to get it; otherwise WHERE
            ' and GROUP BY each get one.
            Dim hasAdded = Not hasTop

            If Not String.IsNullOrEmpty(orderBy) Then
                If hasAdded Then
                    AddStartDelimiter(orderBy, separator)
                Else
                    AddDelimiters(orderBy, separator)
                    hasAdded = True
                End If

                orderBy = separator & "ORDER BY" & orderBy
            End If

            If Not String.IsNullOrEmpty(whereClause) Then
                If hasAdded Then
                    AddStartDelimiter(whereClause, separator)
                Else
                    AddDelimiters(whereClause, separator)
                End If
                whereClause = separator & "WHERE" & whereClause
            End If

            If Not String.IsNullOrEmpty(groupBy) Then
                If hasAdded Then
                    AddStartDelimiter(groupBy, separator)
                Else
                    AddDelimiters(groupBy, separator)
                End If
                ' GROUP BY is appended to the WHERE text, so it fills {2} and lands between WHERE
                ' and ORDER BY.
                whereClause &= separator & "GROUP BY" & groupBy
            End If

            AddStartDelimiter(table, separator)
            AddDelimiters(fields, separator)
            ' Worked example: fields "a,b", table "T", WHERE "x=1" and no top give "SELECT a,b
            ' FROM T WHERE x=1" from AnsiSelectFormat.
            If Not hasTop Then
                Return String.Format(CultureInfo.InvariantCulture, SelectFormat, fields, table, whereClause, orderBy)
            ElseIf Not skip.HasValue OrElse skip.Value = 0L Then
                Return String.Format(CultureInfo.InvariantCulture, SelectTopFormat, fields, table, whereClause, orderBy,
                                     top)
            Else
                ' {6} is skip plus top, so skip 20 and top 10 pass 30, for formats that need an
                ' end row rather than a count.
                Return String.Format(CultureInfo.InvariantCulture, SelectTopSkipFormat, fields, table, whereClause,
                                     orderBy, top, skip, skip + top)
            End If
        End Function

        ''' <summary>
        ''' Adds whatever separator is missing at either end, trimming trailing whitespace before a
        ''' trailing separator is added. "x" with " " becomes " x ", and " x" becomes " x ".
        ''' </summary>
        Private Shared Sub AddDelimiters(ByRef value As String, delimiter As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim startsWith = value.StartsWith(delimiter, StringComparison.Ordinal)
                Dim endsWith = value.EndsWith(delimiter, StringComparison.Ordinal)
                If Not startsWith OrElse Not endsWith Then
                    If Not startsWith AndAlso Not endsWith Then
                        value = delimiter & value.TrimEnd() & delimiter
                    ElseIf Not startsWith Then
                        value = delimiter & value
                    Else
                        value = value.TrimEnd() & delimiter
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Prepends the separator only if the value does not already start with it.
        ''' </summary>
        Private Shared Sub AddStartDelimiter(ByRef value As String, delimiter As String)
            If Not String.IsNullOrEmpty(value) AndAlso Not value.StartsWith(delimiter,
                                                                            StringComparison.Ordinal) Then
                value = delimiter & value
            End If
        End Sub

        ''' <summary>
        ''' Fills ExpandFromTopSkipFormat with {0} fields, {1} partition, {2} order by, {3} from
        ''' clause and {4} alias. The base constructor does not set this format, so it must be
        ''' assigned before this is called.
        ''' </summary>
        Friend Function GetExpandFromClause(
              fields As String, fromClause As String,
              orderBy As String, objectAlias As String, partition As String) As String

            Return String.Format(
                CultureInfo.InvariantCulture, ExpandFromTopSkipFormat, fields, partition, orderBy, fromClause,
                                 objectAlias)
        End Function

        ''' <summary>
        ''' Decides from the exception alone whether an insert failed on a duplicate key. It checks
        ''' the exception type name first, then the server type, and answers false when unsure.
        ''' </summary>
        Friend Shared Function IsPrimaryKeyViolation(ex As Exception, serverType As DbServerType) As Boolean
            ' Value conversion failures are never key violations, whatever the server.
            If TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException OrElse
                TypeOf ex Is InvalidCastException Then Return False

            ' Matching by type name lets provider exceptions be recognized without referencing
            ' their assemblies.
            Select Case ex.GetType().Name
                Case "SqlTypeException" : Return False

                Case "NpgsqlException"
                    ' "23505" is the SQLSTATE for a unique violation. For a PostgreSQL exception
                    ' the decision is final either way.
                    Dim errorCode As Object = CallByName(ex, "Code")
                    If Equals(errorCode, "23505") Then Return True  ' PRIMARY KEY violation
                    Return False    ' We are sure it is not a PK violation

                Case "NuoDbSqlException"
                    Dim errorCode As Object = CallByName(ex, "Code")
                    ' The NuoDB code is read from a nested Code property. A non-match falls
                    ' through to the server-type checks below.
                    If errorCode IsNot Nothing Then errorCode = CallByName(errorCode, "Code")
                    If Equals(errorCode, -27) Then Return True  ' Duplicate value in unique index
            End Select

            Dim number As Object

            ' Numbers are read by reflection and compared as boxed objects, so a match also needs
            ' the property's value to have the same type as the constant, Integer here. A missing
            ' property yields Nothing, which never matches.
            Select Case serverType
                Case DbServerType.SqlServer
                    number = CallByName(ex, "Number")
                    If Equals(number, 2627) Then Return True  ' PRIMARY KEY violation

                Case DbServerType.SqlServerCE
                    number = CallByName(ex, "NativeError")
                    If Equals(number, 25016) Then Return True
                    ' Unique value violation (SELECT Message FROM SysMessages WHERE Error = 25016)

                Case DbServerType.Oracle
                    If ex.Message IsNot Nothing AndAlso
                        ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True  ' PRIMARY KEY violation
                    End If

                Case DbServerType.DB2
                    If ex.Message IsNot Nothing AndAlso
                        ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True  ' Duplicate value
                    End If

                Case DbServerType.MySQL
                    number = CallByName(ex, "Number")
                    If Equals(number, 1062) Then Return True  ' Duplicate entry

                Case DbServerType.NuoDB
                    If ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("duplicate value in unique index ",
                            StringComparison.OrdinalIgnoreCase) >= 0 Then

                        Return True  ' Duplicate value
                    End If
            End Select

            ' Server kinds not listed and unrecognized errors are reported as not a key violation.
            Return False    ' Other or not implemented server type: assume no
        End Function

        ''' <summary>
        ''' Reads a public instance property by name through reflection, returning Nothing when the
        ''' type has no such property.
        ''' </summary>
        Private Shared Function CallByName(obj As Object, propertyName As String) As Object
            Dim type As Type = obj.GetType()
            Dim property_info = type.GetProperty(propertyName)
            If property_info IsNot Nothing Then Return property_info.GetValue(obj)
            Return Nothing
        End Function

#Region " Data type support "

        ''' <summary>
        ''' Must run before DataTypes or RegisterVariantDataType is used; until then DataTypes is
        ''' Nothing.
        ''' </summary>
        Protected Sub CreateDataTypes()
            _DataTypes = New DbDataTypes(Me)
        End Sub

        Private _DataTypes As DbDataTypes

        Public ReadOnly Property DataTypes As DbDataTypes
            Get
                Return _DataTypes
            End Get
        End Property

        ''' <summary>
        ''' Registers a catch-all "Variant" type and an "Edm.String" type, using the column name
        ''' format for both.
        ''' </summary>
        Protected Sub RegisterVariantDataType()
            Dim nameFormat = ColumnNameFormat
            Dim name = "Variant"

            ' The existence check uses the unconverted name "Variant"; only the name that is added
            ' takes the data type collection's upper or lower case setting.
            If Not DataTypes.DataTypeDictionary.ContainsKey(name) Then
                If _DataTypes.IsDataTypeInLowercase Then name = name.ToLowerInvariant()
                If _DataTypes.IsDataTypeInUppercase Then name = name.ToUpperInvariant()

                DataTypes.AddDataType(
                    name, DbExcelType.Object, DbTypeEx.Object, "{0}", nameFormat, True, "{0}", Nothing)
            End If

            ' "Edm.String" is added outside the existence check, on every call.
            DataTypes.AddDataType(
                "Edm.String", DbExcelType.String, DbTypeEx.String, "{0}", nameFormat, True, "{0}", Nothing)
        End Sub

        ''' <summary>
        ''' Hook for adjusting column type properties per server; the base returns p unchanged.
        ''' </summary>
        Protected Friend Overridable Function GetSpecificDataTypes(
            provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties,
            dataType As String, maxLength As Long?, precision As Integer?,
            scale As Integer?, columnDefault As String) As DbDataTypeProperties

            Return p    ' Default implementation
        End Function

#End Region

#Region " Queries "

        ''' <summary>
        ''' Built lazily on first access and cached per instance, so all users of a shared server
        ''' share it. Server kinds without a case here return Nothing, and for them the Select is
        ''' run again on each access.
        ''' </summary>
        Friend ReadOnly Property Queries() As IDbServerQueries
            Get
                If _Queries Is Nothing Then
                    Select Case ServerType
                        Case DbServerType.SqlServer
                            _Queries = New DbServerQueriesSqlServer

                        Case DbServerType.SqlServerCE
                            _Queries = New DbServerQueriesSqlServerCE

                        Case DbServerType.SQLite
                            _Queries = New DbServerQueriesSQLite

                        Case DbServerType.Oracle
                            _Queries = New DbServerQueriesOracle

                        Case DbServerType.DB2
                            _Queries = New DbServerQueriesDB2

                        Case DbServerType.MySQL
                            _Queries = New DbServerQueriesMySql

                        Case DbServerType.NuoDB
                            _Queries = New DbServerQueriesNuoDB

                        Case DbServerType.PostgreSQL
                            _Queries = New DbServerQueriesPostgreSql

                        Case DbServerType.Snowflake
                            _Queries = New DbServerQueriesSnowflake

                    End Select
                End If

                Return _Queries
            End Get
        End Property
        Friend _Queries As IDbServerQueries

#End Region

#Region " Formats "

        ''' <summary>
        ''' Shared format constants for identifiers, type names, literals and date or time text.
        ''' </summary>
        Friend Class Formats

            Public Const AnsiColumnName As String = """{0}"""
            Public Const MsSqlColumnName As String = "[{0}]"
            Public Const MySqlColumnName As String = "`{0}`"
            Public Const ColumnNameAsIs As String = "{0}"
            Public Const TypeName As String = "{0}"
            ''' <summary>
            ''' Type name formats expect arguments in a fixed order: {0} name, {1} length, {2}
            ''' precision, {3} scale. So "decimal" with precision 10 and scale 2 gives
            ''' "decimal(10,2)".
            ''' </summary>
            Public Const TypeNameWithLength As String = "{0}({1})"
            Public Const TypeNameWithPrecision As String = "{0}({2})"
            Public Const TypeNameWithPrecisionScale As String = "{0}({2},{3})"
            Public Const TypeNameWithScale As String = "{0}({3})"
            Public Const FormatAsIs As String = "{0}"
            Public Const FormatAsString As String = "'{0}'"
            Public Const FormatAsNString As String = "N'{0}'"
            Public Const FormatAsHashString As String = "#{0}#"
            Public Const FormatAsBinary0x As String = "0x{0}"
            Public Const FormatAsBinaryPx As String = "'\x{0}'"
            Public Const FormatAsBinaryX As String = "X'{0}'"

            Public Const G As String = "G"
            ''' <summary>
            ''' The Ms* date formats use the compact yyyyMMdd form for dates.
            ''' </summary>
            Public Const MsDate As String = "yyyyMMdd"
            Public Const MsDateTime As String = "yyyyMMdd HH:mm:ss"
            Public Const MsDateTime3 As String = "yyyyMMdd HH:mm:ss.fff"
            Public Const MsDateTime7 As String = "yyyyMMdd HH:mm:ss.fffffff"
            Public Const MsDateTimeOffset As String = "yyyyMMdd HH:mm:ss zzz"
            Public Const MsDateTimeOffset3 As String = "yyyyMMdd HH:mm:ss.fff zzz"
            Public Const MsDateTimeOffset7 As String = "yyyyMMdd HH:mm:ss.fffffff zzz"
            Public Const [Date] As String = "yyyy-MM-dd"
            Public Const DateTime As String = "yyyy-MM-dd HH:mm:ss"
            Public Const DateTime3 As String = "yyyy-MM-dd HH:mm:ss.fff"
            Public Const DateTime6 As String = "yyyy-MM-dd HH:mm:ss.ffffff"
            Public Const DateTime7 As String = "yyyy-MM-dd HH:mm:ss.fffffff"
            Public Const DateTimeOffset As String = "yyyy-MM-dd HH:mm:ss zzz"
            Public Const DateTimeOffset3 As String = "yyyy-MM-dd HH:mm:ss.fff zzz"
            Public Const DateTimeOffset6 As String = "yyyy-MM-dd HH:mm:ss.ffffff zzz"
            Public Const DateTimeOffset7 As String = "yyyy-MM-dd HH:mm:ss.fffffff zzz"
            ''' <summary>
            ''' The colons and dot are quoted literals, as TimeSpan custom format strings require
            ''' literal characters to be escaped.
            ''' </summary>
            Public Const Time As String = "hh':'mm':'ss"
            Public Const Time3 As String = "hh':'mm':'ss'.'fff"
            Public Const Time6 As String = "hh':'mm':'ss'.'ffffff"
            Public Const Time7 As String = "hh':'mm':'ss'.'fffffff"
            Public Const MySqlTime As String = "HHH:mm:ss"
            Public Const MySqlTime3 As String = "HHH:mm:ss.fff"
            Public Const MySqlTime6 As String = "HHH:mm:ss.ffffff"
        End Class

#End Region ' Formats

    End Class

End Namespace
