' Describes SQL Server Compact to the shared DbServer machinery as a file-based engine. It has no
' server, database list, integrated security, user name, stored procedures or schemas, and an
' optional password. It uses T-SQL style brackets, N'' literals and paging templates. The
' constructor sets these properties and then calls RegisterDataTypes, which fills a smaller type
' registry than the SQL Server class and sets no ExcelDataType or SafeDataType substitutes.
Imports Galtario.Data.Schema

Namespace DbCore

    Friend Class DbServerSqlServerCE
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.SqlServerCE)
            Name = "Microsoft SQL Server Compact"
            ' This is the invariant name of the Compact 4.0 ADO.NET provider, not an OLE DB
            ' connection string fragment.
            DefaultProvider = "System.Data.SqlServerCe.4.0"
            IsServerSupported = False
            IsServerRequired = False
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = False
            IsDatabaseDiscoverable = False
            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = False
            ' A password is accepted but not required, and no user name is used.
            IsPasswordSupported = True
            IsPasswordRequired = False
            IsCommandTimeoutSupported = False
            IsFileNameSupported = True
            FileNameFilter = "Microsoft SQL Server Compact Databases (*.sdf)|*.sdf|All files (*.*)|*.*"
            IsSqlDB = True
            IsStoredProcedureSupported = False
            IsTransactionSupported = True
            ' Multiple commands per batch are switched off, and this constructor sets no script
            ' terminators.
            IsMultiCommandsSupported = False
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True
            IsSchemaRequired = False
            IsSchemaSupported = False
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False
            DelimitedChar = "]"c
            ObjectNameFormat = "[{0}]"
            ColumnNameFormat = "[{0}]"
            CodeParameterFormat = "@{0}"
            CommandParameterNameFormat = "@P{0}"
            StringValueFormat = "N'{0}'"
            SqlParameterPattern = SqlServerParameterPattern
            SqlParameterRegex = SqlServerParameterRegex
            ' Uses the same paging placeholders as SQL Server: {4} is the row count and {5} the
            ' rows to skip.
            SelectTopFormat = "SELECT TOP ({4}){0}FROM{1}{2}{3}"
            SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} OFFSET {5} ROWS FETCH NEXT {4} ROWS ONLY"
            SelectFieldValues = "SELECT DISTINCT TOP ({2}) {1} FROM {0} ORDER BY {1}"
            SelectIdentity = "SELECT @@IDENTITY AS LAST_ID"
            SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})"
            InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & vbCrLf
            InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & vbCrLf
            ' The record total is written as a SQL comment line, not as a print command.
            PrintTotalFormat = "-- print Processed {0} total records" & vbCrLf
            ' Returns a fixed label, since this server does not support choosing a database.
            GetDatabaseName = "SELECT 'SqlServerCE' AS NAME"
            ' No INFORMATION_SCHEMA.PARAMETERS view is named. The format string below still builds
            ' rows, but only with schema, routine name, position, parameter name and type.
            InformationSchemaObjectParameters = Nothing
            InformationSchemaObjectParameterFormatString = " N'{0}' AS SPECIFIC_SCHEMA, " &
                "N'{1}' AS SPECIFIC_NAME, " &
                "{2} AS ORDINAL_POSITION, " &
                "N'{3}' AS PARAMETER_NAME, " &
                "N'{4}' AS DATA_TYPE"
            DataTypeNameInt64 = "bigint"
            DataTypeNameDouble = "float"
            ' Only numeric is registered below, so the decimal type name points at it.
            DataTypeNameDecimal = "numeric"
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Registers only the Unicode string types and a subset of SQL Server types, with no
        ''' substitute select expressions. Unlike the SQL Server class, money maps to
        ''' DbTypeEx.Currency and datetime values use dashed yyyy-MM-dd formatting.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            Dim columnFormat As String
            Dim isExcelPlatform As Boolean

            CreateDataTypes()
            DataTypes.IsDataTypeInLowercase = True
            columnFormat = ColumnNameFormat
            isExcelPlatform = DbDataTypes.IsExcelPlatform

            DataTypes.AddDataType("nvarchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("nchar", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'", Nothing)
            DataTypes.AddDataType("ntext", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'", Nothing)

            DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Single, "{0}", "[{0}]", True, "{0}", "G")

            DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
            DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Currency, "{0}", "[{0}]", True, "{0}", "G")

            DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")

            DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", "[{0}]", True, "'{0}'", Nothing)
            ' timestamp and rowversion are marked read-only because their values are assigned by
            ' the engine.
            Dim timestampType = DataTypes.AddDataType("timestamp", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}", Nothing)
            Dim rowVersionType = DataTypes.AddDataType("rowversion", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}", Nothing)
            timestampType.IsReadOnly = True
            rowVersionType.IsReadOnly = True

            DataTypes.AddDataType("image", DbExcelType.Image, DbTypeEx.Image, "{0}", "[{0}]", False, "0x{0}", Nothing)
            DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", "[{0}]", False, "0x{0}", Nothing)
            DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", "[{0}]", False, "0x{0}", Nothing)
            ' Length -1 stands for max, so this entry is declared as varbinary(max).
            DataTypes.AddDataType("varbinary(-1)", DbExcelType.Image, DbTypeEx.Image, "varbinary(max)", "[{0}]", False, "0x{0}", Nothing)

            ' Runs after all named types are in place.
            RegisterVariantDataType()
        End Sub

    End Class

End Namespace
