' Describes IBM DB2 to the shared database layer. The constructor overwrites inherited settings
' for connection options, name quoting, parameter syntax, paging, function calls and catalog
' queries, and then calls RegisterDataTypes to fill the type table. RegisterDataTypes maps each
' DB2 column type name to an Excel type, a framework type, a DDL format, a column select
' expression and a literal format. Where a column cannot be read as is, it also attaches an
' alternate SQL expression in SafeDataType, or in ExcelDataType when the Excel platform is active.
' GetSpecificDataTypes later chooses, per reported column, between the registered entry and that
' alternate.
Imports System.Data.Common

Namespace DbCore
Friend Class DbServerDB2
    Inherits DbServer

    Friend Sub New()
        MyBase.New(DbServerType.DB2)

        Name = "IBM DB2"
        DefaultProvider = "Provider=IBMDADB2"
        PortDelimiter = ":"

        IsServerSupported = True
        IsServerRequired = True
        IsServerNameCaseSensitive = False
        IsDatabaseSupported = True
        IsDatabaseDiscoverable = False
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
        IsSchemaRequired = True
        IsSchemaSupported = True

        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = True
        IsColumnNameInLowercase = False
        ' Object and column names are wrapped in double quotes, so case is kept exactly, e.g.
        ' Orders becomes "Orders".
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        ' Named-argument text for routine calls, e.g. "P1" => , while CodeParameterFormat writes
        ' :P1 in SQL text and CommandParameterNameFormat turns 1 into P1.
        ParameterNameFormat = """{0}"" => "
        CodeParameterFormat = ":{0}"
        CommandParameterNameFormat = "P{0}"
        SqlParameterPattern = Galtario.Data.DbCore.DbServer.OracleParameterPattern
        SqlParameterRegex = Galtario.Data.DbCore.DbServer.OracleParameterRegex

        ScriptPrintCommand = "echo"

        SelectFunctionFormat = "SELECT * FROM TABLE({0}({1}))"
        ExecuteProcedureFormat = Galtario.Data.DbCore.DbServer.AnsiCallFormat
        ExecuteFormats.Add("FUNCTION_SCALAR", "SELECT {0} ({1}) FROM SYSIBM.SYSDUMMY1")
        ExecuteFormats.Add("FUNCTION_TABLE", SelectFunctionFormat)
        ExecuteFormats.Add("FUNCTION_SCALAR_NET", ExecuteFormats("FUNCTION_SCALAR"))
        ExecuteFormats.Add("FUNCTION_TABLE_NET", SelectFunctionFormat)

        ' Row limiting appends FETCH FIRST n ROWS ONLY after the query parts {0} to {3}, e.g.
        ' {4}=10 returns at most ten rows.
        SelectTopFormat = "SELECT{0}FROM{1}{2}{3} FETCH FIRST {4} ROWS ONLY"
        SelectTopSkipFormat = Galtario.Data.DbCore.DbServer.AnsiSelectTopSkipFormat
        OrderByNullFirst = " NULLS FIRST"
        ' {0} is the table, {1} the column and {2} the cap, so distinct values come back sorted
        ' and limited to {2} rows.
        SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} FETCH FIRST {2} ROWS ONLY"

        ' IDENTITY_VAL_LOCAL gives the identity value last generated in the current session, read
        ' through the one-row dummy table.
        SelectIdentity = "SELECT IDENTITY_VAL_LOCAL() AS LAST_ID FROM SYSIBM.SYSDUMMY1"
        PrintTotalFormat = "echo Processed {0} total records" & vbCrLf & vbCrLf

        GetDatabaseName = "SELECT CURRENT_SERVER AS NAME FROM SYSIBM.SYSDUMMY1"

        ' Yields CanConnect 1 when the current user holds DBADM or CONNECT authority in
        ' SYSCAT.DBAUTH, otherwise 0. A user with no DBAUTH row gets no row at all.
        GetDatabases = "SELECT CURRENT_SERVER AS NAME, " &
            "CASE WHEN DBADMAUTH = 'Y' OR CONNECTAUTH = 'Y' THEN 1 ELSE 0 END AS CanConnect " &
            "FROM SYSCAT.DBAUTH " &
            "WHERE GRANTEE = CURRENT_USER"

        InformationSchemaObjectParameters = "SYSCAT.ROUTINEPARMS"
        ' Builds one literal parameter row shaped like SYSCAT.ROUTINEPARMS. 0 + NULL evaluates to
        ' NULL with a numeric type for LENGTH and SCALE.
        InformationSchemaObjectParameterFormatString = " '{0}' AS ROUTINESCHEMA, '{1}' AS ROUTINENAME, {2} AS ORDINAL, 'P' AS ROWTYPE, '{3}' AS PARMNAME, '{4}' AS TYPENAME, 0 + NULL AS LENGTH, 0 + NULL AS SCALE"

        DataTypeNameInt64 = "bigint"
        DataTypeNameDouble = "double"
        DataTypeNameDecimal = "decimal"

        RegisterDataTypes()
    End Sub

    Protected Overrides Sub RegisterDataTypes()
        ' CreateDataTypes runs before any AddDataType call below.
        CreateDataTypes()
        DataTypes.IsDataTypeInUppercase = True

        ' Read once; it decides whether the Excel-only encodings below are attached, so the table
        ' differs between Excel and other hosts.
        Dim IsExcelPlatform As Boolean = DbDataTypes.IsExcelPlatform

        ' Character String dataTypes
        DataTypes.AddDataType("VARCHAR", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
        ' Arguments are name, Excel type, framework type, DDL format, column select expression, a
        ' flag, literal format and an optional display format. For example, length 20 gives
        ' CHARACTER(20) and the value abc gives 'abc'.
        DataTypes.AddDataType("CHARACTER", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
        DataTypes.AddDataType("VARGRAPHIC", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "'{0}'")
        DataTypes.AddDataType("GRAPHIC", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", False, "'{0}'")

        ' Literals are wrapped in a CLOB cast, e.g. CLOB('abc').
        DataTypes.AddDataType("CLOB", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "CLOB('{0}')")
        DataTypes.AddDataType("DBCLOB", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "DBCLOB('{0}')")

        DataTypes.AddDataType("LONG VARCHAR", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")
        DataTypes.AddDataType("LONG VARGRAPHIC", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")

        ' Boolean and numeric dataTypes
        DataTypes.AddDataType("BOOLEAN", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")

        DataTypes.AddDataType("INTEGER", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
        DataTypes.AddDataType("TINYINT", DbExcelType.Integer, DbTypeEx.Byte, "{0}", """{0}""", True, "{0}", "G")
        DataTypes.AddDataType("SMALLINT", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
        DataTypes.AddDataType("BIGINT", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")


        DataTypes.AddDataType("DOUBLE", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
        ' The DDL takes precision and scale, e.g. DECIMAL(10,2). The safe form reads the column as
        ' VARCHAR text under its own name, e.g. AMT becomes VARCHAR("AMT") AS "AMT".
        Dim dataType As DbDataTypeProperties = DataTypes.AddDataType("DECIMAL", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
        dataType.SafeDataType = dataType.Clone("VARCHAR(""{0}"") AS ""{0}""")

        Dim realDataType As DbDataTypeProperties = DataTypes.AddDataType("DECFLOAT", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2})", """{0}""", True, "{0}", "G")
        realDataType.SafeDataType = realDataType.Clone("VARCHAR(""{0}"") AS ""{0}""")
        DataTypes.AddDataType("REAL", DbExcelType.Double, DbTypeEx.Single, "{0}", """{0}""", True, "{0}", "G")

        ' Date & time dataTypes
        Dim timeDataType As DbDataTypeProperties = DataTypes.AddDataType("TIME", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")
        ' Excel holds times as fractions of a day, so seconds since midnight are divided by 86400.
        ' The 1.0* keeps the division from truncating, e.g. 12:00:00 gives 43200/86400 = 0.5.
        If IsExcelPlatform Then timeDataType.ExcelDataType = timeDataType.Clone("1.0*MIDNIGHT_SECONDS(""{0}"")/86400 AS ""{0}""")

        DataTypes.AddDataType("Date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")

        Const columnDateTimeFormat As String = "YYYY-MM-DD HH24:MI:SS"
        ' FF3, FF7 and FF12 set how many fractional-second digits VARCHAR_FORMAT writes. These
        ' strings become Excel encodings or the TIMESTAMP(9) select expression.
        Dim timestampEncoding As String = "VARCHAR_FORMAT(""{0}"",'" & columnDateTimeFormat & ".FF3') AS ""{0}"""
        Dim timestamp7Encoding As String = "VARCHAR_FORMAT(""{0}"",'" & columnDateTimeFormat & ".FF7') AS ""{0}"""
        Dim timestamp12Encoding As String = "VARCHAR_FORMAT(""{0}"",'" & columnDateTimeFormat & ".FF12') AS ""{0}"""


        DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({3})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("TIMESTAMP(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        dataType = DataTypes.AddDataType("TIMESTAMP(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
        Dim SafeTimestamp3DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        Dim SafeTimestamp7DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(9)", DbExcelType.String, DbTypeEx.String, "{0}", timestamp12Encoding, False, "'{0}'")

        If IsExcelPlatform Then SafeTimestamp3DataType.ExcelDataType = SafeTimestamp3DataType.Clone(timestampEncoding)
        If IsExcelPlatform Then SafeTimestamp7DataType.ExcelDataType = SafeTimestamp7DataType.Clone(timestamp7Encoding)

        DataTypes.AddDataType("TIMESTAMP(1)", SafeTimestamp3DataType)
        DataTypes.AddDataType("TIMESTAMP(2)", SafeTimestamp3DataType)

        DataTypes.AddDataType("TIMESTAMP(4)", SafeTimestamp7DataType)
        DataTypes.AddDataType("TIMESTAMP(5)", SafeTimestamp7DataType)
        DataTypes.AddDataType("TIMESTAMP(6)", SafeTimestamp7DataType)

        DataTypes.AddDataType("TIMESTAMP(8)", dataType)
        DataTypes.AddDataType("TIMESTAMP(10)", dataType)
        DataTypes.AddDataType("TIMESTAMP(11)", dataType)
        DataTypes.AddDataType("TIMESTAMP(12)", dataType)


        ' Binary & image dataTypes
        Const BinaryValueFormat As String = "BINARY(X'{0}')"
        Const BlobValueFormat As String = "BLOB(X'{0}')"
        ' On Excel, binary columns are read as hex text through RAWTOHEX. Elsewhere they are read
        ' as the plain quoted column.
        Dim binaryEncoding As String = If(IsExcelPlatform, "RAWTOHEX(""{0}"") AS ""{0}""", """{0}""")

        ' Literals are written as hex strings, e.g. bytes 0A FF give BINARY(X'0AFF').
        Dim BinaryDataType As DbDataTypeProperties = DataTypes.AddDataType("BINARY", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", """{0}""", False, BinaryValueFormat)
        Dim VarbinaryDataType As DbDataTypeProperties = DataTypes.AddDataType("VARBINARY", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, BinaryValueFormat)
        If IsExcelPlatform Then BinaryDataType.ExcelDataType = BinaryDataType.Clone(binaryEncoding)
        If IsExcelPlatform Then VarbinaryDataType.ExcelDataType = BinaryDataType.Clone(binaryEncoding)
        DataTypes.AddDataType("BLOB", DbExcelType.Image, DbTypeEx.Image, "{0}", """{0}""", False, BlobValueFormat)

        ' BINARY(16)
        Const Uuid16ValueFormat As String = "VARCHAR_BIT_FORMAT('{0}','xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx')"

        Const binary16Encoding As String = "VARCHAR_FORMAT_BIT(CAST(""{0}"" AS CHAR(16) FOR BIT DATA),'xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx') AS ""{0}"""

        Const binary16ValueFormat As String = "0x{0}"
        ' BINARY(16) is treated as a Guid. On Excel it is read as hyphenated 8-4-4-4-12 hex text,
        ' and literals are parsed back with VARCHAR_BIT_FORMAT. Elsewhere literals are written
        ' with a 0x prefix.
        Dim encoding = If(IsExcelPlatform, binary16Encoding, """{0}""")
        Dim valueFormat = If(IsExcelPlatform, Uuid16ValueFormat, binary16ValueFormat)


        DataTypes.AddDataType("BINARY(16)", DbExcelType.Guid, DbTypeEx.Binary, "{0}", encoding, False, valueFormat)


        Const xmlValueFormat As String = "XMLPARSE(DOCUMENT '{0}' PRESERVE WHITESPACE)"
        Dim xmlDataType As DbDataTypeProperties = DataTypes.AddDataType("XML", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, xmlValueFormat)
        ' Literals go through XMLPARSE with whitespace preserved. The safe form reads the column
        ' serialized to CLOB text.
        xmlDataType.SafeDataType = xmlDataType.Clone("XMLSERIALIZE(""{0}"" AS CLOB) AS ""{0}""")

        'Other dataTypes
        DataTypes.AddDataType("DATALINK", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False, Nothing)

        ' Runs after every concrete type has been added.
        RegisterVariantDataType()
    End Sub

    Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties, dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties
        ' The DB2Net provider gets the registered entry unchanged and bypasses both alternates.
        If provider.ProviderType = DbProviderType.DB2Net Then Return p
        ' If() coalesces, so ExcelDataType wins when set and SafeDataType is used otherwise. When
        ' neither is set, p is returned.
        Dim safeDataType As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
        If safeDataType Is Nothing Then Return p

        ' Both branches return the alternate. For example, a DECIMAL column on any provider other
        ' than DB2Net is read as VARCHAR text.
        Select Case dataType
            Case "DECIMAL"
                Return safeDataType
            Case Else
                Return safeDataType
        End Select

    End Function

End Class
End Namespace
