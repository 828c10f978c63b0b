' Describes the NuoDB dialect: the constructor sets capabilities, double-quote identifier quoting,
' LIMIT/OFFSET paging, catalog queries and parameter layout, then RegisterDataTypes builds the
' type catalog. The catalog maps each NuoDB type name to a .NET type, a DbExcelType, a declaration
' template and a literal format. Sized time and timestamp names are registered against a few
' shared properties objects chosen by fractional precision. Precisions beyond seven digits are
' registered as strings read through a CAST, and binary types carry no read or literal templates.
Imports System.Data.Common

Namespace DbCore
    Friend Class DbServerNuoDB
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.NuoDB)

            Name = "NuoDB"

            DefaultProvider = Nothing

            ' Host and port are joined as host:port, unlike the ";Port=" key used for MySQL.
            PortDelimiter = ":"

            IsServerSupported = True
            IsServerRequired = False

            IsServerNameCaseSensitive = False

            IsDatabaseSupported = True
            ' Databases are not discovered automatically, although a SHOW DATABASES query is still
            ' configured below.
            IsDatabaseDiscoverable = False

            IsFileNameSupported = False

            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False

            IsUserNameSupported = True
            IsPasswordSupported = True
            ' A password must be supplied, unlike MySQL where it is optional.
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
            ' Neither object names nor column names are folded to a case, so identifiers keep the
            ' case given.
            IsDatabaseObjectInLowercase = False

            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False

            ' Names are wrapped in double quotes, since each doubled quote in the VB literal
            ' produces one, so Orders becomes "Orders".
            ObjectNameFormat = """{0}"""
            ColumnNameFormat = """{0}"""

            ParameterNameFormat = ""
            ' SQL text uses :name parameters matched by OracleParameterPattern and
            ' OracleParameterRegex, while commands name their parameters with an @P prefix
            ' followed by the {0} value.
            CodeParameterFormat = ":{0}"
            CommandParameterNameFormat = "@P{0}"

            SqlParameterPattern = OracleParameterPattern
            SqlParameterRegex = OracleParameterRegex

            ExecuteProcedureFormat = AnsiCallFormat

            SelectFormat = "SELECT {0}FROM{1}{2}{3}"
            ' Paging uses LIMIT and OFFSET, with {4} the row count and {5} the rows to skip.
            ' Returning 10 rows after skipping 20 ends in LIMIT 10 OFFSET 20.
            SelectTopFormat = "SELECT {0}FROM{1}{2}{3} LIMIT {4}"
            SelectTopSkipFormat = "SELECT {0}FROM{1}{2}{3} LIMIT {4} OFFSET {5}"

            ' Same shape as MySQL: {0} is the table, {1} the column and {2} the row cap.
            SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

            ' The identity is read as the highest value of column {2} in table {1} of schema {0}.
            ' For example, this gives SELECT MAX("ID") AS LAST_ID FROM "APP"."ORDERS", which reads
            ' the table's current maximum.
            SelectIdentity = "SELECT MAX(""{2}"") AS LAST_ID FROM ""{0}"".""{1}"""

            ' DATABASE() is selected from DUAL so the statement has a FROM clause.
            GetDatabaseName = "SELECT DATABASE() AS NAME FROM DUAL"

            GetDatabases = "SHOW DATABASES;"

            ' Parameters come from SYSTEM.PROCEDURECOLUMNS. The fragment below aliases its values
            ' to that table's column names (SCHEMA, PROCEDURENAME, ORDINAL, NAME, DATATYPENAME,
            ' LENGTH, PRECISION, SCALE), so synthesized rows line up with catalog rows; 0 + NULL
            ' keeps the last three numeric.
            InformationSchemaObjectParameters = "SYSTEM.PROCEDURECOLUMNS"
            InformationSchemaObjectParameterFormatString =
                " '{0}' AS SCHEMA, '{1}' AS PROCEDURENAME, {2} AS ORDINAL, 'IN' AS PARAMETER_MODE, " +
                "'{3}' AS NAME, '{4}' AS DATATYPENAME, " +
                "0 + NULL AS LENGTH, 0 + NULL AS PRECISION, 0 + NULL AS SCALE"

            DataTypeNameInt64 = "bigint"
            ' The generic double type is spelled plain double here, unlike MySQL's double
            ' precision.
            DataTypeNameDouble = "double"
            DataTypeNameDecimal = "decimal"

            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Creates a new catalog and registers names by group. Sized time and timestamp names are
        ''' then pointed at shared properties for three-digit, seven-digit or string precision, and
        ''' RegisterVariantDataType runs once all names exist.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            'https://doc.nuodb.com/Latest/Content/Data-Types.htm

            MyBase.CreateDataTypes()

            ' Type names are kept lowercase, matching every name registered below.
            DataTypes.IsDataTypeInLowercase = True

            '
            'Boolean data type
            '
            DataTypes.AddDataType("boolean",
                                  DbExcelType.Boolean,
                                  DbTypeEx.Boolean,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "{0}",
                                  Nothing)

            '
            'Int - Integer Numbers
            '
            DataTypes.AddDataType("integer",
                                                  DbExcelType.Integer,
                                                  DbTypeEx.Int32,
                                                  "{0}",
                                                  """{0}""",
                                                  True,
                                                  "{0}",
                                                  "G")
            '
            DataTypes.AddDataType("smallint",
                                                      DbExcelType.Integer,
                                                      DbTypeEx.Int16,
                                                      "{0}",
                                                      """{0}""",
                                                      True,
                                                      "{0}",
                                                      "G")
            '
            DataTypes.AddDataType("bigint",
                                                          DbExcelType.Integer,
                                                          DbTypeEx.Int64,
                                                          "{0}",
                                                          """{0}""",
                                                          True,
                                                          "{0}",
                                                          "G")
            '
            'Fract - Real Numbers
            '
            DataTypes.AddDataType("double",
                                                          DbExcelType.Double,
                                                          DbTypeEx.Double,
                                                          "{0}",
                                                          """{0}""",
                                                          True,
                                                          "{0}",
                                                          "G")
            '
            '"Alias of double precision"
            DataTypes.AddDataType("float",
                                                          DbExcelType.Double,
                                                          DbTypeEx.Double,
                                                          "{0}",
                                                          """{0}""",
                                                          True,
                                                          "{0}",
                                                          "G")
            '
            DataTypes.AddDataType("decimal",
                                  DbExcelType.Double,
                                  DbTypeEx.Decimal,
                                  "{0}({2},{3})",
                                  """{0}""",
                                  True,
                                  "{0}",
                                  "G")
            '
            'numeric = same implementation as decimal
            DataTypes.AddDataType("numeric",
                                                          DbExcelType.Double,
                                                          DbTypeEx.Decimal,
                                                          "{0}({2},{3})",
                                                          """{0}""",
                                                          True,
                                                          "{0}",
                                                          "G")
            '
            'like as decimal
            DataTypes.AddDataType("number",
                                  DbExcelType.Double,
                                  DbTypeEx.Decimal,
                                  "{0}({2},{3})",
                                  """{0}""",
                                  True,
                                  "{0}",
                                  "G")
            '
            'Wide Characters
            '
            '  TEXT:  A String (Unicode UTF-16) of variable length
            '
            '  CHAR:  A fixed length String of Unicode UTF-16 characters
            '         CHARACTER or CHARACTER(n) is 1 character or n characters, respectively.
            '         CHAR and CHARACTER are synonyms.
            '
            '  CHARACTER VARYING(n) or VARCHAR(n) is a Unicode string (UTF-16) of up to n characters long
            '
            'STRING can be used as a synonym for TEXT.
            '
            DataTypes.AddDataType("string",
                                  DbExcelType.String,
                                  DbTypeEx.String,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  Nothing)
            '
            DataTypes.AddDataType("varchar",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}({1})",
                """{0}""",
                True,
                "'{0}'",
                Nothing)
            '
            DataTypes.AddDataType("nvarchar",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}({1})",
                """{0}""",
                True,
                "'{0}'",
                Nothing)
            '
            DataTypes.AddDataType("char",
                                  DbExcelType.String,
                                  DbTypeEx.StringFixedLength,
                                  "{0}({1})",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  Nothing)
            '
            DataTypes.AddDataType("nchar",
                                      DbExcelType.String,
                                      DbTypeEx.StringFixedLength,
                                      "{0}({1})",
                                      """{0}""",
                                      True,
                                      "'{0}'",
                                      Nothing)

            '
            DataTypes.AddDataType("text",
                                  DbExcelType.String,
                                  DbTypeEx.String,
                                  "{0}",
                                  """{0}""",
                                  False,
                                  "'{0}'",
                                  Nothing)
            '
            DataTypes.AddDataType("clob",
                                      DbExcelType.String,
                                      DbTypeEx.String,
                                      "{0}",
                                      """{0}""",
                                      False,
                                      "'{0}'",
                                      Nothing)


            '
            'time
            '
            Const stringValFormat As String = "CAST(""{0}"" AS STRING) AS ""{0}"""

            ' Plain time takes its precision through the {3} slot. The colons are quoted as
            ' literals, which .NET TimeSpan custom format strings require for literal characters.
            DataTypes.AddDataType("time",
                                  DbExcelType.Time,
                                  DbTypeEx.Time,
                                  "{0}({3})",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  "hh':'mm':'ss")
            ' time(0) carries its precision in the name and formats whole seconds only.
            DataTypes.AddDataType("time(0)",
                                  DbExcelType.Time,
                                  DbTypeEx.Time,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  "hh':'mm':'ss")
            ' This three-digit entry serves time(1) through time(3), so a time(2) value is
            ' formatted as hh:mm:ss.fff.
            Dim milliFracType As DbDataTypeProperties =
                DataTypes.AddDataType("time(3)",
                                      DbExcelType.Time,
                                      DbTypeEx.Time,
                                      "{0}",
                                      """{0}""",
                                      True,
                                      "'{0}'",
                                      "hh':'mm':'ss'.'fff")

            ' Seven fraction digits is the resolution of a .NET tick (100 ns), so time(4) through
            ' time(7) all use this format.
            Dim microFracType As DbDataTypeProperties =
                DataTypes.AddDataType("time(7)",
                                      DbExcelType.Time,
                                      DbTypeEx.Time,
                                      "{0}",
                                      """{0}""",
                                      True,
                                      "'{0}'",
                                      "hh':'mm':'ss'.'fffffff")

            ' Beyond seven digits a .NET time value would drop digits, so time(8) and time(9) map
            ' to String. They are read through stringValFormat, a CAST to STRING under the
            ' column's own name.
            Dim unsafeExcelFracType As DbDataTypeProperties =
                DataTypes.AddDataType("time(9)",
                                      DbExcelType.String,
                                      DbTypeEx.String,
                                      "{0}",
                                      stringValFormat,
                                      True,
                                      "'{0}'",
                                       Nothing)

            ' Each alias routes a precision to the nearest entry that holds it without dropping
            ' digits: 1 and 2 go to three digits, and 4 to 6 go to seven.
            DataTypes.AddDataType("time(1)", milliFracType)
            DataTypes.AddDataType("time(2)", milliFracType)

            DataTypes.AddDataType("time(4)", microFracType)
            DataTypes.AddDataType("time(5)", microFracType)
            DataTypes.AddDataType("time(6)", microFracType)

            ' time(8) shares the string entry, as eight digits also exceed tick resolution.
            DataTypes.AddDataType("time(8)", unsafeExcelFracType)
            DataTypes.AddDataType("time(9)", unsafeExcelFracType)

            '
            'date
            DataTypes.AddDataType("date",
                                  DbExcelType.Date,
                                  DbTypeEx.Date,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  "yyyy-MM-dd")
            '
            'timestamp
            '
            DataTypes.AddDataType("timestamp",
                                  DbExcelType.DateTime,
                                  DbTypeEx.DateTime,
                                  "{0}({3})",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  "yyyy-MM-dd HH:mm:ss")
            ' timestamp(0) keeps the precision in the name; the sized names up to 9 are mapped
            ' below the same way as time.
            DataTypes.AddDataType("timestamp(0)",
                                  DbExcelType.DateTime,
                                  DbTypeEx.DateTime,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  "yyyy-MM-dd HH:mm:ss")

            ' This millisecond entry serves timestamp(1) through timestamp(3), written with .fff.
            Dim milliTm As DbDataTypeProperties =
                DataTypes.AddDataType("timestamp(3)",
                                      DbExcelType.DateTime,
                                      DbTypeEx.DateTime,
                                      "{0}",
                                      """{0}""",
                                      True,
                                      "'{0}'",
                                      "yyyy-MM-dd HH:mm:ss.fff")

            ' timestamp(4) through timestamp(7) share this seven-digit format, matching .NET tick
            ' resolution.
            Dim microTm As DbDataTypeProperties =
                DataTypes.AddDataType("timestamp(7)",
                                      DbExcelType.DateTime,
                                      DbTypeEx.DateTime,
                                      "{0}",
                                      """{0}""",
                                      True,
                                      "'{0}'",
                                      "yyyy-MM-dd HH:mm:ss.fffffff")

            ' timestamp(8) and timestamp(9) come back as text through the STRING cast, with
            ' DbTypeEx.String instead of DateTime.
            Dim unsafeExcelTm As DbDataTypeProperties =
                DataTypes.AddDataType("timestamp(9)",
                                      DbExcelType.String,
                                      DbTypeEx.String,
                                      "{0}",
                                      stringValFormat,
                                      True,
                                      "'{0}'",
                                      Nothing)

            ' As with time, precisions 1 and 2 use the three-digit entry and 4 to 6 use the
            ' seven-digit one, so a timestamp(5) value gets seven fraction digits.
            DataTypes.AddDataType("timestamp(1)", milliTm)
            DataTypes.AddDataType("timestamp(2)", milliTm)

            DataTypes.AddDataType("timestamp(4)", microTm)
            DataTypes.AddDataType("timestamp(5)", microTm)
            DataTypes.AddDataType("timestamp(6)", microTm)
            DataTypes.AddDataType("timestamp(7)", microTm)

            DataTypes.AddDataType("timestamp(8)", unsafeExcelTm)
            DataTypes.AddDataType("timestamp(9)", unsafeExcelTm)

            '
            'Enum
            '
            DataTypes.AddDataType("enum",
                                  DbExcelType.String,
                                  DbTypeEx.String,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  Nothing)

            ' The literal name <null> maps to Object for both DbExcelType and DbTypeEx, giving
            ' that type name a catalog entry.
            DataTypes.AddDataType("<null>",
                                  DbExcelType.Object,
                                  DbTypeEx.Object,
                                  "{0}",
                                  """{0}""",
                                  True,
                                  "'{0}'",
                                  Nothing)

            '
            'Binary types
            '
            DataTypes.AddDataType("blob",
                DbExcelType.NotSupported,
                DbTypeEx.Binary,
                "{0}",
                Nothing,
                False,
                Nothing,
                Nothing)

            ' Binary types have DbExcelType.NotSupported and pass Nothing for both the column-read
            ' and literal templates, unlike the MySQL hex handling.
            DataTypes.AddDataType("binary",
                DbExcelType.NotSupported,
                DbTypeEx.Binary,
                "{0}({1})",
                Nothing,
                False,
                Nothing,
                Nothing)

            ' "binary varying" is registered as its own name alongside varbinary, and both take a
            ' length through {1}.
            DataTypes.AddDataType("binary varying",
                DbExcelType.NotSupported,
                DbTypeEx.Binary,
                "{0}({1})",
                Nothing,
                False,
                Nothing,
                Nothing)

            DataTypes.AddDataType("varbinary",
                DbExcelType.NotSupported,
                DbTypeEx.Binary,
                "{0}({1})",
                Nothing,
                False,
                Nothing,
                Nothing)

            ' Runs after every name is registered, as in the MySQL catalog.
            RegisterVariantDataType()
        End Sub


    End Class
End Namespace
