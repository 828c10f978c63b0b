' Describes the MySQL dialect to the shared DbServer machinery. The constructor sets connection
' capabilities, backtick quoting, paging, identity and catalog queries, then calls
' RegisterDataTypes to build the type catalog. RegisterDataTypes adds each MySQL type name with
' its .NET and DbExcelType mapping, its column-read expression and its literal template, and keeps
' the binary and UUID entries in fields. GetSpecificDataTypes later takes the catalog entry found
' for a column and may swap it. It can return a UUID entry chosen by the column default, or a cast
' variant that reads the value as text. The choice depends on the provider class and the
' IsExcelPlatform flag.
Imports System.Data.Common
Imports Galtario.Data.DbCore.DbServer
Imports Galtario.Data.DbCore.DbDataTypeUtility

Namespace DbCore
    Friend Class DbServerMySQL
        Inherits DbServer

        ''' <summary>
        ''' Kept after registration so that GetSpecificDataTypes can recognise binary and varbinary
        ''' columns by reference identity rather than by name.
        ''' </summary>
        Private fbin As DbDataTypeProperties
        Private vbin As DbDataTypeProperties

        ''' <summary>
        ''' The three UUID entries differ only in the flag passed to UUID_TO_BIN and BIN_TO_UUID:
        ''' none, 0 or 1. GetSpecificDataTypes returns one of them for 16-byte binary columns whose
        ''' default generates a UUID.
        ''' </summary>
        Private uuid As DbDataTypeProperties
        Private uuid0 As DbDataTypeProperties
        Private uuid1 As DbDataTypeProperties

        ''' <summary>
        ''' This is Shared, so setting it turns UUID detection on for every MySQL server object in
        ''' the process. It applies regardless of provider class or the IsExcelPlatform flag.
        ''' </summary>
        Friend Shared UseUUID As Boolean

        Friend Sub New()
            MyBase.New(DbServerType.MySQL)

            Name = "MySQL"

            DefaultProvider = Nothing

            ' The port is appended with ";Port=" as its own key, unlike the host:port form set for
            ' NuoDB.
            PortDelimiter = ";Port="

            IsServerSupported = True
            IsServerRequired = False

            IsServerNameCaseSensitive = False

            IsDatabaseSupported = True
            IsDatabaseDiscoverable = True

            IsFileNameSupported = False

            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False

            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = False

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
            ' Only the object flag is set, so object names are treated as lowercase while column
            ' names keep their case.
            IsDatabaseObjectInLowercase = True

            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False

            ' Identifiers are wrapped in backticks; for a table Orders, ObjectNameFormat yields
            ' `Orders`.
            DelimitedChar = "`"c
            ObjectNameFormat = "`{0}`"
            ColumnNameFormat = "`{0}`"

            ParameterNameFormat = ""
            ' Parameters appear in SQL text as :name and are matched with OracleParameterPattern
            ' and OracleParameterRegex, so colon-prefixed names are what the parser looks for.
            CodeParameterFormat = ":{0}"

            SqlParameterPattern = OracleParameterPattern
            SqlParameterRegex = OracleParameterRegex

            ' {0} is the function and {1} its argument list; a function f called with 1,2 becomes
            ' SELECT f(1,2).
            SelectFunctionFormat = "SELECT {0}({1})"

            ExecuteProcedureFormat = AnsiCallFormat
            ' Registering the FUNCTION entry makes stored functions run through SELECT, while
            ' procedures keep the ANSI call format set just above.
            ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)

            SelectTopFormat = AnsiSelectTopFormat
            ' MySQL takes the offset first in LIMIT, so {5} (rows to skip) precedes {4} (rows to
            ' return). Returning 10 rows after skipping 20 gives LIMIT 20,10.
            SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} LIMIT {5},{4}"

            ' {0} is the table, {1} the column and {2} the row cap. For column city in table t
            ' with a cap of 100, this reads SELECT DISTINCT city FROM t ORDER BY city LIMIT 100.
            SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

            ' LAST_INSERT_ID returns the last auto-increment value generated on the current
            ' connection, so it has to run on the same connection as the insert.
            SelectIdentity = "SELECT LAST_INSERT_ID() AS LAST_ID"

            GetDatabaseName = "SELECT DATABASE() AS NAME"

            GetDatabases = "SHOW DATABASES"

            InformationSchemaObjectParameters = Nothing

            ' Each formatted fragment yields one row shaped like an information_schema parameter
            ' row: {0} schema, {1} routine name, {2} position, {3} parameter name and {4} data
            ' type, with the mode fixed at IN. The 0 + NULL expressions give NULL while keeping
            ' the length, precision and scale columns numeric.
            InformationSchemaObjectParameterFormatString =
                " '{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, " +
                "'{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE, " +
                "0 + NULL AS CHARACTER_MAXIMUM_LENGTH, 0 + NULL AS NUMERIC_PRECISION, 0 + NULL AS NUMERIC_SCALE"

            DataTypeNameInt64 = "bigint"
            ' In this dialect the generic double type is spelled double precision, whereas NuoDB
            ' uses plain double.
            DataTypeNameDouble = "double precision"
            DataTypeNameDecimal = "decimal"

            _ParamListParser = AddressOf DbMySQL.ParamListParser

            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Builds a fresh catalog and registers names in groups. Entries that need a different read
        ''' path get a clone built from a CAST, HEX or unsigned expression. The clone is attached as
        ''' ExcelDataType, only when IsExcelPlatform is set, or as SafeDataType, which is always
        ''' attached. Sized variants such as time(1) reuse the properties of a registered precision.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            ' CreateDataTypes comes first because every AddDataType call below writes into the
            ' DataTypes collection.
            MyBase.CreateDataTypes()

            DataTypes.IsDataTypeInLowercase = True

            ' Read once; the flag decides whether Excel variants are attached and which UUID read
            ' and literal templates are used.
            Dim isExcel As Boolean = DbDataTypes.IsExcelPlatform
            ' Both casts alias the result to the original column name, so result columns stay
            ' addressable by name. The char cast turns the value into text, and the unsigned cast
            ' turns a bit field into a number.
            Const excelCast As String = "CAST(`{0}` AS char) AS `{0}`"
            Const excelCastUInt As String = "CAST(`{0}` AS unsigned) AS `{0}`"
            '
            'Wide Characters
            '
            DataTypes.AddDataType("varchar",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}({1})",
                "`{0}`",
                True,
                "'{0}'",
                Nothing)
            ' char maps to StringFixedLength while varchar maps to String; both take a length
            ' through the {1} slot of the declaration template.
            DataTypes.AddDataType("char",
                DbExcelType.String,
                DbTypeEx.StringFixedLength,
                "{0}({1})",
                "`{0}`",
                True,
                "'{0}'",
                Nothing)

            ' The text types declare with a bare {0}, with no length, and pass False as the sixth
            ' argument, unlike varchar and char.
            DataTypes.AddDataType("text",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                "`{0}`",
                False,
                "'{0}'",
                Nothing)
            DataTypes.AddDataType("tinytext",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                "`{0}`",
                False,
                "'{0}'",
                Nothing)
            DataTypes.AddDataType("mediumtext",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                "`{0}`",
                False,
                "'{0}'",
                Nothing)
            DataTypes.AddDataType("longtext",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                "`{0}`",
                False,
                "'{0}'",
                Nothing)

            '
            'Int - Integer Numbers
            '
            DataTypes.AddDataType("integer",
                DbExcelType.Integer,
                DbTypeEx.Int32,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")

            DataTypes.AddDataType("int",
                DbExcelType.Integer,
                DbTypeEx.Int32,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")

            DataTypes.AddDataType("tinyint",
                DbExcelType.Integer,
                DbTypeEx.Byte,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")
            DataTypes.AddDataType("smallint",
                DbExcelType.Integer,
                DbTypeEx.Int16,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")
            ' mediumint is mapped to Int64, the same as bigint.
            DataTypes.AddDataType("mediumint",
                DbExcelType.Integer,
                DbTypeEx.Int64,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")
            DataTypes.AddDataType("bigint",
                DbExcelType.Integer,
                DbTypeEx.Int64,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")
            ' year maps to Int16 and declares its width through the {2} slot, so it renders as
            ' year(4) when that slot holds 4.
            DataTypes.AddDataType("year",
                DbExcelType.Integer,
                DbTypeEx.Int16,
                "{0}({2})",
                "`{0}`",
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
                "`{0}`",
                True,
                "{0}",
                "G")
            DataTypes.AddDataType("float",
                DbExcelType.Double,
                DbTypeEx.Double,
                "{0}",
                "`{0}`",
                True,
                "{0}",
                "G")
            ' The local reference lets a char-reading variant be attached. GetSpecificDataTypes
            ' chooses that variant only when the precision exceeds 15.
            Dim decType As DbDataTypeProperties = DataTypes.AddDataType("decimal",
                DbExcelType.Double,
                DbTypeEx.Decimal,
                "{0}({2},{3})",
                "`{0}`",
                True,
                "{0}",
                "G")
            If isExcel Then decType.ExcelDataType = decType.Clone(excelCast)

            '
            'Boolean data type
            '
            Dim bit64Type As DbDataTypeProperties = _
                DataTypes.AddDataType("bit",
                                      DbExcelType.Integer,
                                      DbTypeEx.UInt64,
                    "{0}({2})",
                    "`{0}`",
                    True,
                    "{0}",
                    Nothing)
            ' bit(1) is registered as its own name mapped to Boolean, so a single-bit column reads
            ' as true/false. Wider bit fields use the UInt64 bit entry registered just above.
            DataTypes.AddDataType("bit(1)",
                                  DbExcelType.Boolean,
                                  DbTypeEx.Boolean,
                                  "{0}",
                                  "`{0}`",
                                  True,
                                  "{0}",
                                  Nothing)
            ' Wide bit fields get an unsigned-cast variant, which GetSpecificDataTypes picks for
            ' any precision other than 1, such as bit(8).
            If (DbDataTypes.IsExcelPlatform) Then bit64Type.ExcelDataType = bit64Type.Clone(excelCastUInt)

            '
            'Date/Time values
            '
            DataTypes.AddDataType("date",
                DbExcelType.Date,
                DbTypeEx.Date,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd")

            '
            'TIME
            '
            'The declaration without an explicit fsp value is permitted but for storage requirements and precision of TIME,
            'DATETIME,and TIMESTAMP values, it is assumed that the fractional seconds precision is 0 if omitted.

            DataTypes.AddDataType("time",
                DbExcelType.Time,
                DbTypeEx.Time,
                "{0}({2})",
                "`{0}`",
                True,
                "'{0}'",
                "HHH:mm:ss")
            ' time(0) declares with a bare {0}, so the precision is carried in the registered name
            ' itself.
            DataTypes.AddDataType("time(0)",
                DbExcelType.Time,
                DbTypeEx.Time,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "HHH:mm:ss")

            Dim deyFracType As DbDataTypeProperties = DataTypes.AddDataType("time(3)",
                DbExcelType.Time,
                DbTypeEx.Time,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "HHH:mm:ss.fff")

            Dim nanoFracType As DbDataTypeProperties = DataTypes.AddDataType("time(6)",
                DbExcelType.Time,
                DbTypeEx.Time,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "HHH:mm:ss.ffffff")

            ' Unlike datetime, these char-cast variants are attached as SafeDataType regardless of
            ' IsExcelPlatform. GetSpecificDataTypes falls back to SafeDataType when ExcelDataType
            ' is absent, so non-.NET providers read these times as text.
            deyFracType.SafeDataType = deyFracType.Clone(excelCast)
            nanoFracType.SafeDataType = nanoFracType.Clone(excelCast)

            ' time(1) and time(2) reuse the time(3) properties, so their values format with three
            ' fraction digits. time(4) and time(5) likewise reuse time(6), with six digits.
            DataTypes.AddDataType("time(1)", deyFracType)
            DataTypes.AddDataType("time(2)", deyFracType)

            DataTypes.AddDataType("time(4)", nanoFracType)
            DataTypes.AddDataType("time(5)", nanoFracType)

            '
            'DATE TIME
            '
            Dim milliFracType As DbDataTypeProperties
            ' Plain datetime declares its precision through {2}, while the sized names below carry
            ' it in the name.
            DataTypes.AddDataType("datetime",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}({2})",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss")
            DataTypes.AddDataType("datetime(0)",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss")
            milliFracType = DataTypes.AddDataType("datetime(3)",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss.fff")

            Dim microFracType As DbDataTypeProperties =
                DataTypes.AddDataType("datetime(6)",
                                      DbExcelType.DateTime,
                                      DbTypeEx.DateTime,
                                      "{0}",
                                      "`{0}`",
                                      True,
                                      "'{0}'",
                                      "yyyy-MM-dd HH:mm:ss.ffffff")
            ' Here the char cast is attached only when IsExcelPlatform is set, and only as
            ' ExcelDataType.
            If isExcel Then milliFracType.ExcelDataType = milliFracType.Clone(excelCast)
            If isExcel Then microFracType.ExcelDataType = microFracType.Clone(excelCast)

            ' datetime(1) and datetime(2) take the three-digit properties, and datetime(4) and
            ' datetime(5) take the six-digit ones. A datetime(5) value is therefore written with
            ' .ffffff.
            DataTypes.AddDataType("datetime(1)", milliFracType)
            DataTypes.AddDataType("datetime(2)", milliFracType)

            DataTypes.AddDataType("datetime(4)", microFracType)
            DataTypes.AddDataType("datetime(5)", microFracType)


            '
            'TIMESTAMP
            '
            DataTypes.AddDataType("timestamp",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}({2})",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss")
            DataTypes.AddDataType("timestamp(0)",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss")

            ' milliFracType and microFracType are reassigned here, so the aliases below point at
            ' the timestamp entries, not the datetime ones.
            milliFracType = DataTypes.AddDataType("timestamp(3)",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss.fff")

            microFracType = DataTypes.AddDataType("timestamp(6)",
                DbExcelType.DateTime,
                DbTypeEx.DateTime,
                "{0}",
                "`{0}`",
                True,
                "'{0}'",
                "yyyy-MM-dd HH:mm:ss.ffffff")

            ' As with time, the timestamp cast variants become SafeDataType unconditionally, not
            ' only under IsExcelPlatform.
            milliFracType.SafeDataType = milliFracType.Clone(excelCast)
            microFracType.SafeDataType = microFracType.Clone(excelCast)

            DataTypes.AddDataType("timestamp(1)", milliFracType)
            DataTypes.AddDataType("timestamp(2)", milliFracType)

            DataTypes.AddDataType("timestamp(4)", microFracType)
            DataTypes.AddDataType("timestamp(5)", microFracType)

            '
            'Enum & Set
            '
            DataTypes.AddDataType("enum",
                                  DbExcelType.String,
                                  DbTypeEx.String,
                                  "{0}",
                                  "`{0}`",
                                  True,
                                  "'{0}'",
                                  Nothing)
            DataTypes.AddDataType("set",
                                  DbExcelType.String,
                                  DbTypeEx.String,
                                  "{0}",
                                  "`{0}`",
                                  True,
                                  "'{0}'",
                                  Nothing)

            '
            'JSON
            '
            Dim jsonType As DbDataTypeProperties =
                DataTypes.AddDataType("json",
                                      DbExcelType.String,
                                      DbTypeEx.String,
                                      "{0}",
                                      "`{0}`",
                                      True,
                                      "'{0}'",
                                      Nothing)
            ' json gets a char-cast SafeDataType, so non-.NET providers read JSON documents as
            ' plain text.
            jsonType.SafeDataType = jsonType.Clone(excelCast)

            '
            'Geometry Value
            '
            Const valFormat As String = "ST_AsText(`{0}`) AS `{0}`"
            ' Every geometry type reads through ST_AsText and writes through the matching
            ' ST_*FromText function, so values travel as well-known text both ways. A point
            ' literal becomes ST_PointFromText('POINT(1 2)').
            DataTypes.AddDataType("point",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_PointFromText('{0}')",
                Nothing)
            DataTypes.AddDataType("linestring",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_LineStringFromText('{0}')",
                Nothing)
            DataTypes.AddDataType("polygon",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_PolygonFromText('{0}')",
                Nothing)

            DataTypes.AddDataType("multipoint",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_MultiPointFromText('{0}')",
                Nothing)
            DataTypes.AddDataType("multilinestring",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_MultiLineStringFromText('{0}')",
                Nothing)
            DataTypes.AddDataType("multipolygon",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_MultiPolygonFromText('{0}')",
                Nothing)

            DataTypes.AddDataType("geometry",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_GeometryFromText('{0}')",
                Nothing)
            DataTypes.AddDataType("geometrycollection",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_GeometryCollectionFromText('{0}')",
                Nothing)
            ' geomcollection is the alternate spelling and shares the geometrycollection literal
            ' function.
            DataTypes.AddDataType("geomcollection",
                DbExcelType.String,
                DbTypeEx.String,
                "{0}",
                valFormat,
                False,
                "ST_GeometryCollectionFromText('{0}')",
                Nothing)

            '
            'UUID – binary 16
            '
            Dim valFormatAsBin As String =
                If(isExcel, "BIN_TO_UUID(`{0}`) AS `{0}`", "`{0}`")
            ' When IsExcelPlatform is set, UUID columns are read as text through BIN_TO_UUID and
            ' literals go through UUID_TO_BIN. Otherwise the raw column is read and literals are
            ' hex X'…' strings.
            Dim constFormatAsBin As String =
                If(isExcel, "UUID_TO_BIN('{0}')", "X'{0}'")
            Dim valFormatAsBin0 As String =
                If(isExcel, "BIN_TO_UUID(`{0}`,0) AS `{0}`", "`{0}`")
            Dim constFormatAsBin0 As String =
                If(isExcel, "UUID_TO_BIN('{0}',0)", "X'{0}'")
            ' The 0 and 1 variants pass the same flag to both functions. A value read with
            ' BIN_TO_UUID(…,1) is written back with UUID_TO_BIN(…,1), so the byte order
            ' round-trips.
            Dim valFormatAsBin1 As String =
                If(isExcel, "BIN_TO_UUID(`{0}`,1) AS `{0}`", "`{0}`")
            Dim constFormatAsBin1 As String =
                If(isExcel, "UUID_TO_BIN('{0}',1)", "X'{0}'")

            ' Stored in fields because GetSpecificDataTypes returns these exact objects.
            uuid = DataTypes.AddDataType("uuid",
                                      DbExcelType.Guid,
                                      DbTypeEx.Binary,
                                      "{0}",
                                      valFormatAsBin,
                                      False,
                                      constFormatAsBin,
                                      Nothing)

            uuid0 = DataTypes.AddDataType("uuid0",
                DbExcelType.Guid,
                DbTypeEx.Binary,
                "{0}",
                valFormatAsBin0,
                False,
                constFormatAsBin0,
                Nothing)

            uuid1 = DataTypes.AddDataType(
                "uuid1",
                DbExcelType.Guid,
                DbTypeEx.Binary,
                "{0}",
                valFormatAsBin1,
                False,
                constFormatAsBin1,
                Nothing)

            '
            '-------------------------------------------------
            'BLOB
            '-------------------------------------------------

            Const valBinFormat As String = "HEX(`{0}`) AS `{0}`"

            ' Binary literals are written in hex, such as X'0AFF'. The local reference is kept
            ' only to attach the HEX variant and register the blob aliases.
            Dim bin As DbDataTypeProperties = DataTypes.AddDataType("blob",
                DbExcelType.Image,
                DbTypeEx.Image,
                "{0}",
                "`{0}`",
                False,
                "X'{0}'",
                Nothing)

            ' binary and varbinary are stored in fields for the UUID check in
            ' GetSpecificDataTypes. binary maps to DbExcelType.Binary while varbinary maps to
            ' Image.
            fbin = DataTypes.AddDataType("binary",
                DbExcelType.Binary,
                DbTypeEx.Binary,
                "{0}({1})",
                "`{0}`",
                False,
                "X'{0}'",
                Nothing)

            vbin = DataTypes.AddDataType("varbinary",
                DbExcelType.Image,
                DbTypeEx.Image,
                "{0}({1})",
                "`{0}`",
                False,
                "X'{0}'",
                Nothing)

            '
            'Extra types
            '
            If isExcel Then bin.ExcelDataType = bin.Clone(valBinFormat)
            ' With IsExcelPlatform set, binary columns read as HEX(col) under the column name,
            ' giving a hex string instead of bytes.
            If isExcel Then fbin.ExcelDataType = fbin.Clone(valBinFormat)
            If isExcel Then vbin.ExcelDataType = vbin.Clone(valBinFormat)

            ' tinyblob, mediumblob and longblob take the blob properties. They are registered
            ' after the HEX variant is attached to blob.
            DataTypes.AddDataType("tinyblob", bin)
            DataTypes.AddDataType("mediumblob", bin)
            DataTypes.AddDataType("longblob", bin)
            '
            RegisterVariantDataType()
        End Sub

        ''' <summary>
        ''' Narrows the catalog entry p for one column. On the .NET-provider IsExcelPlatform path,
        ''' or when UseUUID is set, a 16-byte binary or varbinary column whose default calls
        ''' uuid_to_bin(uuid() becomes a UUID entry. Any other column with a .NET provider keeps p.
        ''' For other providers, the cast variant (ExcelDataType, else SafeDataType) replaces p,
        ''' except for decimal up to precision 15 and for bit(1) or unsized bit.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(ByVal provider As DbProvider,
                                                          ByVal isExcel As Boolean,
                                                          ByVal p As DbDataTypeProperties,
                                                          ByVal dataType As String,
                                                          ByVal maxLength As Long?,
                                                          ByVal precision As Integer?,
                                                          ByVal scale As Integer?,
                                                          ByVal columnDefault As String) As DbDataTypeProperties
            '
            'UUID / GUID
            '
            If (provider.ProviderClassType = DbProviderClassType.Net AndAlso DbDataTypes.IsExcelPlatform) OrElse UseUUID Then
                ' Only exactly 16 bytes qualifies: binary(16) matches, while binary(32) or an
                ' unknown length keeps p.
                If maxLength.HasValue AndAlso maxLength.Value = 16 Then
                    ' These are reference checks against the stored fields, so only the registered
                    ' binary and varbinary objects qualify.
                    If Object.ReferenceEquals(p, fbin) OrElse Object.ReferenceEquals(p, vbin) Then
                        ' The default is searched case-insensitively, so UUID_TO_BIN(UUID()) also
                        ' qualifies. A column without a default is never treated as a UUID.
                        If Not String.IsNullOrEmpty(columnDefault) _
                               AndAlso columnDefault.IndexOf("uuid_to_bin(uuid()", StringComparison.OrdinalIgnoreCase) >= 0 Then

                            'N.B. columnDefault = `uuid_to_bin(uuid(), 1)`
                            '
                            If columnDefault.IndexOf("0)", StringComparison.Ordinal) > 0 Then
                                ' A default of uuid_to_bin(uuid(),0) contains "0)" and yields
                                ' uuid0.
                                Return uuid0
                            ElseIf columnDefault.IndexOf("1)", StringComparison.Ordinal) > 0 Then
                                ' uuid_to_bin(uuid(), 1) has no "0)" but ends in "1)", giving
                                ' uuid1.
                                Return uuid1
                            End If

                            ' A default with no flag, such as uuid_to_bin(uuid()), contains
                            ' neither and falls through to the plain uuid entry.
                            Return uuid
                        End If
                    End If
                End If
            End If

            ' .NET providers get the entry unchanged from here on; the cast variants below apply
            ' only to other provider classes.
            If provider.ProviderClassType = DbProviderClassType.Net Then
                Return p
            End If

            ' ExcelDataType wins when both exist. Entries with neither, such as varchar or int,
            ' return p unchanged.
            Dim exDataType As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
            If exDataType Is Nothing Then Return p

            ' dataType is compared exactly against the lowercase registered names, and only
            ' decimal and bit inspect the precision.
            Select Case dataType
                Case "decimal"
                    ' decimal(18,2) has precision 18, which exceeds 15, so it reads as char.
                    ' decimal(10,2) or a missing precision keeps the numeric entry.
                    If precision.HasValue AndAlso precision.Value > 15 Then
                        Return exDataType
                    Else
                        Return p
                    End If
                Case "bit"
                    ' bit(8) reads through the unsigned cast, while bit(1) or a missing precision
                    ' keeps p.
                    If precision.HasValue AndAlso precision.Value <> 1 Then
                        Return exDataType
                    Else
                        Return p
                    End If
                Case Else
                    ' Any other name that has a variant, such as json, time(3) or blob, always
                    ' takes it.
                    Return exDataType
            End Select
        End Function
    End Class
End Namespace
