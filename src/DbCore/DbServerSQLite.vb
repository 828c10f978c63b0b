Imports Galtario.Data.DbCore

Namespace DbCore

	'http://www.connectionstrings.com/sqlite

	Friend Class DbServerSQLite
		Inherits DbServer

		Friend Sub New()
			MyBase.New(DbServerType.SQLite)
			Me.Name = "SQLite"

			Me.DefaultProvider = "System.Data.SQLite"

			Me.IsServerSupported = False

			Me.IsServerRequired = False
			Me.IsServerNameCaseSensitive = False

			Me.IsDatabaseSupported = False
			Me.IsDatabaseDiscoverable = False

			Me.IsFileNameSupported = True

			Me.IsIntegratedSecuritySupported = False
			Me.IsIntegratedSecurityByDefault = False

			Me.IsUserNameSupported = False

			Me.IsPasswordSupported = True
			Me.IsPasswordRequired = False

			Me.IsCommandTimeoutSupported = False
			Me.IsFileNameSupported = True
			' File dialog filter where description and pattern alternate, split by |; the first
			' pair shows only *.db files.
			Me.FileNameFilter = "SQLite Databases (*.db)|*.db|All files (*.*)|*.*"
			Me.IsSqlDB = True
			Me.IsStoredProcedureSupported = False
			Me.IsTransactionSupported = True
			Me.IsMultiCommandsSupported = False
			Me.IsFrameworkSupported = True
			Me.IsQueryListSupported = True
			Me.IsSavingChangesSupported = True


			Me.IsSchemaRequired = False
			Me.IsSchemaSupported = False

			' https://www.sqlite.org/lang_keywords.html
			' keywords are case-insensitive
			Me.IsDatabaseObjectInUppercase = False
			Me.IsDatabaseObjectInLowercase = False
			Me.IsColumnNameInUppercase = False
			Me.IsColumnNameInLowercase = False

			Me.ObjectNameFormat = """{0}"""
			Me.ColumnNameFormat = """{0}"""

			Me.ParameterNameFormat = ""
			' Parameters use the @name form, matching the SQL Server pattern used to find them in
			' SQL text.
			Me.CodeParameterFormat = "@{0}"
			Me.CommandParameterNameFormat = "@P{0}"
			Me.SqlParameterPattern = DbServer.SqlServerParameterPattern
			Me.SqlParameterRegex = DbServer.SqlServerParameterRegex

			Me.SelectTopFormat = DbServer.AnsiSelectTopFormat
			Me.SelectTopSkipFormat = DbServer.AnsiSelectTopSkipFormat

			Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

			' last_insert_rowid() reports the rowid of the latest successful insert on the same
			' connection, so it must run on the connection that did the insert.
			Me.SelectIdentity = "SELECT last_insert_rowid() AS LAST_ID"
			Me.SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})"

			' Atencion: Si se comenta proboca una llamda a skip + columns que provoca falta de coherencia en InformationSchemaDataSource
			Me.InformationSchemaObjectParameters = Nothing

			Me.GetDatabaseName = "PRAGMA database_list;"

			' {2} is left unquoted so the ordinal stays numeric, and the other four become text
			' literals. For example, s, f, 1, p and int give 's' AS SPECIFIC_SCHEMA, 'f' AS
			' SPECIFIC_NAME, 1 AS ORDINAL_POSITION, 'p' AS PARAMETER_NAME, 'int' AS DATA_TYPE.
			Me.InformationSchemaObjectParameterFormatString = "'{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE"

			Me.DataTypeNameInt64 = "bigint"
			Me.DataTypeNameDouble = "double"
			Me.DataTypeNameDecimal = "decimal"

			Me.RegisterDataTypes()

		End Sub

		Protected Overrides Sub RegisterDataTypes()

			''' Storage Classes and Datatypes
			'''
			''' https://sqlite.org/datatype3.html

			'' Date & Time
			'' https://sqlite.org/lang_datefunc.html

			'NULL       The value is a NULL value.
			'INTEGER    The value is a signed integer, stored in 1, 2, 3, 4, 6, or 8 bytes depending on the magnitude of the value.
			'REAL       The value is a floating point value, stored as an 8-byte IEEE floating point number.
			'TEXT       The value is a text string, stored using the database encoding (UTF-8, UTF-16BE or UTF-16LE).
			'BLOB       The value is a blob of data, stored exactly as it was input.

			Me.CreateDataTypes()

			' All names here are lowercase to match this flag, so new ones must be lowercase too.
			Me.DataTypes.IsDataTypeInLowercase = True

			Dim isExcel As Boolean = DbDataTypes.IsExcelPlatform

			Const providerColumn = """{0}"""
			Const unformatted = "{0}"

			' Many names from other dialects below reuse these three definitions, so a column
			' declared as nvarchar, memo or xml is handled like varchar or text.
			Dim varchar = DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", providerColumn, True, "'{0}'", Nothing)
			Dim charType = DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", providerColumn, True, "'{0}'", Nothing)
			Dim text = DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, unformatted, providerColumn, True, "'{0}'", Nothing)

			DataTypes.AddDataType("nvarchar", varchar)
			DataTypes.AddDataType("varchar2", varchar)
			DataTypes.AddDataType("nchar", charType)
			DataTypes.AddDataType("ntext", text)
			DataTypes.AddDataType("longtext", text)
			DataTypes.AddDataType("memo", text) ' CLIPPER MEMO DATA TYPE
			DataTypes.AddDataType("note", text) ' CLIPPER NOTE DATA TYPE
			DataTypes.AddDataType("xml", text)
			DataTypes.AddDataType("sysname", text)
			DataTypes.AddDataType("string", text)


			' OLE DB Types (https://msdn.microsoft.com/en-us/library/ms131092.aspx)
			' adLongVarWChar  Variable-length string value. The Value should be less than or equal to 2 exp 31 (2,147,483,648) bytes.
			' Use adLongVarWChar for a parameter that describes a Transact-SQL nvarchar(max) data type.
			DataTypes.AddDataType("clob", text)		' Large object
			DataTypes.AddDataType("dbclob", text)	' Large object

			Dim booleanType = DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, unformatted, providerColumn, True, unformatted, Nothing)
			DataTypes.AddDataType("bool", booleanType)
			DataTypes.AddDataType("logical", booleanType)
			DataTypes.AddDataType("yesno", booleanType)

			DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, unformatted, providerColumn, True, unformatted, Nothing) '  Integer value 0 means false and 1 means true

			DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, unformatted, providerColumn, True, unformatted, "G")
			DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int32, unformatted, providerColumn, True, unformatted, "G")
			Dim int = DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, unformatted, providerColumn, True, unformatted, "G")
			Dim bigint = DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, unformatted, providerColumn, True, unformatted, "G")

			DataTypes.AddDataType("int", int)
			DataTypes.AddDataType("mediumint", int)

			DataTypes.AddDataType("identity", bigint)
			DataTypes.AddDataType("long", bigint) ' CLIPPER LONG INT TYPE
			DataTypes.AddDataType("counter", bigint) ' CLIPPER DBCOUNTER DATA TYPE

			' OLE DB Types
			' adSingle Single-precision floating-point value.
			' adDouble Double-precision floating-point value.

			Dim dbl = DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, unformatted, providerColumn, True, unformatted, "G")
			' decimal and number take two size arguments in their column format; money and its
			' aliases take none.
			Dim dec = DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", providerColumn, True, unformatted, "G")
			Dim money = DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, unformatted, providerColumn, True, unformatted, "G")

			DataTypes.AddDataType("number", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", providerColumn, True, unformatted, "G")
			DataTypes.AddDataType("float", dbl)
			DataTypes.AddDataType("real", dbl)
			DataTypes.AddDataType("single", dbl)

			DataTypes.AddDataType("numeric", dec)

			DataTypes.AddDataType("smallmoney", money)
			DataTypes.AddDataType("currency", money)

			DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", providerColumn, True, "'{0}'", "hh':'mm':'ss'.'fff")
			DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd")
			DataTypes.AddDataType("smalldate", DbExcelType.Date, DbTypeEx.Date, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd")
			DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
			DataTypes.AddDataType("smalldatetime", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
			DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, unformatted, providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")

			DataTypes.AddDataType("datetime2", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}({2})", providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
			DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", providerColumn, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")

			DataTypes.AddDataType("sql_variant", DbExcelType.String, DbTypeEx.String, unformatted, providerColumn, True, "'{0}'", Nothing)
			DataTypes.AddDataType("rowversion", DbExcelType.String, DbTypeEx.String, unformatted, providerColumn, True, "'{0}'", Nothing)
			DataTypes.AddDataType("hierarchyid", DbExcelType.String, DbTypeEx.String, unformatted, providerColumn, True, "'{0}'", Nothing)

			Dim guid = Me.DataTypes.AddDataType("guid", DbExcelType.Guid, DbTypeEx.Guid, unformatted, providerColumn, True, "'{0}'", Nothing)
			Me.DataTypes.AddDataType("uniqueidentifier", guid)

			' OLE DB Types
			' adLongVarBinary Long binary value.
			' adVarBinary Variable-length binary value.

			Dim blob = Me.DataTypes.AddDataType("blob", DbExcelType.Image, DbTypeEx.Image, unformatted, providerColumn, False, "X'{0}'", Nothing)

			' Fixed length binary data
			Dim bin = Me.DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", providerColumn, False, "X'{0}'", Nothing)
			Dim varbin = Me.DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", providerColumn, False, "X'{0}'", Nothing)

			Me.DataTypes.AddDataType("image", blob)
			Me.DataTypes.AddDataType("raw", blob)
			Me.DataTypes.AddDataType("oleobject", blob) 'OLE Objects Can store pictures, sounds, or other OLE objects.
			Me.DataTypes.AddDataType("general", blob) ' CLIPPER GENERAL DATA TYPE

			' HEX returns the bytes as upper-case hex text under the same column alias. Only the
			' three binary definitions get a conversion, and none here gets a SafeDataType.
			Dim exp As String = "HEX(""{0}"") AS ""{0}"""
			If isExcel Then blob.ExcelDataType = blob.Clone(exp)
			If isExcel Then bin.ExcelDataType = bin.Clone(exp)
			If isExcel Then varbin.ExcelDataType = varbin.Clone(exp)

			' Maps to Object for columns declared with no fixed type.
			DataTypes.AddDataType("any", DbExcelType.Object, DbTypeEx.Object, unformatted, providerColumn, True, unformatted, Nothing)

			Me.RegisterVariantDataType()

		End Sub

		''' <summary>
		''' Same rule as DbServerSnowflake, but without its NUMBER precision exception: any provider
		''' that is not a .NET class gets ExcelDataType or SafeDataType whenever one is set, and
		''' .NET provider classes always get the native type.
		''' </summary>
		Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties, dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties

			If provider.ProviderClassType = DbProviderClassType.Net Then
				Return p
			End If

			Dim pExcel As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
			If IsNothing(pExcel) Then
				Return p
			End If

			Return pExcel

		End Function

	End Class

End Namespace
