' Describes Microsoft SQL Server to the shared DbServer machinery as a set of capability flags,
' SQL text templates and a registry of column data types, and also defines a server kind named
' Unknown that registers no types of its own. Each constructor fills the inherited properties and
' then calls RegisterDataTypes. RegisterDataTypes reads formats set earlier and the platform flag,
' so it runs last. Types that some clients cannot read get a substitute select expression, either
' as SafeDataType on every platform or as ExcelDataType only on the Excel platform.
' GetSpecificDataTypes then picks, per provider and column, whether to query the original type or
' that substitute.
Imports Galtario.Data.Schema

Namespace DbCore

    ''' <summary>
    ''' Server description that keeps whatever DbServerType it is given, names itself Unknown and
    ''' registers no data types beyond what CreateDataTypes sets up.
    ''' </summary>
    Friend Class DbServerUnknown
        Inherits DbServer

        Friend Sub New(ByVal serverType As DbServerType)
            MyBase.New(serverType)
            Name = "Unknown"
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Only creates the type collection, with no AddDataType calls after it, so this server
        ''' adds none of the types the SQL Server class registers.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            CreateDataTypes()
        End Sub

    End Class

    Friend Class DbServerSqlServer
        Inherits DbServer

        ''' <summary>
        ''' Shared database-list query that, unlike the instance GetDatabases text, keeps master and
        ''' does not filter on HAS_DBACCESS. It therefore lists every database except model, msdb
        ''' and tempdb, sorted by name.
        ''' </summary>
        Friend Shared Property GetAzureDatabases As String = "" &
            "SELECT name " &
            "FROM sys.databases d " &
            "WHERE name NOT IN ('model', 'msdb', 'tempdb') " &
            "ORDER BY name"

        Friend Sub New()
            MyBase.New(DbServerType.SqlServer)
            Name = "Microsoft SQL Server"
            DefaultProvider = "Provider=SQLOLEDB"
            ' A comma separates host and port in a SQL Server address, as in host,1433.
            PortDelimiter = ","
            IsServerSupported = True
            IsServerRequired = False
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = True
            IsDatabaseDiscoverable = True
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = True
            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = True
            IsCommandTimeoutSupported = True
            IsFileNameSupported = True
            FileNameFilter = "Microsoft SQL Server Databases (*.mdf)|*.mdf|All files (*.*)|*.*"
            IsSqlDB = True
            IsStoredProcedureSupported = True
            IsTransactionSupported = True
            IsMultiCommandsSupported = True
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True
            IsSchemaRequired = True
            IsSchemaSupported = True
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False
            ' Names are wrapped in square brackets, so a column called Order is written as [Order]
            ' and cannot clash with the keyword.
            DelimitedChar = "]"c
            ObjectNameFormat = "[{0}]"
            ColumnNameFormat = "[{0}]"
            ' Produces "@Id = " for named arguments, which suits the EXEC format below.
            ' CodeParameterFormat gives a bare @Id, and CommandParameterNameFormat gives @P
            ' followed by a number.
            ParameterNameFormat = "@{0} = "
            CodeParameterFormat = "@{0}"
            CommandParameterNameFormat = "@P{0}"
            ' The N prefix marks string literals as Unicode, so text outside the code page is not
            ' lost.
            StringValueFormat = "N'{0}'"
            SqlParameterPattern = SqlServerParameterPattern
            SqlParameterRegex = SqlServerParameterRegex
            ' GO separates batches in generated scripts; the group form adds a line break after
            ' it.
            ScriptGroupTerminator = "GO" & vbCrLf
            ScriptBatchTerminator = "GO"
            ScriptPrintCommand = "-- print"
            SelectFunctionFormat = "SELECT * FROM {0} ({1})"
            ExecuteProcedureFormat = "EXEC {0} {1}"
            OdbcExecuteEmptyProcedureFormat = "{{CALL {0}}}"
            ' Copies the value assigned just above, so it must follow that line. Functions are
            ' then run as SELECT * FROM name (args) instead of through EXEC.
            ExecuteFormats("FUNCTION") = SelectFunctionFormat
            ' {0} fills the text after SELECT, {1} to {3} the text after FROM, {4} the row count
            ' and {5} the rows to skip. TOP takes the count directly, while the skip form moves it
            ' into FETCH NEXT. For example, {4}=50 and {5}=100 give OFFSET 100 ROWS FETCH NEXT 50
            ' ROWS ONLY.
            SelectTopFormat = "SELECT TOP ({4}){0}FROM{1}{2}{3}"
            SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} OFFSET {5} ROWS FETCH NEXT {4} ROWS ONLY"
            ' Wraps source {3} in a subquery that numbers rows within each partition as RowNum,
            ' aliased by {4}.
            ExpandFromTopSkipFormat = "( SELECT {0}, RowNum = ROW_NUMBER() OVER(PARTITION BY {1} {2}) FROM {3} ) {4}"
            ' Returns up to {2} distinct values of column {1} from {0}, in sorted order.
            SelectFieldValues = "SELECT DISTINCT TOP ({2}) {1} FROM {0} ORDER BY {1}"
            SelectIdentity = "SELECT @@IDENTITY AS LAST_ID"
            SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})"
            InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2})"
            ' TOP(1) limits the update, and the delete below, to a single row even when the WHERE
            ' clause matches duplicate rows.
            UpdateRowFormat = "UPDATE TOP(1) {0} SET {1} WHERE {2}"
            DeleteRowFormat = "DELETE TOP(1) FROM {0} WHERE {1}"
            ' These lines bracket inserts that supply explicit identity values. Each ends with a
            ' semicolon and line break so it can be concatenated into a script.
            InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & vbCrLf
            InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & vbCrLf
            ' Ends the current batch with GO before printing the count, giving for example
            ' Processed 500 total records.
            PrintTotalFormat = "GO" & vbCrLf & "print 'Processed {0} total records';" & vbCrLf
            GetDatabaseName = "SELECT db_name() AS NAME"
            ' Lists only databases the login can open and leaves out all four system databases.
            GetDatabases = "" &
                "SELECT name AS NAME , HAS_DBACCESS(name) AS CanConnect " &
                "FROM sys.databases d " &
                "WHERE HAS_DBACCESS(name) = 1 AND NOT name IN ('master', 'model', 'msdb', 'tempdb') " &
                "ORDER BY name"
            InformationSchemaObjectParameters = "INFORMATION_SCHEMA.PARAMETERS"
            ' Builds one row shaped like INFORMATION_SCHEMA.PARAMETERS from schema {0}, routine
            ' {1}, position {2}, name {3} and type {4}. The expression 0 + NULL yields a NULL
            ' typed as int, so the size columns carry a numeric type instead of an untyped NULL.
            InformationSchemaObjectParameterFormatString = " N'{0}' AS SPECIFIC_SCHEMA, " &
                "N'{1}' AS SPECIFIC_NAME, " &
                "{2} AS ORDINAL_POSITION, " &
                "'IN' AS PARAMETER_MODE, " &
                "N'{3}' AS PARAMETER_NAME, " &
                "'{4}' AS DATA_TYPE, " &
                "0 + NULL AS CHARACTER_MAXIMUM_LENGTH, " &
                "0 + NULL AS NUMERIC_PRECISION, " &
                "0 + NULL AS NUMERIC_SCALE, " &
                "0 + NULL AS DATETIME_PRECISION"
            DataTypeNameInt64 = "bigint"
            DataTypeNameDouble = "float"
            DataTypeNameDecimal = "decimal"
            ' Called last because RegisterDataTypes reads ColumnNameFormat, which is assigned
            ' above.
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Rebuilds the type registry. The arguments are the type name, DbExcelType, DbTypeEx, the
        ''' definition pattern ({1} takes a length, {2} and {3} precision and scale), the select
        ''' expression, a flag, the literal pattern and a .NET format string for values. Each Clone
        ''' keeps the type but swaps in a new select expression.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            Dim columnFormat As String
            Dim isExcelPlatform As Boolean

            CreateDataTypes()
            DataTypes.IsDataTypeInLowercase = True
            columnFormat = ColumnNameFormat
            ' Read once. When it is false, no ExcelDataType is set, and GetSpecificDataTypes can
            ' only fall back to SafeDataType.
            isExcelPlatform = DbDataTypes.IsExcelPlatform

            ' The definition {0}({1}) gives nvarchar(50) for length 50. The varchar and char
            ' entries below also write literals with the N prefix.
            DataTypes.AddDataType("nvarchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.AnsiString, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("nchar", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.AnsiStringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("sysname", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'", Nothing)
            DataTypes.AddDataType("ntext", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'", Nothing)

            ' SQL Server metadata reports length -1 for max types, so a varchar column of length
            ' -1 maps to this entry and is declared as varchar(max). On Excel, max strings are
            ' read as text or ntext.
            Dim varcharMaxType = DataTypes.AddDataType("varchar(-1)", DbExcelType.String, DbTypeEx.AnsiString, "varchar(max)", "[{0}]", False, "N'{0}'", Nothing)
            Dim nvarcharMaxType = DataTypes.AddDataType("nvarchar(-1)", DbExcelType.String, DbTypeEx.String, "nvarchar(max)", "[{0}]", False, "N'{0}'", Nothing)
            If isExcelPlatform Then varcharMaxType.ExcelDataType = varcharMaxType.Clone("CAST([{0}] AS text) AS [{0}]")
            If isExcelPlatform Then nvarcharMaxType.ExcelDataType = nvarcharMaxType.Clone("CAST([{0}] AS ntext) AS [{0}]")

            Dim bitType = DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            ' Unlike the Excel clones, this substitute is set on every platform, and it reads a
            ' bit column as a tinyint.
            bitType.SafeDataType = bitType.Clone("CAST([{0}] AS tinyint) AS [{0}]")
            DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Single, "{0}", "[{0}]", True, "{0}", "G")

            ' money and smallmoney share DbTypeEx.Decimal with decimal but get no substitute, so
            ' GetSpecificDataTypes returns them unchanged.
            DataTypes.AddDataType("smallmoney", DbExcelType.Double, DbTypeEx.Decimal, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, "{0}", "[{0}]", True, "{0}", "G")
            ' A column with precision 18 and scale 2 is declared as decimal(18,2). The Excel
            ' varchar(50) substitute is picked only when precision exceeds 15.
            Dim decimalType = DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
            Dim numericType = DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
            If isExcelPlatform Then decimalType.ExcelDataType = decimalType.Clone("CAST([{0}] AS varchar(50)) AS [{0}]")
            If isExcelPlatform Then numericType.ExcelDataType = numericType.Clone("CAST([{0}] AS varchar(50)) AS [{0}]")

            ' Value formats use the unseparated yyyyMMdd date form, which SQL Server parses the
            ' same way under any language setting.
            DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd")
            DataTypes.AddDataType("smalldatetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
            Dim datetimeType = DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
            ' The open datetime2 entry puts precision {2} into the definition. The fixed entries
            ' 0, 3 and 7 write 0, 3 and 7 fraction digits in literals.
            Dim datetime2CommonType = DataTypes.AddDataType("datetime2", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}({2})", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
            Dim datetime2Type_0 = DataTypes.AddDataType("datetime2(0)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
            Dim datetime2Type_3 = DataTypes.AddDataType("datetime2(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
            Dim datetime2Type_7 = DataTypes.AddDataType("datetime2(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
            ' Precisions 1 and 2 reuse the 3-digit entry, and 4 to 6 reuse the 7-digit one. A
            ' datetime2(5) literal is therefore written with seven fraction digits.
            DataTypes.AddDataType("datetime2(1)", datetime2Type_3)
            DataTypes.AddDataType("datetime2(2)", datetime2Type_3)
            DataTypes.AddDataType("datetime2(4)", datetime2Type_7)
            DataTypes.AddDataType("datetime2(5)", datetime2Type_7)
            DataTypes.AddDataType("datetime2(6)", datetime2Type_7)
            ' Style 121 renders yyyy-mm-dd hh:mi:ss.mmm text. The offset and time types reuse this
            ' same expression.
            Dim datetimeDefaultExcelValue = "CONVERT(varchar(50),[{0}],121) AS [{0}]" ' CONVERT(varchar(50),[ModificationDate],121) AS [ModificationDate]
            Dim datetimeOffsetDefaultExcelValue = datetimeDefaultExcelValue
            Dim timeDefaultExcelValue = datetimeDefaultExcelValue
            If isExcelPlatform Then datetimeType.ExcelDataType = datetimeType.Clone(datetimeDefaultExcelValue)
            If isExcelPlatform Then datetime2CommonType.ExcelDataType = datetime2CommonType.Clone(datetimeDefaultExcelValue)
            ' On Excel, datetime2(0) alone is cast to datetime rather than to text.
            If isExcelPlatform Then datetime2Type_0.ExcelDataType = datetime2Type_0.Clone("CAST([{0}] AS datetime) AS [{0}]")
            If isExcelPlatform Then datetime2Type_3.ExcelDataType = datetime2Type_3.Clone(datetimeDefaultExcelValue)
            If isExcelPlatform Then datetime2Type_7.ExcelDataType = datetime2Type_7.Clone(datetimeDefaultExcelValue)

            Dim datetimeOffsetCommonType = DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
            Dim datetimeOffsetType_0 = DataTypes.AddDataType("datetimeoffset(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
            Dim datetimeOffsetType_3 = DataTypes.AddDataType("datetimeoffset(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff zzz")
            Dim datetimeOffsetType_7 = DataTypes.AddDataType("datetimeoffset(7)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
            ' Same aliasing as datetime2: precisions 1 and 2 write three fraction digits, and 4 to
            ' 6 write seven.
            DataTypes.AddDataType("datetimeoffset(1)", datetimeOffsetType_3)
            DataTypes.AddDataType("datetimeoffset(2)", datetimeOffsetType_3)
            DataTypes.AddDataType("datetimeoffset(4)", datetimeOffsetType_7)
            DataTypes.AddDataType("datetimeoffset(5)", datetimeOffsetType_7)
            DataTypes.AddDataType("datetimeoffset(6)", datetimeOffsetType_7)
            If isExcelPlatform Then datetimeOffsetCommonType.ExcelDataType = datetimeOffsetCommonType.Clone(datetimeOffsetDefaultExcelValue)
            If isExcelPlatform Then datetimeOffsetType_0.ExcelDataType = datetimeOffsetType_0.Clone(datetimeOffsetDefaultExcelValue)
            If isExcelPlatform Then datetimeOffsetType_3.ExcelDataType = datetimeOffsetType_3.Clone(datetimeOffsetDefaultExcelValue)
            If isExcelPlatform Then datetimeOffsetType_7.ExcelDataType = datetimeOffsetType_7.Clone(datetimeOffsetDefaultExcelValue)

            ' Hours use hh with quoted separators, the form .NET TimeSpan custom format strings
            ' need for literal characters.
            Dim timeCommonType = DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", "[{0}]", True, "'{0}'", "hh':'mm':'ss")
            Dim timeType_0 = DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss")
            Dim timeType_3 = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss'.'fff")
            Dim timeType_7 = DataTypes.AddDataType("time(7)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss'.'fffffff")
            DataTypes.AddDataType("time(1)", timeType_3)
            DataTypes.AddDataType("time(2)", timeType_3)
            DataTypes.AddDataType("time(4)", timeType_7)
            DataTypes.AddDataType("time(5)", timeType_7)
            DataTypes.AddDataType("time(6)", timeType_7)
            If isExcelPlatform Then timeCommonType.ExcelDataType = timeCommonType.Clone(timeDefaultExcelValue)
            If isExcelPlatform Then timeType_0.ExcelDataType = timeType_0.Clone(timeDefaultExcelValue)
            If isExcelPlatform Then timeType_3.ExcelDataType = timeType_3.Clone(timeDefaultExcelValue)
            If isExcelPlatform Then timeType_7.ExcelDataType = timeType_7.Clone(timeDefaultExcelValue)

            Dim xmlType = DataTypes.AddDataType("xml", DbExcelType.String, DbTypeEx.Xml, "{0}", "[{0}]", False, "N'{0}'", Nothing)
            If isExcelPlatform Then xmlType.ExcelDataType = xmlType.Clone("CAST(CAST([{0}] AS nvarchar(max)) AS ntext) AS [{0}]")

            DataTypes.AddDataType("sql_variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "[{0}]", True, "{0}", Nothing)

            Dim guidType = DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", "[{0}]", True, "'{0}'", Nothing)
            ' Style 1 renders binary(8) as 0x plus 16 hex digits, which exactly fills the char(18)
            ' used for timestamp and rowversion on Excel.
            Dim timestampType = DataTypes.AddDataType("timestamp", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}", Nothing)
            Dim rowVersionType = DataTypes.AddDataType("rowversion", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}", Nothing)
            ' Both row-version types are marked read-only because the server assigns their values.
            timestampType.IsReadOnly = True
            rowVersionType.IsReadOnly = True
            If isExcelPlatform Then guidType.ExcelDataType = guidType.Clone("CAST([{0}] AS char(36)) AS [{0}]")
            If isExcelPlatform Then timestampType.ExcelDataType = timestampType.Clone("CONVERT(char(18),CONVERT(binary(8),[{0}]),1) AS [{0}]")
            If isExcelPlatform Then rowVersionType.ExcelDataType = rowVersionType.Clone("CONVERT(char(18),CONVERT(binary(8),[{0}]),1) AS [{0}]")

            ' hierarchyid, geography and geometry build a text conversion into their select
            ' expression, so they are read as text on every platform. The spatial types also get
            ' an ntext SafeDataType, which GetSpecificDataTypes picks for ODBC 11 and 13.
            DataTypes.AddDataType("hierarchyid", DbExcelType.String, DbTypeEx.Binary, "{0}", "CAST([{0}] AS varchar(892)) AS [{0}]", False, "'{0}'", Nothing)
            Dim geographyType = DataTypes.AddDataType("geography", DbExcelType.String, DbTypeEx.Binary, "{0}", "[{0}].STAsText() AS [{0}]", False, "'{0}'", Nothing)
            Dim geometryType = DataTypes.AddDataType("geometry", DbExcelType.String, DbTypeEx.Binary, "{0}", "[{0}].STAsText() AS [{0}]", False, "'{0}'", Nothing)
            geographyType.SafeDataType = geographyType.Clone("CAST([{0}].STAsText() AS ntext) AS [{0}]")
            geometryType.SafeDataType = geometryType.Clone("CAST([{0}].STAsText() AS ntext) AS [{0}]")

            Dim imageType = DataTypes.AddDataType("image", DbExcelType.Image, DbTypeEx.Image, "{0}", "[{0}]", False, "0x{0}", Nothing)
            Dim binaryType = DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", "[{0}]", False, "0x{0}", Nothing)
            Dim varbinaryType = DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", "[{0}]", False, "0x{0}", Nothing)
            Dim varbinaryMaxType = DataTypes.AddDataType("varbinary(-1)", DbExcelType.Image, DbTypeEx.Image, "varbinary(max)", "[{0}]", False, "0x{0}", Nothing)
            ' On Excel, binary values are read as 0x hex text through CONVERT style 1; image is
            ' cast to varbinary(max) first.
            If isExcelPlatform Then imageType.ExcelDataType = imageType.Clone("CAST(CONVERT(varchar(max),CAST([{0}] AS varbinary(max)),1) AS text) AS [{0}]")
            If isExcelPlatform Then binaryType.ExcelDataType = binaryType.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")
            If isExcelPlatform Then varbinaryType.ExcelDataType = varbinaryType.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")
            If isExcelPlatform Then varbinaryMaxType.ExcelDataType = varbinaryMaxType.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")

            ' table and cursor have no select or literal pattern and are marked NotSupported in
            ' DbExcelType.
            DataTypes.AddDataType("table", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False, Nothing, Nothing)
            DataTypes.AddDataType("cursor", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False, Nothing, Nothing)

            ' Runs after all named types are in place.
            RegisterVariantDataType()
        End Sub

        ''' <summary>
        ''' Chooses which registered type to query for a column: the original p, or its substitute.
        ''' The substitute is ExcelDataType when set, otherwise SafeDataType. Length, column default
        ''' and the isExcel argument do not affect the choice.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(ByVal provider As DbProvider, ByVal isExcel As Boolean, ByVal p As DbDataTypeProperties, ByVal dataType As String, ByVal maxLength? As Long, ByVal precision? As Integer, ByVal scale? As Integer, ByVal columnDefault As String) As DbDataTypeProperties
            Dim safeType As DbDataTypeProperties

            ' .NET providers always get the original type.
            If provider.ProviderClassType = DbProviderClassType.Net Then Return p

            ' With neither substitute there is nothing to switch to. Among the types above, on a
            ' non-Excel platform only bit, geography and geometry get past this check.
            safeType = If(p.ExcelDataType, p.SafeDataType)
            If safeType Is Nothing Then Return p

            Select Case p.DbType
                Case DbTypeEx.Decimal
                    ' For example, decimal(18,2) has precision 18, which is above 15, so it gets
                    ' the varchar(50) substitute, while decimal(10,2) keeps its type.
                    If precision.HasValue AndAlso precision.Value > 15 AndAlso (p.DataType = "decimal" OrElse p.DataType = "numeric") Then Return safeType
                    Return p
                ' A substitute is already known to exist here, so these types always get it.
                Case DbTypeEx.Binary, DbTypeEx.Image, DbTypeEx.Guid
                    Return If(safeType, p)
            End Select

            ' Groups the OLE DB native client 11 with MSOLEDBSQL, and ODBC 11 with ODBC 13.
            Dim isSqlServerNativeClient11 As Boolean = provider.ProviderType = DbProviderType.SqlServerOleDb11 OrElse provider.ProviderType = DbProviderType.SqlServerMsOleDbSql
            Dim isSqlServerODBCNativeClient11 As Boolean = provider.ProviderType = DbProviderType.SqlServerOdbc11 OrElse provider.ProviderType = DbProviderType.SqlServerOdbc13

            ' Both groups keep datetime2(0) but swap every other datetime2. On Excel, for example,
            ' datetime2(7) is then read as style 121 text.
            If (isSqlServerNativeClient11 OrElse isSqlServerODBCNativeClient11) AndAlso p.DbType = DbTypeEx.DateTime2 Then
                If p.DataType <> "datetime2(0)" Then Return safeType
                Return p
            End If

            ' The OLE DB group also swaps offset, time and xml. The ODBC group swaps by type name,
            ' including datetime, max strings and spatial types. Plain SqlServerOdbc swaps only
            ' datetime, and all other cases fall through to p.
            If isSqlServerNativeClient11 Then
                Select Case p.DbType
                    Case DbTypeEx.DateTimeOffset, DbTypeEx.Time, DbTypeEx.Xml
                        Return safeType
                End Select
            ElseIf isSqlServerODBCNativeClient11 Then
                Select Case p.DataType
                    Case "datetime", "nvarchar(-1)", "varchar(-1)", "xml", "geography", "geometry"
                        Return safeType
                End Select
            ElseIf provider.ProviderType = DbProviderType.SqlServerOdbc Then
                Select Case p.DataType
                    Case "datetime"
                        Return safeType
                End Select
            End If

            Return p
        End Function

    End Class

End Namespace
