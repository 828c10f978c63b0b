' Sets up the Snowflake dialect on the shared DbServer base. The constructor sets capability
' flags, quoting and parameter templates and query strings, then calls RegisterDataTypes to fill
' the type catalog. That catalog maps Snowflake type names, down to each fractional-second
' precision, onto Excel and DbTypeEx categories, and attaches alternate entries whose select
' expressions turn values into text. GetSpecificDataTypes later picks, for each column, the base
' entry or that alternate. GetSessionPreamble builds the ALTER SESSION statement and caches the
' form that uses the local time zone in a field.
Imports Galtario.Data.DbCore

Namespace DbCore

	'https://docs.snowflake.net/manuals/
	'https://docs.snowflake.net/manuals/sql-reference-functions.html

	Friend Class DbServerSnowflake
		Inherits DbServer

		''' <summary>
		''' Holds the preamble built from the local IANA time zone. It is filled on the first call
		''' that gets no time zone and is returned unchanged by later such calls, so the zone is
		''' looked up only once per instance.
		''' </summary>
		Private DefaultSessionPreamble As String

		Friend Sub New()
			MyBase.New(DbServerType.Snowflake)
			Me.Name = "Snowflake"
			Me.DefaultProvider = "Snowflake.Data"
			' Snowflake endpoints use a comma instead of a colon as the port delimiter in this
			' configuration.
			Me.PortDelimiter = ","
			Me.IsServerSupported = True
			Me.IsServerRequired = True
			Me.IsServerNameCaseSensitive = False
			Me.IsDatabaseSupported = True
			Me.IsDatabaseDiscoverable = True

			Me.IsIntegratedSecuritySupported = False
			Me.IsIntegratedSecurityByDefault = False
			Me.IsUserNameSupported = True
			Me.IsPasswordSupported = True
			Me.IsPasswordRequired = True

			Me.IsCommandTimeoutSupported = True
			Me.IsSqlDB = True
			Me.IsStoredProcedureSupported = True
			Me.IsTransactionSupported = True
			Me.IsMultiCommandsSupported = False
			Me.IsFrameworkSupported = True
			Me.IsQueryListSupported = True
			Me.IsSavingChangesSupported = True

			' Both flags are true, so object names for this server are expected to carry a schema
			' qualifier.
			Me.IsSchemaRequired = True
			Me.IsSchemaSupported = True

			Me.IsDatabaseObjectInUppercase = False
			Me.IsDatabaseObjectInLowercase = False
			Me.IsColumnNameInUppercase = False
			Me.IsColumnNameInLowercase = False

			Me.ObjectNameFormat = """{0}"""
			Me.ColumnNameFormat = """{0}"""

			Me.ParameterNameFormat = ""
			' Parameters appear in code as :name and SQL is scanned with the Oracle-style pattern
			' and regex. Command parameters get names from the separate @P{0} template.
			Me.CodeParameterFormat = ":{0}"
			Me.CommandParameterNameFormat = "@P{0}"
			Me.SqlParameterPattern = DbServer.OracleParameterPattern
			Me.SqlParameterRegex = DbServer.OracleParameterRegex

			' {0} is the function name and {1} its argument list. For example, MYFN with arguments
			' 1,2 gives SELECT * FROM TABLE(MYFN(1,2)), which reads the function's result as rows.
			Me.SelectFunctionFormat = "SELECT * FROM TABLE({0}({1}))"
			Me.ExecuteProcedureFormat = DbServer.AnsiCallFormat

			'OJO StoredProcedure no esta registrada en el COLUMN DataType sino solo Function
			Me.ExecuteFormats.Add("FUNCTION", Me.SelectFunctionFormat)

			Me.SelectTopFormat = DbServer.AnsiSelectTopFormat
			' {0} is placed after FROM and {1} is the selected and ordered column. For example,
			' "T", "C" and 100 give SELECT DISTINCT "C" FROM "T" ORDER BY "C" LIMIT 100.
			Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

			Me.GetDatabaseName = "SELECT CURRENT_DATABASE() AS NAME"
			' Database names are read from the INFORMATION_SCHEMA.DATABASES view of the
			' SNOWFLAKE_SAMPLE_DATA database, so the query depends on that database being
			' reachable.
			Me.GetDatabases = "SELECT DATABASE_NAME FROM SNOWFLAKE_SAMPLE_DATA.INFORMATION_SCHEMA.DATABASES ORDER BY DATABASE_NAME"

			' Int64 and Decimal both resolve to "number" and Double to "float". These names must
			' match entries registered in RegisterDataTypes.
			Me.DataTypeNameInt64 = "number"
			Me.DataTypeNameDouble = "float"
			Me.DataTypeNameDecimal = "number"

			' Runs after every dialect setting above is assigned, so the catalog is built once the
			' configuration is complete.
			Me.RegisterDataTypes()

		End Sub

		''' <summary>
		''' Returns one ALTER SESSION statement that sets geography output to WKT, sets
		''' TIMESTAMP_LTZ output to seven fractional digits plus an offset, and sets the session
		''' time zone.
		''' </summary>
		Public Overrides Function GetSessionPreamble(timeZone As String) As String

			' An explicit zone is never cached; the statement is rebuilt on each call. Single
			' quotes are doubled so the zone stays one SQL literal: O'X becomes 'O''X', while
			' America/New_York passes through unchanged.
			If Not String.IsNullOrEmpty(timeZone) Then
				Return $"ALTER SESSION SET GEOGRAPHY_OUTPUT_FORMAT='WKT', TIMESTAMP_LTZ_OUTPUT_FORMAT = 'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM', TIMEZONE = '{timeZone.Replace("'", "''")}'"
			End If

			' Only the default-zone form is cached. An empty or null timeZone always falls through
			' to it.
			If String.IsNullOrEmpty(DefaultSessionPreamble) Then
				DefaultSessionPreamble = $"ALTER SESSION SET GEOGRAPHY_OUTPUT_FORMAT='WKT', TIMESTAMP_LTZ_OUTPUT_FORMAT = 'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM', TIMEZONE = '{DbConnectHelper.GetLocalIanaTimeZone()}'"
			End If

			Return DefaultSessionPreamble

		End Function


		''' <summary>
		''' Registers every Snowflake type name. On the Excel platform it also hangs cloned entries
		''' on ExcelDataType or SafeDataType, each carrying an expression that selects the column as
		''' text under its own name.
		''' </summary>
		Protected Overrides Sub RegisterDataTypes()

			' The catalog must exist before any AddDataType call below.
			Me.CreateDataTypes()

			Me.DataTypes.IsDataTypeInLowercase = True

			' Read once, so every Excel-only clone below follows the same platform decision.
			Dim isExcel As Boolean = DbDataTypes.IsExcelPlatform

			'En Excel pivot con PowerQuery delega en odbc para ver los datatypes y no los detecta correctamente como varchar
			'asi que para salir de la deteccion los convierto antes a cadena en el select usando el patron <Expresion> AS <Column>
			Dim exp11 As String = "TO_VARCHAR(""{0}"") AS ""{0}"""

			' The default select template just quotes the column name. Entries that pass an
			' expression such as expt7 or exp47 here are selected through that expression instead.
			Const providerColumn = """{0}"""

			'https://docs.snowflake.com/en/sql-reference/data-types.html

			Const unformatted = "{0}"
			' https://docs.snowflake.com/en/sql-reference/data-types-text.html
			Me.DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", providerColumn, True, "'{0}'", Nothing)         ' Strings are assumed to use UTF-8. Specifying a length is not required. Maximum length: 16,777,216 bytes (16 MB).
			' "string" takes no length, while "text", "char" and "varchar" render with their
			' length through {0}({1}).
			Me.DataTypes.AddDataType("string", DbExcelType.String, DbTypeEx.String, "{0}", providerColumn, True, "'{0}'", Nothing)
			Me.DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}({1})", providerColumn, True, "'{0}'", Nothing)
			Me.DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", providerColumn, True, "'{0}'", Nothing)

			' Synonym for VARCHAR.
			Me.DataTypes.AddDataType("character", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", providerColumn, True, "'{0}'", Nothing)

			' https://docs.snowflake.com/en/sql-reference/data-types-logical.html
			Me.DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, unformatted, providerColumn, True, unformatted, Nothing)		' BOOLEAN	Logical values are TRUE, FALSE,
			'NULL is sometimes interpreted as FALSE, but evaluates to NULL as well.

			' https://docs.snowflake.com/en/sql-reference/data-types-numeric.html
			' INT, INTEGER, BIGINT, SMALLINT, TINYINT, BYTEINT	Any one of these can be specified, but the data is stored in all cases as a 38-digit integer.
			Me.DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, unformatted, providerColumn, True, unformatted, "G")
			' Snowflake stores every integer as a 38-digit number. These names still map to
			' different DbTypeEx widths: Int32, Byte, Int16 and Int64.
			Me.DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, unformatted, providerColumn, True, unformatted, "G")

			' FLOAT, FLOAT4, FLOAT8, DOUBLE, DOUBLE PRECISION, and REAL are synonymous. In Snowflake, they are all 8-byte.
			Me.DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			' The key contains a space, so the column's type text has to match "double precision"
			' exactly.
			Me.DataTypes.AddDataType("double precision", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("float4", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("float8", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")

			' NUMBER, DECIMAL, and NUMERIC are synonymous.
			Me.DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", providerColumn, True, unformatted, "G")
			Me.DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", providerColumn, True, unformatted, "G")
			' Only "number" gets an Excel clone among the NUMBER/DECIMAL/NUMERIC synonyms.
			' GetSpecificDataTypes further limits that clone to precisions above 15 or with no
			' precision.
			Dim t = Me.DataTypes.AddDataType("number", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", providerColumn, True, unformatted, "G")
			If isExcel Then t.ExcelDataType = t.Clone(exp11) 'number --> varchar

			' https://docs.snowflake.com/en/sql-reference/data-types-datetime.html
			Me.DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd")	  ' Supports dates from 0001-01-01 through 9999-12-31.

			' TIME	Supports times of the form HH:MI:SS[.nnnnnnnnn]. Fractional seconds are supported, up to nanosecond precision.
			Dim expt3 As String = "TO_VARCHAR(""{0}"",'HH24:MI:SS.FF3') AS ""{0}"""
			' Both templates render the time as text through TO_VARCHAR; FF3 keeps three
			' fractional digits and FF7 keeps seven.
			Dim expt7 As String = "TO_VARCHAR(""{0}"",'HH24:MI:SS.FF7') AS ""{0}"""

			' The plain "time" entry and "time(9)" use expt7 as their column template. Nanosecond
			' values are therefore read as seven-digit text, matching the seven f's, which is the
			' most a .NET format string allows.
			Me.DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", expt7, True, "'{0}'", "hh':'mm':'ss'.'fffffff")
			Me.DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, unformatted, providerColumn, True, "'{0}'", "hh':'mm':'ss")
			Dim tm3 = Me.DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, unformatted, providerColumn, True, "'{0}'", "hh':'mm':'ss'.'fff")
			Dim tm7 = Me.DataTypes.AddDataType("time(7)", DbExcelType.Time, DbTypeEx.Time, unformatted, providerColumn, True, "'{0}'", "hh':'mm':'ss'.'fffffff")
			Me.DataTypes.AddDataType("time(9)", DbExcelType.Time, DbTypeEx.Time, unformatted, expt7, True, "'{0}'", "hh':'mm':'ss'.'fffffff")
			' SafeDataType is set only on Excel and only for the (3) and (7) entries. time(0) has
			' no alternate, and time and time(9) already select through expt7.
			If isExcel Then tm3.SafeDataType = tm3.Clone(expt3) 'time --> varchar
			If isExcel Then tm7.SafeDataType = tm7.Clone(expt7) 'time --> varchar

			' Timestamps
			'The TIMESTAMP variations (TIMESTAMP_LTZ, TIMESTAMP_NTZ, and TIMESTAMP_TZ) are equivalent; the TIMESTAMP* variation
			'associated with TIMESTAMP is specified by the TIMESTAMP_TYPE_MAPPING session parameter. The default is TIMESTAMP_NTZ.

			' If the type is TIMESTAMP_*, optionally specifies the precision for the fractional seconds for that timestamp data type.
			' Fractional seconds can be tracked with different degrees of precision, from seconds to nanoseconds.
			Dim exp41 As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3') AS ""{0}"""
			' Seven digits again caps the nine digits Snowflake can store, matching the fffffff
			' .NET format on the same entries.
			Dim exp47 As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7') AS ""{0}"""

			Me.DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", exp47, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff") 	' Specifies the scale for fractional seconds, from 0 (seconds) to 9 (nanoseconds)
			Me.DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
			Dim t3 = Me.DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
			Dim t7 = Me.DataTypes.AddDataType("timestamp(7)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
			Dim t9 = Me.DataTypes.AddDataType("timestamp(9)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, exp47, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
			If isExcel Then t3.SafeDataType = t3.Clone(exp41) 'datetime --> varchar
			If isExcel Then t7.SafeDataType = t7.Clone(exp47) 'datetime --> varchar

			' Intermediate precisions reuse the nearest registered entry. Precisions 1 and 2 use
			' the (3) entry, 4 to 6 use the (7) entry, and 8 uses the (9) entry. For example,
			' timestamp(5) gets the fffffff format and, on Excel, t7's exp47 alternate.
			Me.DataTypes.AddDataType("timestamp(1)", t3)
			Me.DataTypes.AddDataType("timestamp(2)", t3)
			Me.DataTypes.AddDataType("timestamp(4)", t7)
			Me.DataTypes.AddDataType("timestamp(5)", t7)
			Me.DataTypes.AddDataType("timestamp(6)", t7)
			Me.DataTypes.AddDataType("timestamp(8)", t9)

			Me.DataTypes.AddDataType("timestamp_ntz", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", exp47, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
			Me.DataTypes.AddDataType("timestamp_ntz(0)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
			' The timestamp_ntz family repeats the timestamp layout: a base entry using exp47,
			' fixed precisions 0, 3, 7 and 9, and aliases for the rest.
			Dim x3 = Me.DataTypes.AddDataType("timestamp_ntz(3)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
			Dim x7 = Me.DataTypes.AddDataType("timestamp_ntz(7)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
			Dim x9 = Me.DataTypes.AddDataType("timestamp_ntz(9)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, exp47, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")

			If isExcel Then x3.SafeDataType = x3.Clone(exp41) 'datetime --> varchar
			If isExcel Then x7.SafeDataType = x7.Clone(exp47) 'datetime --> varchar

			Me.DataTypes.AddDataType("timestamp_ntz(1)", x3)
			Me.DataTypes.AddDataType("timestamp_ntz(2)", x3)
			Me.DataTypes.AddDataType("timestamp_ntz(4)", x7)
			Me.DataTypes.AddDataType("timestamp_ntz(5)", x7)
			Me.DataTypes.AddDataType("timestamp_ntz(6)", x7)
			Me.DataTypes.AddDataType("timestamp_ntz(8)", x9)

			' These have the same text as exp41 and exp47 and are used for the timestamp_ltz
			' family.
			Dim exp31a As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3') AS ""{0}"""
			Dim exp37a As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7') AS ""{0}"""

			Me.DataTypes.AddDataType("timestamp_ltz", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", exp37a, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")	' Specifies the scale for fractional seconds, from 0 (seconds) to 9 (nanoseconds)
			Me.DataTypes.AddDataType("timestamp_ltz(0)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
			Dim z3 = Me.DataTypes.AddDataType("timestamp_ltz(3)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
			Dim z7 = Me.DataTypes.AddDataType("timestamp_ltz(7)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
			Dim z9 = Me.DataTypes.AddDataType("timestamp_ltz(9)", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, exp37a, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")

			If isExcel Then z3.SafeDataType = z3.Clone(exp31a) 'datetime --> varchar
			If isExcel Then z7.SafeDataType = z7.Clone(exp37a) 'datetime --> varchar

			Me.DataTypes.AddDataType("timestamp_ltz(1)", z3)
			Me.DataTypes.AddDataType("timestamp_ltz(2)", z3)
			Me.DataTypes.AddDataType("timestamp_ltz(4)", z7)
			Me.DataTypes.AddDataType("timestamp_ltz(5)", z7)
			Me.DataTypes.AddDataType("timestamp_ltz(6)", z7)
			Me.DataTypes.AddDataType("timestamp_ltz(8)", z9)

			' The offset-aware templates keep TZH:TZM in the text with zero, three or seven
			' fractional digits. exp71 is used for precision 0, exp73 for 3 and exp77 for 7 and
			' above.
			Dim exp71 As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS TZH:TZM') AS ""{0}"""
			Dim exp73 As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3 TZH:TZM') AS ""{0}"""
			Dim exp77 As String = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM') AS ""{0}"""

			Me.DataTypes.AddDataType("timestamp_tz", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", exp77, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz") ' Specifies the scale for fractional seconds, from 0 (seconds) to 9 (nanoseconds)
			Dim os = Me.DataTypes.AddDataType("timestamp_tz(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
			Dim o3 = Me.DataTypes.AddDataType("timestamp_tz(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
			Dim o7 = Me.DataTypes.AddDataType("timestamp_tz(7)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
			Dim o9 = Me.DataTypes.AddDataType("timestamp_tz(9)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, unformatted, exp77, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
			' Unlike the other families, these three SafeDataType clones are not guarded by
			' isExcel, so they exist on every platform. GetSpecificDataTypes still ignores them
			' for Net-class providers.
			os.SafeDataType = os.Clone(exp71) 'datetimeoffset --> varchar
			o3.SafeDataType = o3.Clone(exp73) 'datetimeoffset --> varchar
			o7.SafeDataType = o7.Clone(exp77) 'datetimeoffset --> varchar

			Me.DataTypes.AddDataType("timestamp_tz(1)", o3)
			Me.DataTypes.AddDataType("timestamp_tz(2)", o3)
			Me.DataTypes.AddDataType("timestamp_tz(4)", o7)
			Me.DataTypes.AddDataType("timestamp_tz(5)", o7)
			Me.DataTypes.AddDataType("timestamp_tz(6)", o7)
			Me.DataTypes.AddDataType("timestamp_tz(8)", o9)

			' https://docs.snowflake.com/en/sql-reference/data-types-semistructured.html
			' https://docs.snowflake.com/en/sql-reference/data-types-geospatial.html

			Dim uid = Me.DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", providerColumn, True, "'{0}'", Nothing)
			If isExcel Then uid.ExcelDataType = uid.Clone(exp11) 'Guid --> VARCHAR

			' Binary literals are written as hex text converted by TO_BINARY. For example, the
			' value CAFE becomes TO_BINARY('CAFE','HEX').
			Dim bin = Me.DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", providerColumn, False, "TO_BINARY('{0}','HEX')", Nothing)
			If isExcel Then bin.ExcelDataType = bin.Clone(exp11)

			Const exp78 As String = "ST_ASTEXT(""{0}"") AS ""{0}"""
			Dim geog = Me.DataTypes.AddDataType("geography", DbExcelType.String, DbTypeEx.String, "{0}", providerColumn, True, "'{0}'", Nothing)
			' On Excel, geography is selected as WKT text through ST_ASTEXT. This matches the
			' GEOGRAPHY_OUTPUT_FORMAT that the session preamble sets.
			If isExcel Then geog.ExcelDataType = geog.Clone(exp78) 'GEOGRAPHY --> WKT

			Dim objectType = Me.DataTypes.AddDataType("object", DbExcelType.String, DbTypeEx.String, "{0}", providerColumn, False, "'{0}'", Nothing)
			Dim arrayType = Me.DataTypes.AddDataType("array", DbExcelType.String, DbTypeEx.String, "{0}", providerColumn, False, "'{0}'", Nothing)
			If isExcel Then objectType.ExcelDataType = objectType.Clone(exp11) 'OBJECT --> VARCHAR
			If isExcel Then arrayType.ExcelDataType = arrayType.Clone(exp11) 'ARRAY --> VARCHAR

			' On Excel, variant, object, array, binary and uniqueidentifier all read as text
			' through the same exp11 TO_VARCHAR template.
			Dim variantType = Me.DataTypes.AddDataType("variant", DbExcelType.Object, DbTypeEx.Object, "{0}", providerColumn, True, unformatted, Nothing)
			If isExcel Then variantType.ExcelDataType = variantType.Clone(exp11) 'VARIANT --> VARCHAR

			Me.RegisterVariantDataType()

		End Sub

		''' <summary>
		''' Chooses the catalog entry used for one column. Net-class providers always get the base
		''' entry p. Any other provider gets the alternate when one exists, except for a NUMBER
		''' whose precision is small enough.
		''' </summary>
		Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider,
													   isExcel As Boolean,
													   p As DbDataTypeProperties,
													   dataType As String,
													   maxLength As Long?,
													   precision As Integer?,
													   scale As Integer?,
													   columnDefault As String) As DbDataTypeProperties

			If provider.ProviderClassType = DbProviderClassType.Net Then
				Return p
			End If

			' ExcelDataType takes priority over SafeDataType when both are set. If neither is set,
			' the base entry is returned unchanged.
			Dim pExcel As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
			If IsNothing(pExcel) Then
				Return p
			End If

			Select Case dataType
				Case "NUMBER"
					' The precision check decides between the two entries. NUMBER(10,2) keeps p,
					' while NUMBER(38,0) or a NUMBER with no precision falls through to the text
					' alternate. Other type names always return pExcel once it exists.
					If precision.HasValue AndAlso precision.Value <= 15 Then
						Return p
					End If
			End Select
			Return pExcel

		End Function

	End Class

End Namespace
