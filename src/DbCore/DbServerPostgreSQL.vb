' Describes PostgreSQL to the shared DbServer layer. The constructor sets capability flags,
' identifier and parameter formats, and SQL templates, then calls RegisterDataTypes to fill the
' type table keyed by PostgreSQL type names. In that table, precision-suffixed time and timestamp
' names share one properties object per precision band. Some entries also carry a clone whose
' column expression casts to varchar: an ExcelDataType clone on the Excel platform, or a
' SafeDataType clone. GetSpecificDataTypes returns one of these clones to non-.NET providers and
' the plain entry to .NET providers. GetSessionPreamble builds a SET SESSION TIME ZONE statement
' and caches the local-zone form.
Namespace DbCore
Friend Class DbServerPostgreSQL
  Inherits DbServer

  ''' <summary>
  ''' Only the constructor reads this flag, so set it before creating an instance; changing it later
  ''' does not alter the ExecuteProcedureFormat of existing instances.
  ''' </summary>
  Friend Shared Property DisabledPostgreSQL11 As Boolean

  Friend Sub New()
    MyBase.New(DbServerType.PostgreSQL)

    Name = "PostgreSQL"
    DefaultProvider = Nothing
    PortDelimiter = ";Port="

    IsServerSupported = True
    IsServerRequired = False
    IsServerNameCaseSensitive = False

    IsDatabaseSupported = True
    IsDatabaseDiscoverable = True
    IsFileNameSupported = False
    IsIntegratedSecuritySupported = True
    IsIntegratedSecurityByDefault = False

    IsUserNameSupported = True
    IsPasswordSupported = True
    IsPasswordRequired = True
    IsCommandTimeoutSupported = True

    IsSqlDB = True
    IsStoredProcedureSupported = True
    IsTransactionSupported = True
    IsMultiCommandsSupported = False

    IsFrameworkSupported = True
    IsQueryListSupported = True
    IsSavingChangesSupported = True
    IsSchemaRequired = False
    IsSchemaSupported = True

    IsDatabaseObjectInUppercase = False
    IsDatabaseObjectInLowercase = False
    IsColumnNameInUppercase = False
    IsColumnNameInLowercase = False

    ' Identifiers are wrapped in double quotes, so a table Orders is written "Orders"; quoted
    ' names are case-sensitive in PostgreSQL, and none of the four case flags above is set to fold
    ' them.
    ObjectNameFormat = """{0}"""
    ColumnNameFormat = """{0}"""
    ParameterNameFormat = ""
    ' In code text a parameter named id is written :id.
    CodeParameterFormat = ":{0}"
    CommandParameterNameFormat = "@P{0}"  ' for ODBC and OLE DB only
    ' These reuse the Oracle pattern and regex from the base class, so changing those also changes
    ' how parameters are found in PostgreSQL SQL text.
    SqlParameterPattern = OracleParameterPattern
    SqlParameterRegex = OracleParameterRegex

    ' With {0}=calc and {1}="1, 2" this gives SELECT * FROM calc(1, 2).
    SelectFunctionFormat = "SELECT * FROM {0}({1})"
    '' the procedure call format is different between PostgreSQL 11 and earlier
    ExecuteProcedureFormat = AnsiCallFormat
    ' When the flag is set, procedures are called through the function SELECT form instead of the
    ' ANSI call form. This must run before the PROCEDURE entry is added below, because that entry
    ' copies whichever format was chosen here.
    If DisabledPostgreSQL11 Then
      ExecuteProcedureFormat = SelectFunctionFormat
    End If
    ' The ODBC procedure format stays ANSI whatever DisabledPostgreSQL11 says.
    OdbcExecuteProcedureFormat = AnsiCallFormat
    ' Execute formats are keyed by object kind; functions always use the SELECT form.
    ExecuteFormats.Add("PROCEDURE", ExecuteProcedureFormat)
    ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)
    SelectTopFormat = AnsiSelectTopFormat
    SelectTopSkipFormat = AnsiSelectTopSkipFormat
    ' Appended to ORDER BY terms, because PostgreSQL sorts nulls last in ascending order by
    ' default.
    OrderByNullFirst = " NULLS FIRST"
    ' With table T, column C and limit 100 this gives SELECT DISTINCT C FROM T ORDER BY C LIMIT
    ' 100.
    SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"
    ' {0} is the schema, {1} the table and {2} the column. pg_get_serial_sequence finds the
    ' sequence owned by that column, and currval returns the value that sequence last produced in
    ' this session. PostgreSQL raises an error if no value was drawn from it in this session, so
    ' call this only after an insert on the same connection.
    SelectIdentity = "SELECT currval(pg_get_serial_sequence('{0}.{1}','{2}')) AS LAST_ID"
    ' Produces an SQL comment line ending in CRLF, e.g. "-- print Processed 42 total records;".
    PrintTotalFormat = "-- print Processed {0} total records;" & vbCrLf
    GetDatabaseName = "SELECT current_database() AS name"
    ' Excludes template databases such as template0 and template1.
    GetDatabases = "SELECT datname FROM pg_database WHERE datistemplate = false"
    ' Wrapped in parentheses so it can be used as a derived table. The join to routines puts the
    ' routine name in the specific_name column, replacing PostgreSQL's specific name, so callers
    ' match parameters by the plain routine name.
    InformationSchemaObjectParameters = "(" _
    & "SELECT p.specific_schema, r.routine_name AS specific_name, p.ordinal_position" _
    & ", p.parameter_mode, p.parameter_name, p.data_type, p.character_maximum_length" _
    & ", p.numeric_precision, p.numeric_scale" _
    & " FROM information_schema.parameters p" _
    & " INNER JOIN information_schema.routines r" _
    & " ON r.specific_schema = p.specific_schema AND r.specific_name = p.specific_name" _
    & ")"
    ' Builds one literal parameter row with a fixed 'in' mode. The numeric columns are written as
    ' 0 + NULL, which gives a NULL typed as a number rather than an untyped NULL.
    InformationSchemaObjectParameterFormatString =
      " '{0}' as specific_schema, '{1}' as specific_name, {2} as ordinal_position" _
        & ", 'in' as parameter_mode, '{3}' as parameter_name, '{4}' as data_type" _
        & ", 0 + NULL AS character_maximum_length, 0 + NULL AS numeric_precision" _
        & ", 0 + NULL AS numeric_scale, 0 + NULL AS datetime_precision"

    '' Int64 is "Long" in VBA although it is interpreted as a signed integer.
    DataTypeNameInt64 = "bigint"
    ' These names must match entries registered in RegisterDataTypes.
    DataTypeNameDouble = "double precision"
    DataTypeNameDecimal = "decimal"

    ' RegisterDataTypes reads DbDataTypes.IsExcelPlatform at this point, so the Excel clones
    ' reflect the platform as it was at construction.
    RegisterDataTypes()
  End Sub

  ''' <summary>
  ''' Given an explicit zone, e.g. "Europe/Paris", this returns SET SESSION TIME ZONE
  ''' 'Europe/Paris'. A null or empty zone falls back to the local IANA zone, which is looked up
  ''' once per instance and then reused.
  ''' </summary>
  Public Overrides Function GetSessionPreamble(timeZone As String) As String
    If Not String.IsNullOrEmpty(timeZone) Then
      Return "SET SESSION TIME ZONE '" & timeZone & "'"
    Else
      If String.IsNullOrEmpty(DefaultSessionPreamble) Then
        DefaultSessionPreamble = "SET SESSION TIME ZONE '" & DbConnectHelper.GetLocalIanaTimeZone() & "'"
      End If
      Return DefaultSessionPreamble
    End If
  End Function
  ''' <summary>
  ''' Stays empty until the first call without a time zone.
  ''' </summary>
  Private DefaultSessionPreamble As String

  Protected Overrides Sub RegisterDataTypes()
    CreateDataTypes()
    ' Type names are registered and looked up in lowercase, matching how PostgreSQL reports them.
    DataTypes.IsDataTypeInLowercase = True

    ' Read once here, so it decides every ExcelDataType clone made below.
    Dim isTimestampAsString As Boolean = DbDataTypes.IsExcelPlatform
    ' For column ts this gives CAST("ts" AS varchar) AS "ts". It is used for the time, uuid,
    ' network and interval types, not only timestamps.
    Dim convertTimestampWithTimeZone As String = "CAST(""{0}"" AS varchar) AS ""{0}"""

    '' character strings
    DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'", Nothing)
    ' The declaration pattern fills {1} with a length, so varchar with length 50 gives
    ' varchar(50); decimal and numeric use {2},{3} for precision and scale, giving e.g.
    ' numeric(10,2).
    DataTypes.AddDataType("character varying", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("character", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("name", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)
    DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)

    '' Boolean
    DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}", Nothing)

    '' numerals - integers
    DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")
    ' oid is an unsigned 32-bit value, so it needs Int64 to hold values above Int32.MaxValue.
    DataTypes.AddDataType("oid", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")
    ' Serial types map exactly like the integer type of the same width.
    DataTypes.AddDataType("serial", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("smallserial", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("bigserial", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

    '' numerals - floating point and decimal
    DataTypes.AddDataType("double precision", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
    DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
    Dim moneydt = DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, "{0}", """{0}""", True, "{0}", "G")
    ' For non-.NET providers, money is read through a numeric-then-varchar cast, e.g.
    ' CAST(CAST("price" AS numeric) AS varchar) AS "price".
    moneydt.SafeDataType = moneydt.Clone("CAST(CAST(""{0}"" AS numeric) AS varchar) AS ""{0}""")

    '' Date and Time
    Dim time = DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'ffffff")
    Dim timeSec As DbDataTypeProperties = DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")
    Dim timeMsec As DbDataTypeProperties = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fff")
    Dim timeUsec = DataTypes.AddDataType("time(6)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'ffffff")
    ' Only the millisecond and microsecond time entries get a varchar SafeDataType; time(0) and
    ' plain time are read natively.
    timeMsec.SafeDataType = timeMsec.Clone(convertTimestampWithTimeZone)
    timeUsec.SafeDataType = timeUsec.Clone(convertTimestampWithTimeZone)
    ' Precisions without their own entry share an object: 1 and 2 use the three-digit entry, 4 and
    ' 5 the six-digit entry. A time(1) value 10:00:00.5 is therefore formatted as 10:00:00.500.
    ' Because the object is shared, changes to timeMsec or timeUsec affect every alias.
    DataTypes.AddDataType("time(1)", timeMsec)
    DataTypes.AddDataType("time(2)", timeMsec)
    DataTypes.AddDataType("time(4)", timeUsec)
    DataTypes.AddDataType("time(5)", timeUsec)

    ' Long-form names alias the same objects as the short forms.
    DataTypes.AddDataType("time without time zone", time)
    DataTypes.AddDataType("time without time zone(0)", timeSec)
    DataTypes.AddDataType("time without time zone(1)", timeMsec)
    DataTypes.AddDataType("time without time zone(2)", timeMsec)
    DataTypes.AddDataType("time without time zone(3)", timeMsec)
    DataTypes.AddDataType("time without time zone(4)", timeUsec)
    DataTypes.AddDataType("time without time zone(5)", timeUsec)
    DataTypes.AddDataType("time without time zone(6)", timeUsec)
    ' Time with time zone is kept as a plain string with no format.
    DataTypes.AddDataType("time with time zone", DbExcelType.String, DbTypeEx.String, "{0}({2})", """{0}""", True, "'{0}'", Nothing)

    DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")
    Dim timestamp As DbDataTypeProperties = DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
    Dim timestampSec As DbDataTypeProperties = DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
    Dim timestampMsec As DbDataTypeProperties = DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
    Dim timestampUsec As DbDataTypeProperties = DataTypes.AddDataType("timestamp(6)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
    ' Only the six-digit entry, and the (4) and (5) aliases sharing it, gets the Excel varchar
    ' clone. Plain timestamp and the (0)–(3) entries are read natively.
    If isTimestampAsString Then
      timestampUsec.ExcelDataType = timestampUsec.Clone(convertTimestampWithTimeZone)
    End If
    DataTypes.AddDataType("timestamp(1)", timestampMsec)
    DataTypes.AddDataType("timestamp(2)", timestampMsec)
    DataTypes.AddDataType("timestamp(4)", timestampUsec)
    DataTypes.AddDataType("timestamp(5)", timestampUsec)

    DataTypes.AddDataType("timestamp without time zone", timestamp)
    DataTypes.AddDataType("timestamp without time zone(0)", timestampSec)
    DataTypes.AddDataType("timestamp without time zone(1)", timestampMsec)
    DataTypes.AddDataType("timestamp without time zone(2)", timestampMsec)
    DataTypes.AddDataType("timestamp without time zone(3)", timestampMsec)
    DataTypes.AddDataType("timestamp without time zone(4)", timestampUsec)
    DataTypes.AddDataType("timestamp without time zone(5)", timestampUsec)
    DataTypes.AddDataType("timestamp without time zone(6)", timestampUsec)
    ' zzz appends the offset, e.g. 2024-01-01 10:00:00.000000 +02:00.
    Dim tsWithTZ As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
    Dim tsWithTZSec As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
    Dim tsWithTZmSec As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
    Dim tsWithTZuSec As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(6)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
    ' All four with-time-zone objects get the clone, so the (1), (2), (4) and (5) aliases below
    ' also carry it.
    If isTimestampAsString Then
      tsWithTZ.ExcelDataType = tsWithTZ.Clone(convertTimestampWithTimeZone)
      tsWithTZSec.ExcelDataType = tsWithTZSec.Clone(convertTimestampWithTimeZone)
      tsWithTZmSec.ExcelDataType = tsWithTZmSec.Clone(convertTimestampWithTimeZone)
      tsWithTZuSec.ExcelDataType = tsWithTZuSec.Clone(convertTimestampWithTimeZone)
    End If
    DataTypes.AddDataType("timestamp with time zone(1)", tsWithTZmSec)
    DataTypes.AddDataType("timestamp with time zone(2)", tsWithTZmSec)
    DataTypes.AddDataType("timestamp with time zone(4)", tsWithTZuSec)
    DataTypes.AddDataType("timestamp with time zone(5)", tsWithTZuSec)

    '' unknown
    DataTypes.AddDataType("unknown", DbExcelType.Object, DbTypeEx.Object, "{0}", """{0}""", True, "{0}", Nothing)

    '' other types
    DataTypes.AddDataType("refcursor", DbExcelType.String, DbTypeEx.String, "{0}", Nothing, False, Nothing, Nothing)
    ' Enum values are passed as quoted string literals.
    DataTypes.AddDataType("enum", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)

    '' UUID, Internet address and MAC address
    Dim uuid As DbDataTypeProperties = DataTypes.AddDataType("uuid", DbExcelType.Guid, DbTypeEx.Guid, "{0}", """{0}""", True, "'{0}'", Nothing)
    Dim cidr As DbDataTypeProperties = DataTypes.AddDataType("cidr", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)
    Dim inet As DbDataTypeProperties = DataTypes.AddDataType("inet", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)
    Dim macaddr As DbDataTypeProperties = DataTypes.AddDataType("macaddr", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)
    ' On the Excel platform, uuid and network values are read as varchar text through the shared
    ' cast expression.
    If isTimestampAsString Then
      uuid.ExcelDataType = uuid.Clone(convertTimestampWithTimeZone)
      cidr.ExcelDataType = cidr.Clone(convertTimestampWithTimeZone)
      inet.ExcelDataType = inet.Clone(convertTimestampWithTimeZone)
      macaddr.ExcelDataType = macaddr.Clone(convertTimestampWithTimeZone)
    End If

    '' intervals and durations
    DataTypes.AddDataType("interval", DbExcelType.String, DbTypeEx.String, "{0}", convertTimestampWithTimeZone, True, "'{0}'", Nothing)

    '' bit strings
    DataTypes.AddDataType("bit", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("bit varying", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)

    '' geometries
    DataTypes.AddDataType("box", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    ' Geometric values are exchanged as their quoted text form.
    DataTypes.AddDataType("circle", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("line", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("lseg", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("path", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("point", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    DataTypes.AddDataType("polygon", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)

    '' JSON types
    DataTypes.AddDataType("json", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)
    ' json and jsonb are both handled as quoted text.
    DataTypes.AddDataType("jsonb", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", Nothing)

    '' XML
    DataTypes.AddDataType("xml", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", Nothing)

    '' binary data types
    DataTypes.AddDataType("bytea", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, "'\x{0}'", Nothing)

    ' Runs last, after every PostgreSQL-specific name is registered.
    RegisterVariantDataType()
  End Sub

  ''' <summary>
  ''' .NET providers always get the registered entry p. Other providers get p.ExcelDataType if it is
  ''' set, else p.SafeDataType, else p itself. For example, money over ODBC gets the numeric cast,
  ''' while uuid on the Excel platform over OLE DB gets the varchar cast.
  ''' </summary>
  Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider _
    , isExcel As Boolean, p As DbDataTypeProperties, dataType As String _
    , maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties
    If provider.ProviderClassType = DbProviderClassType.Net Then
      Return p
    Else
      ' If(a, b) yields a unless it is Nothing, so an Excel clone takes priority over a safe
      ' clone.
      Dim dp As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
      If dp Is Nothing Then
        Return p
      Else
        Return dp
      End If
    End If
  End Function
End Class
End Namespace
