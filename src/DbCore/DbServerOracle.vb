' Describes Oracle Database to the shared database layer. The constructor overwrites inherited
' settings for connection options, quoting, parameter syntax, ROWNUM-based paging, PL/SQL
' procedure calls and catalog queries, and then calls RegisterDataTypes to fill the type table.
' GetSessionPreamble supplies an ALTER SESSION statement that fixes the decimal character and the
' date and timestamp text formats, which the Excel literal formats registered below rely on.
' RegisterDataTypes maps each Oracle type name to Excel and framework types, DDL and literal
' formats, and optional alternate select expressions. GetSpecificDataTypes picks between each
' entry and its alternate by provider, type name and precision.
Imports System.Data.Common

Namespace DbCore
Friend Class DbServerOracle
    Inherits DbServer

    Friend Sub New()
        MyBase.New(DbServerType.Oracle)

        Name = "Oracle Database"
        DefaultProvider = "Provider=ORAOLEDB"
        PortDelimiter = ":"

        IsServerSupported = True
        IsServerRequired = True
        IsServerNameCaseSensitive = False
        ' Unlike DB2, no database name is part of the connection. GetDatabaseName reports the
        ' instance name instead.
        IsDatabaseSupported = False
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

        ' Unquoted Oracle names fold to uppercase, so both object and column names are flagged as
        ' uppercase.
        IsDatabaseObjectInUppercase = True
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = True
        IsColumnNameInLowercase = False
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        ParameterNameFormat = """{0}"" => "
        CodeParameterFormat = ":{0}"
        CommandParameterNameFormat = "P{0}"
        SqlParameterPattern = Galtario.Data.DbCore.DbServer.OracleParameterPattern
        SqlParameterRegex = Galtario.Data.DbCore.DbServer.OracleParameterRegex

        ScriptPrintCommand = "prompt"

        ' DUAL is Oracle's one-row table, so a function call returns a single value, e.g. SELECT
        ' F(1) FROM DUAL.
        SelectFunctionFormat = "SELECT {0}({1}) FROM DUAL"
        ' Procedures run inside an anonymous PL/SQL block, e.g. BEGIN P(1); END;. The same text
        ' serves the PROCEDURE and PROCEDURE_NET keys.
        ExecuteProcedureFormat = "BEGIN {0}({1}); END;"
        ExecuteFormats.Add("PROCEDURE", ExecuteProcedureFormat)
        ExecuteFormats.Add("PROCEDURE_NET", ExecuteProcedureFormat)
        ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)
        ExecuteFormats.Add("FUNCTION_NET", SelectFunctionFormat)
        ' The query is nested because ROWNUM is assigned before ORDER BY. Limiting in the outer
        ' query keeps the inner ordering, e.g. {4}=10 keeps the first ten ordered rows.
        SelectTopFormat = "SELECT * FROM (SELECT{0}FROM {1}{2}{3}) t WHERE ROWNUM <= {4}"
        ' The inner level numbers rows up to {6} as rnum_, and the outer level drops those up to
        ' {5}. For example, {5}=20 and {6}=30 return rows 21 to 30.
        SelectTopSkipFormat = "SELECT * FROM (SELECT t.*, ROWNUM rnum_ FROM (SELECT{0}FROM{1}{2}{3}) t WHERE ROWNUM <= {6}) t WHERE rnum_ > {5}"
        OrderByNullFirst = " NULLS FIRST"
        ' ROWNUM < {2} is applied to the distinct set before sorting, so {2}=100 returns at most
        ' 99 values.
        SelectFieldValues = "SELECT * FROM (SELECT DISTINCT {1} FROM {0}) WHERE ROWNUM < {2} ORDER BY {1}"
        ' No identity query is set. Generated values are read back through the RETURNING clause of
        ' InsertReturnRowFormat instead.
        SelectIdentity = Nothing
        InsertReturnRowFormat = "INSERT INTO {0} ({1}) VALUES ({2}) RETURNING {3}"
        PrintTotalFormat = "prompt Processed {0} total records" & vbCrLf & vbCrLf

        GetDatabaseName = "SELECT SYS_CONTEXT('USERENV', 'DB_NAME') AS NAME FROM DUAL"

        ' Returns one row with CanConnect 1 only when the session holds CREATE SESSION. Otherwise
        ' no row comes back.
        GetDatabases = "SELECT SYS_CONTEXT('USERENV', 'DB_NAME') AS Name, 1 AS CanConnect FROM SYS.SESSION_PRIVS WHERE PRIVILEGE = 'CREATE SESSION'"

        InformationSchemaObjectParameters = "SYS.ALL_ARGUMENTS"
        ' Builds one literal argument row shaped like SYS.ALL_ARGUMENTS, always marked IN. 0 +
        ' NULL gives numeric NULLs for length, precision and radix.
        InformationSchemaObjectParameterFormatString = " '{0}' AS OWNER, '{1}' AS OBJECT_NAME, {2} AS POSITION, 'IN' AS IN_OUT, '{3}' AS ARGUMENT_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHAR_LENGTH, 0 + NULL AS DATA_PRECISION, 0 + NULL AS RADIX"

        DataTypeNameInt64 = "number"
        DataTypeNameDouble = "binary_double"
        DataTypeNameDecimal = "decimal"

        RegisterDataTypes()
    End Sub

    Public Overrides Function GetSessionPreamble(timeZone As String) As String
        Dim sessionPreamble As String

        ' Only the exact value excel selects the first form. Any other value, including Nothing,
        ' gets the ISO form.
        If timeZone = "excel" Then
            ' The numeric characters '. ' make a period the decimal mark and a space the group
            ' separator. Dates are given a time part, and XFF adds fractional seconds after the
            ' locale radix. This form ends with a semicolon and a line break so it can be placed
            ' ahead of other script text.
            sessionPreamble = "ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '. ' " &
                "NLS_DATE_FORMAT='YYYY-MM-DD HH24:MI:SS' " &
                "NLS_TIMESTAMP_FORMAT='YYYY-MM-DD HH24:MI:SSXFF' " &
                "NLS_TIMESTAMP_TZ_FORMAT='YYYY-MM-DD HH24:MI:SSXFF TZH:TZM';" & vbCrLf
        Else
            ' Dates carry no time part. Timestamps use a quoted literal T between date and time,
            ' e.g. 2020-01-02T03:04:05.5.
            sessionPreamble = "ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '. ' " &
                "NLS_DATE_FORMAT='YYYY-MM-DD' " &
                "NLS_TIMESTAMP_FORMAT='YYYY-MM-DD""T""HH24:MI:SSXFF' " &
                "NLS_TIMESTAMP_TZ_FORMAT='YYYY-MM-DD""T""HH24:MI:SSXFF TZH:TZM'"
        End If

        Return sessionPreamble
    End Function

    Protected Overrides Sub RegisterDataTypes()
        CreateDataTypes()
        DataTypes.IsDataTypeInUppercase = True

        ' Outside Excel, every date and timestamp literal uses an ANSI timestamp literal, e.g.
        ' timestamp'2020-01-02 03:04:05'.
        Const timeStampFormat As String = "timestamp'{0}'"
        Const columnDateTimeFormat As String = "YYYY-MM-DD HH24:MI:SS"

        Dim IsExcelPlatform As Boolean = DbDataTypes.IsExcelPlatform
        Dim dateDateValueFormat As String = If(IsExcelPlatform, "TO_DATE('{0}','YYYY-MM-DD')", timeStampFormat)

        ' Reads a column as text under its own name, e.g. N becomes TO_CHAR("N") AS "N". It is
        ' used for FLOAT, NUMBER and the interval types.
        Dim nvarchar2Encoding As String = "TO_CHAR(""{0}"") AS ""{0}"""
        Dim timestampEncoding As String = "TO_CHAR(""{0}"",'" & columnDateTimeFormat & ".FF') AS ""{0}"""


        Dim dataType As DbDataTypeProperties

        'Character String dataTypes
        DataTypes.AddDataType("NVARCHAR2", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
        DataTypes.AddDataType("VARCHAR2", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
        DataTypes.AddDataType("NCHAR", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
        DataTypes.AddDataType("CHAR", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
        DataTypes.AddDataType("CLOB", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "TO_CLOB('{0}')")
        DataTypes.AddDataType("NCLOB", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "TO_NCLOB('{0}')")
        DataTypes.AddDataType("LONG", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")

        'Number, Integer, Float and Real dataTypes
        DataTypes.AddDataType("BINARY_DOUBLE", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
        DataTypes.AddDataType("BINARY_FLOAT", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")

        dataType = DataTypes.AddDataType("FLOAT", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2})", """{0}""", True, "{0}", "G")
        ' ExcelDataType is set here whether or not IsExcelPlatform is true, so
        ' GetSpecificDataTypes finds a TO_CHAR alternate for FLOAT and NUMBER on every host.
        dataType.ExcelDataType = dataType.Clone(nvarchar2Encoding)

        dataType = DataTypes.AddDataType("NUMBER", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
        dataType.ExcelDataType = dataType.Clone(nvarchar2Encoding)

        'Boolean and Bit dataTypes
        DataTypes.AddDataType("BOOLEAN", DbExcelType.Boolean, DbTypeEx.Double, "{0}", """{0}""", True, "{0}")

        'Date and Time dataTypes
        Dim timestampValueFormat As String = timeStampFormat
        ' On Excel, literals are parsed with an explicit mask. The Fs variants add XFF for
        ' fractional seconds, and the tz variants add TZH:TZM for the offset.
        If IsExcelPlatform Then timestampValueFormat = "TO_TIMESTAMP('{0}','" & columnDateTimeFormat & "')"
        Dim timestampFsValueFormat As String = timeStampFormat
        If IsExcelPlatform Then timestampFsValueFormat = "TO_TIMESTAMP('{0}','" & columnDateTimeFormat & "XFF')"

        Dim timestamptzValueFormat As String = timeStampFormat
        If IsExcelPlatform Then timestamptzValueFormat = "TO_TIMESTAMP_TZ('{0}','" & columnDateTimeFormat & " TZH:TZM')"
        Dim timestamptzFsValueFormat As String = timeStampFormat
        If IsExcelPlatform Then timestamptzFsValueFormat = "TO_TIMESTAMP_TZ('{0}','" & columnDateTimeFormat & "XFF TZH:TZM')"


        DataTypes.AddDataType("DATE", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, dateDateValueFormat, "yyyy-MM-dd")

        ' A bare TIMESTAMP takes {2} in its DDL, e.g. TIMESTAMP(6), while the numbered forms keep
        ' their own name.
        DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTime, DbTypeEx.DateTime, "TIMESTAMP({2})", """{0}""", True, timestampValueFormat, "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("TIMESTAMP(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, timestampValueFormat, "yyyy-MM-dd HH:mm:ss")
        dataType = DataTypes.AddDataType("TIMESTAMP(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, timestampFsValueFormat, "yyyy-MM-dd HH:mm:ss.fff")
        Dim SafeTimestamp3DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, timestampFsValueFormat, "yyyy-MM-dd HH:mm:ss.fffffff")
        Dim SafeTimestamp7DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(9)", DbExcelType.String, DbTypeEx.String, "{0}", timestampEncoding, True, "'{0}'")
        Dim SafeTimestamp9DataType As DbDataTypeProperties = dataType
        ' Only the seven-digit entry gets a TO_CHAR Excel encoding. The three-digit entry keeps
        ' its plain column read.
        If IsExcelPlatform Then SafeTimestamp7DataType.ExcelDataType = SafeTimestamp7DataType.Clone(timestampEncoding)

        DataTypes.AddDataType("TIMESTAMP(1)", SafeTimestamp3DataType)
        DataTypes.AddDataType("TIMESTAMP(2)", SafeTimestamp3DataType)
        DataTypes.AddDataType("TIMESTAMP(4)", SafeTimestamp7DataType)
        DataTypes.AddDataType("TIMESTAMP(5)", SafeTimestamp7DataType)
        DataTypes.AddDataType("TIMESTAMP(6)", SafeTimestamp7DataType)
        DataTypes.AddDataType("TIMESTAMP(8)", SafeTimestamp9DataType)

        ' This group repeats the plain TIMESTAMP layout for WITH LOCAL TIME ZONE, with the same
        ' templates and alias precisions.
        DataTypes.AddDataType("TIMESTAMP WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime, "TIMESTAMP({2}) WITH LOCAL TIME ZONE", """{0}""", True, timestampValueFormat, "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("TIMESTAMP(0) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, timestampValueFormat, "yyyy-MM-dd HH:mm:ss")
        dataType = DataTypes.AddDataType("TIMESTAMP(3) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, timestampFsValueFormat, "yyyy-MM-dd HH:mm:ss.fff")
        Dim SafeTimestampWithLocalTimeZone3DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(7) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, timestampFsValueFormat, "yyyy-MM-dd HH:mm:ss.fffffff")
        Dim SafeTimestampWithLocalTimeZone7DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(9) WITH LOCAL TIME ZONE", DbExcelType.String, DbTypeEx.String, "{0}", timestampEncoding, True, "'{0}'")
        Dim SafeTimestampWithLocalTimeZone9DataType As DbDataTypeProperties = dataType
        If IsExcelPlatform Then SafeTimestampWithLocalTimeZone7DataType.ExcelDataType = SafeTimestampWithLocalTimeZone7DataType.Clone(timestampEncoding)

        DataTypes.AddDataType("TIMESTAMP(1) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone3DataType)
        DataTypes.AddDataType("TIMESTAMP(2) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone3DataType)
        DataTypes.AddDataType("TIMESTAMP(4) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(5) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(6) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(8) WITH LOCAL TIME ZONE", SafeTimestampWithLocalTimeZone9DataType)

        ' Both strings read a zoned timestamp as text with its offset. The first includes
        ' fractional seconds; the second, used for precision 0, omits them.
        Const timestampWithTimeZoneEncoded As String = "TO_CHAR(""{0}"",'" & columnDateTimeFormat & ".FF TZH:TZM') AS ""{0}"""
        Const timestampTimeZoneEncoded As String = "TO_CHAR(""{0}"",'" & columnDateTimeFormat & " TZH:TZM') AS ""{0}"""

        dataType = DataTypes.AddDataType("TIMESTAMP WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "TIMESTAMP({2}) WITH TIME ZONE", """{0}""", True, timestamptzValueFormat, "yyyy-MM-dd HH:mm:ss zzz")
        ' Every WITH TIME ZONE entry gets a TO_CHAR safe form, so non-.NET providers read these
        ' columns as text.
        dataType.SafeDataType = dataType.Clone(timestampWithTimeZoneEncoded)
        dataType = DataTypes.AddDataType("TIMESTAMP(0) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, timestamptzValueFormat, "yyyy-MM-dd HH:mm:ss zzz")
        dataType.SafeDataType = dataType.Clone(timestampTimeZoneEncoded)

        dataType = DataTypes.AddDataType("TIMESTAMP(3) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, timestamptzFsValueFormat, "yyyy-MM-dd HH:mm:ss.fff zzz")
        dataType.SafeDataType = dataType.Clone(timestampWithTimeZoneEncoded)
        Dim SafeTimestampWithTimeZone3DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(7) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, timestamptzFsValueFormat, "yyyy-MM-dd HH:mm:ss.fffffff zzz")
        dataType.SafeDataType = dataType.Clone(timestampWithTimeZoneEncoded)
        Dim SafeTimestampWithTimeZone7DataType As DbDataTypeProperties = dataType
        dataType = DataTypes.AddDataType("TIMESTAMP(9) WITH TIME ZONE", DbExcelType.String, DbTypeEx.String, "{0}", timestampWithTimeZoneEncoded, True, "'{0}'")
        Dim SafeTimestampWithTimeZone9DataType As DbDataTypeProperties = dataType

        DataTypes.AddDataType("TIMESTAMP(1) WITH TIME ZONE", SafeTimestampWithTimeZone3DataType)
        DataTypes.AddDataType("TIMESTAMP(2) WITH TIME ZONE", SafeTimestampWithTimeZone3DataType)
        DataTypes.AddDataType("TIMESTAMP(4) WITH TIME ZONE", SafeTimestampWithTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(5) WITH TIME ZONE", SafeTimestampWithTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(6) WITH TIME ZONE", SafeTimestampWithTimeZone7DataType)
        DataTypes.AddDataType("TIMESTAMP(8) WITH TIME ZONE", SafeTimestampWithTimeZone9DataType)


        dataType = DataTypes.AddDataType("XMLTYPE", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "XMLTYPE.CREATEXML('{0}')")
        DataTypes.AddDataType("OPAQUE/XMLTYPE", dataType)
        ' The safe form reads the document as a CLOB through getClobVal, and the AliasRequired
        ' flag is set on that form.
        dataType.SafeDataType = dataType.Clone("""{0}"".getClobVal() AS ""{0}""")
        dataType.SafeDataType.AliasRequired = True

        'Binary and Equivalent dataTypes
        Dim encodedRawValueFormat As String = If(IsExcelPlatform, "RAWTOHEX(""{0}"") AS ""{0}""", "{0}")

        ' Raw and BLOB literals are converted from hex text with HEXTORAW, e.g. '0AFF'.
        dataType = DataTypes.AddDataType("RAW", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, "HEXTORAW('{0}')")
        Dim rawDataType As DbDataTypeProperties = dataType
        Dim Raw16DataType = DataTypes.AddDataType("RAW(16)", DbExcelType.Guid, DbTypeEx.Binary, "{0}({1})", """{0}""", True, "HEXTORAW('{0}')")

        dataType = DataTypes.AddDataType("BLOB", DbExcelType.Image, DbTypeEx.Image, "{0}", """{0}""", False, "HEXTORAW('{0}')")
        Dim BlobDataType As DbDataTypeProperties = dataType

        If IsExcelPlatform Then rawDataType.ExcelDataType = rawDataType.Clone(encodedRawValueFormat)
        If IsExcelPlatform Then Raw16DataType.ExcelDataType = Raw16DataType.Clone(encodedRawValueFormat)
        ' The Excel encoding for BLOB is cloned with Nothing, so it carries no select expression.
        If IsExcelPlatform Then BlobDataType.ExcelDataType = BlobDataType.Clone(Nothing)
        DataTypes.AddDataType("LANG RAW", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}", """{0}""", False, "'{0}'")

        'Other dataTypes rowid and urowid
        Dim rowIdDataType As DbDataTypeProperties = DataTypes.AddDataType("ROWID", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", """{0}""", False, "'{0}'")
        Dim urowIdDataType As DbDataTypeProperties = DataTypes.AddDataType("UROWID", DbExcelType.NotSupported, DbTypeEx.Object, "{0}({1})", """{0}""", False, "'{0}'")
        ' ROWID and UROWID are flagged read-only.
        rowIdDataType.IsReadOnly = True
        urowIdDataType.IsReadOnly = True


        DataTypes.AddDataType("INTERVAL YEAR TO MONTH", DbExcelType.String, DbTypeEx.String, "{0}", nvarchar2Encoding, True, "'{0}'")
        ' INTERVAL DAY TO SECOND maps to a duration. Its safe form reads it as text, whereas YEAR
        ' TO MONTH is always read through TO_CHAR.
        dataType = DataTypes.AddDataType("INTERVAL DAY TO SECOND", DbExcelType.Time, DbTypeEx.Duration, "{0}", """{0}""", False, "'{0}'", "G")
        dataType.SafeDataType = dataType.Clone(nvarchar2Encoding)

        'reference cursor
        DataTypes.AddDataType("REF CURSOR", DbExcelType.Object, DbTypeEx.RefCursor, "{0}", """{0}""", False, "'{0}'")
        'bfile is read-only
        DataTypes.AddDataType("BFILE", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False, Nothing)

        RegisterVariantDataType()
    End Sub

    Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties, dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties
        ' OracleNet gets the registered entry unchanged and bypasses both alternates.
        If provider.ProviderType = DbProviderType.OracleNet Then
            Return p
        End If

        ' If() coalesces, so ExcelDataType wins when set and SafeDataType is used otherwise. Types
        ' with neither return p here.
        Dim safeDataType As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
        If safeDataType Is Nothing Then Return p

        'oledb reports an error when creating a recordset with interval data types
        If provider.ProviderClassType = DbProviderClassType.OleDb AndAlso dataType?.StartsWith("INTERVAL", StringComparison.Ordinal) Then
            Return p
        End If

        Select Case dataType

            Case "FLOAT"

                ' FLOAT(126) is read through TO_CHAR, while FLOAT(49), or FLOAT with no precision,
                ' falls out of the Select and returns p.
                If precision IsNot Nothing AndAlso precision > 49 Then Return safeDataType

            Case "NUMBER"

                ' NUMBER(10) keeps the numeric entry. NUMBER(38), or NUMBER with no precision, is
                ' read as TO_CHAR text.
                If precision IsNot Nothing AndAlso precision <= 15 Then Return p
                Return safeDataType

            Case Else

                ' Any other type that has an alternate, such as TIMESTAMP WITH TIME ZONE or
                ' XMLTYPE, uses it.
                Return safeDataType
        End Select

        Return p

    End Function

End Class
End Namespace
