Imports System.ComponentModel

Namespace DbCore.TypeDescriptors
''' <summary>
''' Collects all known DbTypeDescriptor.
''' </summary>
''' <remarks>
''' <para>
''' This class collects all the DbTypeDescriptor available.
''' </para>
''' <para>
''' DbTypeDescriptor are searched based on the declared type name
''' as received from a database server.
''' The search first takes into account the peculiarities of the types of the specific server,
''' then descriptors whose typeName can apply generically to any server.
''' </para>
''' </remarks>
Partial Friend Class DbTypeDescriptors
    'The DbTypeDescriptor is designed such that the original declared type can be propagated (through the app)
    'by multiple instances of the same canonical descriptor.

    Friend Shared ReadOnly Property Instance As New DbTypeDescriptors

    ''' <summary>
    ''' Resolution order is: exact name in the server's table, exact name in slot 0, base name in
    ''' the server's table, base name in slot 0, then DefaultAsString.
    ''' </summary>
    Friend Function GetTypeDescriptor(typeName As String, maxLength As Long?, precision As Integer?, scale As Integer?, serverType As DbServerType) As DbTypeDescriptor
        ' A missing name yields the Object descriptor, while a present but unknown name yields the
        ' String one.
        If String.IsNullOrEmpty(typeName) Then
            Return DefaultAsObject
        End If

        ' Every table uses ordinal, case-sensitive keys, so lowercasing here is what lets
        ' "VARCHAR" match; every key registered in FillTypeDescriptors must be lowercase or it can
        ' never be found.
        typeName = typeName.ToLowerInvariant()
        ' CInt(serverType) indexes the 11-slot array directly, so the value must be between 0 and
        ' 10.
        Dim serverDescriptors As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(CInt(serverType))
        Dim baseTypeName As String = Nothing
        Dim descriptor As DbTypeDescriptor = Nothing

        ' The exact name is tried first, in the server's table and then in slot 0, so a server
        ' entry overrides a common one with the same name. For example "float" reads as Double on
        ' SqlServer but as Single on MySql, which has no entry of its own.
        If Not serverDescriptors.TryGetValue(typeName, descriptor) AndAlso Not TypeDescriptors(0).TryGetValue(typeName, descriptor) Then
            ' Parenthesized parts are dropped and the base name is tried in the same order:
            ' "varchar(50)" becomes "varchar" and "timestamp(3) with time zone" becomes "timestamp
            ' with time zone". Spaces are kept, so "varchar (50)" becomes "varchar " with a
            ' trailing space and matches nothing.
            baseTypeName = GetBaseTypeName(typeName)
            ' An unchanged base name means there were no parentheses to drop, and the full name
            ' already missed both tables. Only a name ending in ".sys.geography" or
            ' ".sys.geometry" gets a second chance, and it resolves only where the server's table
            ' has that base name.
            If baseTypeName = typeName Then
                If baseTypeName.EndsWith(".sys.geography", StringComparison.OrdinalIgnoreCase) Then
                    baseTypeName = "geography"
                ElseIf baseTypeName.EndsWith(".sys.geometry", StringComparison.OrdinalIgnoreCase) Then
                    baseTypeName = "geometry"
                Else
                    Return DefaultAsString
                End If
            End If
            If Not serverDescriptors.TryGetValue(baseTypeName, descriptor) AndAlso Not TypeDescriptors(0).TryGetValue(baseTypeName, descriptor) Then
                Return DefaultAsString
            End If
        End If

        ' GetSubclass may refine the descriptor from length, precision and scale; Nothing keeps
        ' the one found. It also runs on exact hits, including cached ones.
        Dim subclass As DbTypeDescriptor = descriptor.GetSubclass(maxLength, precision, scale)
        If subclass IsNot Nothing Then
            descriptor = subclass
        End If
        ' Only names resolved through their base name are cached, under the full lowercased name,
        ' so the next call with that name hits the exact lookup. The stored descriptor is the
        ' subclass chosen for this call's length, precision and scale; later calls with the same
        ' name start from it and pass their own values to its GetSubclass. Exact hits and
        ' DefaultAsString fallbacks are never stored.
        If baseTypeName IsNot Nothing Then
            serverDescriptors(typeName) = descriptor
        End If
        Return descriptor
    End Function

    ''' <summary>
    ''' Removes every parenthesized part, one per recursion, left to right. For example "interval
    ''' day(2) to second(6)" becomes "interval day to second(6)" and then "interval day to second".
    ''' A "(" with no ")" after it stops the stripping and the rest of the name is kept as is.
    ''' </summary>
    Private Shared Function GetBaseTypeName(typeName As String) As String
        Dim openIx As Integer = typeName.IndexOf("("c)
        If openIx < 0 Then
            Return typeName
        End If

        Dim closeIx As Integer = typeName.IndexOf(")"c, openIx)
        If closeIx < 0 Then
            Return typeName
        End If

        typeName = typeName.Remove(openIx, closeIx - openIx + 1)
        Return GetBaseTypeName(typeName)
    End Function

    ''' <summary>
    ''' Private, so Instance is the only object. Order matters: the tables and _Standard must exist
    ''' and every descriptor property must be assigned before FillTypeDescriptors reads them, since
    ''' a property read before its assignment is stored as Nothing. FillTypeDescriptors stays the
    ''' last step.
    ''' </summary>
    Private Sub New()
        For ix As Integer = 0 To TypeDescriptors.Length - 1
            TypeDescriptors(ix) = New Dictionary(Of String, DbTypeDescriptor)(StringComparer.Ordinal)
        Next

        ' ReDim with upper bound 50 gives 51 slots; indices with no DbTypeEx value stay Nothing.
        ReDim _Standard(50)
        For Each typeEx As DbTypeEx In System.Enum.GetValues(GetType(DbTypeEx))
            _Standard(CInt(typeEx)) = New DbTypeDescriptor(typeEx)
        Next

        ' These instances are shared, so every name mapped to Byte or Guid is non-orderable, for
        ' example SqlServer "tinyint" and PostgreSql "uuid".
        _Standard(DbTypeEx.Byte).Orderable = False
        _Standard(DbTypeEx.Guid).Orderable = False

        _StandardString = _Standard(DbTypeEx.String)
        _DefaultAsString = _Standard(DbTypeEx.String)
        _DefaultAsObject = _Standard(DbTypeEx.Object)

        _Unsupported = New DbTypeUnsupported
        _DecimalInt64 = New DbTypeDecimalInt64
        _Binary = New DbTypeBinary
        _Binary16 = New DbTypeBinary16
        _Json = New DbTypeJson
        _Xml = New DbTypeXml

        _DateSqlServer = New DbTypeDateSqlServer
        _TimeSqlServer = New DbTypeTimeSqlServer
        _Time0SqlServer = New DbTypeTime0SqlServer
        _DateTimeSqlServer = New DbTypeDateTimeSqlServer
        _DateTime2SqlServer = New DbTypeDateTime2SqlServer
        _DateTime20SqlServer = New DbTypeDateTime20SqlServer
        _DateTimeOffsetSqlServer = New DbTypeDateTimeOffsetSqlServer
        _BinarySqlServer = New DbTypeBinarySqlServer
        _GeoSqlServer = New DbTypeGeoSqlServer
        _TimestampSqlServer = New DbTypeTimestampSqlServer
        _SqlVariantSqlServer = New DbTypeSqlVariantSqlServer
        _HierarchyIdSqlServer = New DbTypeHierarchyIdSqlServer

        _CharPgSql = New DbTypeCharPgSql
        _VarcharPgSql = New DbTypeVarcharPgSql
        _EnumPgSql = New DbTypeEnumPgSql
        _MoneyPgSql = New DbTypeMoneyPgSql
        _BitPgSql = New DbTypeBitPgSql
        _VarBitPgSql = New DbTypeVarBitPgSql
        _TimeStampPgSql = New DbTypeTimeStampPgSql
        _TimeStamp3PgSql = New DbTypeTimeStampPgSql
        _TimeStampTzPgSql = New DbTypeTimeStampTzPgSql
        _TimePgSql = New DbTypeTimePgSql
        _Time0PgSql = New DbTypeTime0PgSql
        _TimeTzPgSql = New DbTypeTimeTzPgSql
        _IntervalPgSql = New DbTypeIntervalPgSql
        _JsonPgSql = New DbTypeJsonPgSql("json")
        _JsonbPgSql = New DbTypeJsonPgSql("jsonb")
        _XmlPgSql = New DbTypeXmlPgSql
        _CursorPgSql = New DbTypeCursorPgSql
        _CidrPgSql = New DbTypeCidrPgSql
        _InetPgSql = New DbTypeInetPgSql
        _MacaddrPgSql = New DbTypeMacaddrPgSql

        _GeoPgSqlBox = New DbTypeGeoPgSql("box")
        _GeoPgSqlCircle = New DbTypeGeoPgSql("circle")
        _GeoPgSqlLine = New DbTypeGeoPgSql("line")
        _GeoPgSqlLseg = New DbTypeGeoPgSql("lseg")
        _GeoPgSqlPath = New DbTypeGeoPgSql("path")
        _GeoPgSqlPoint = New DbTypeGeoPgSql("point")
        _GeoPgSqlPolygon = New DbTypeGeoPgSql("polygon")

        _BitMySql = New DbTypeBitMySql
        _TinyIntMySql = New DbTypeTinyIntMySql
        _TimeMySql = New DbTypeTimeMySql
        _Time0MySql = New DbTypeTime0MySql
        _DateTimeMySql = New DbTypeDateTimeMySql
        _DateTime0MySql = New DbTypeDateTime0MySql
        _JsonMySql = New DbTypeJsonMySql()

        _GeoMySqlGeometry = New DbTypeGeoMySql("ST_GeometryFromText({0})")
        _GeoMySqlGeometryCollection = New DbTypeGeoMySql("ST_GeometryCollectionFromText({0})")
        _GeoMySqlLineString = New DbTypeGeoMySql("ST_LineStringFromText({0})")
        _GeoMySqlMultiLineString = New DbTypeGeoMySql("ST_MultiLineStringFromText({0})")
        _GeoMySqlMultiPoint = New DbTypeGeoMySql("ST_MultiPointFromText({0})")
        _GeoMySqlMultiPolygon = New DbTypeGeoMySql("ST_MultiPolygonFromText({0})")
        _GeoMySqlPoint = New DbTypeGeoMySql("ST_PointFromText({0})")
        _GeoMySqlPolygon = New DbTypeGeoMySql("ST_PolygonFromText({0})")

        _FloatOracle = New DbTypeFloatOracle
        _NumberOracle = New DbTypeNumberOracle
        _BigintOracle = New DbTypeBigintOracle
        _DateOracle = New DbTypeDateOracle
        _DateTimeOracle = New DbTypeDateTimeOracle
        _DateTime0Oracle = New DbTypeDateTime0Oracle
        _DateTime3Oracle = New DbTypeDateTime3Oracle
        _DateTimeOffsetOracle = New DbTypeDateTimeOffsetOracle
        _RefCursorOracle = New DbTypeRefCursorOracle
        _RowIdOracle = New DbTypeRowIdOracle
        _LongOracle = New DbTypeLongOracle
        _LongRawOracle = New DbTypeLongRawOracle
        _XmlOracle = New DbTypeXmlOracle
        _IntervalDSOracle = New DbTypeIntervalDSOracle
        _IntervalYMOracle = New DbTypeIntervalYMOracle

        _BooleanDb2 = New DbTypeBooleanDb2()
        _DecimalDb2 = New DbTypeDecimalDb2()
        _DecfloatDb2 = New DbTypeDecfloatDb2()
        _DateTimeDb2 = New DbTypeDateTimeDb2()
        _DateTime3Db2 = New DbTypeDateTime3Db2()
        _BlobDb2 = New DbTypeBlobDb2()
        _ClobDb2 = New DbTypeClobDb2()
        _DbclobDb2 = New DbTypeDbclobDb2()
        _XmlDb2 = New DbTypeXmlDb2()

        _TimeNuoDB = New DbTypeTimeNuoDB()
        _BinaryNuoDB = New DbTypeBinaryNuoDB()

        _BinarySQLite = New DbTypeBinarySQLite()
        _DecimalSQLite = New DbTypeDecimalSQLite()
        _GuidSQLite = New DbTypeGuidSQLite
        _DateSQLite = New DbTypeDateSQLite
        _DateTimeSQLite = New DbTypeDateTimeSQLite

        _NumberSnowflake = New DbTypeNumberSnowflake
        _TimeSnowflake = New DbTypeTimeSnowflake
        _TimeStampSnowflake = New DbTypeTimeStampSnowflake
        _TimeStampLtzSnowflake = New DbTypeTimeStampLtzSnowflake
        _TimeStampTzSnowflake = New DbTypeTimeStampTzSnowflake
        _ArraySnowflake = New DbTypeArraySnowflake
        _ObjectSnowflake = New DbTypeObjectSnowflake
        _VariantSnowflake = New DbTypeVariantSnowflake

        FillTypeDescriptors()
    End Sub

    Private Sub FillTypeDescriptors()
        ' Slot numbers are the integer values of DbServerType; slot 1 receives nothing. Each
        ' indexer assignment overwrites, so when a key is set twice in one table the last line
        ' wins: SQLite "number" is first Double and ends as DecimalSQLite.
        Dim Common As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(0)
        Dim SqlServer As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.SqlServer)
        Dim SqlServerCE As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.SqlServerCE)
        Dim PostgreSql As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.PostgreSQL)
        Dim MySql As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.MySQL)
        Dim Oracle As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.Oracle)
        Dim Db2 As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.DB2)
        Dim NuoDB As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.NuoDB)
        Dim SQLite As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.SQLite)
        Dim Snowflake As IDictionary(Of String, DbTypeDescriptor) = TypeDescriptors(DbServerType.Snowflake)

        ' A server entry hides the common one of the same name, since the server's table is
        ' searched first. "bit" has no common entry, so on a server not listed here it falls to
        ' DefaultAsString.
        SqlServer("bit") = Standard(DbType.Boolean)
        SqlServerCE("bit") = Standard(DbType.Boolean)
        MySql("bit") = BitMySql
        PostgreSql("bit") = BitPgSql
        PostgreSql("bit varying") = VarBitPgSql
        PostgreSql("varbit") = VarBitPgSql  'Short name
        SQLite("bit") = Standard(DbType.Boolean)
        'Older versions asigned a INTEGER affinity instead of NUMERIC.
        '   This causes that bool false values (stored not as 0 but as 0.000)
        '   won't read as proper bool values
        'See: https://stackoverflow.com/questions/338672/sqlite-boolean-value#comment89549737_338736
        SQLite("logical") = Standard(DbType.Boolean)
        SQLite("yesno") = Standard(DbType.Boolean)
        'SnowFlake have not directly a boolean.
        '  It can be simulated with 0 and 1 in a NUMBER(1) then in .Net it is an Integer or tinyint
        '  That DbType will be a Boolean type only if forced.
        Snowflake("bit") = Standard(DbType.Boolean)

        Common("bool") = Standard(DbType.Boolean)
        Common("boolean") = Standard(DbType.Boolean)
        Db2("boolean") = BooleanDb2 'Forces int until sure about the true int value

        Common("int") = Standard(DbType.Int32)
        Common("integer") = Standard(DbType.Int32)
        ' Resolves to SByte only where the server has no "tinyint" of its own; SqlServer,
        ' SqlServerCE and SQLite use Byte, and MySql uses TinyIntMySql.
        Common("tinyint") = Standard(DbType.SByte)  'Subclasses by servers
        Common("smallint") = Standard(DbType.Int16)
        Common("bigint") = Standard(DbType.Int64)

        SqlServer("tinyint") = Standard(DbType.Byte)
        SqlServerCE("tinyint") = Standard(DbType.Byte)
        SqlServer("smallint identity") = Standard(DbType.Int16)
        SqlServer("int identity") = Standard(DbType.Int32)  'Actually long ones
        SqlServer("bigint identity") = Standard(DbType.Int64)
        SqlServer("tinyint identity") = Standard(DbType.Byte)
        PostgreSql("int2") = Standard(DbType.Int16)
        PostgreSql("int4") = Standard(DbType.Int32)
        PostgreSql("int8") = Standard(DbType.Int64)
        PostgreSql("serial") = Standard(DbType.Int32)
        PostgreSql("smallserial") = Standard(DbType.Int16)
        PostgreSql("bigserial") = Standard(DbType.Int64)
        PostgreSql("serial4") = Standard(DbType.Int32)
        PostgreSql("serial8") = Standard(DbType.Int64)
        MySql("tinyint") = TinyIntMySql 'May be a Boolean type by forcing
        MySql("mediumint") = Standard(DbType.Int32)
        MySql("year") = Standard(DbType.Int32)
        NuoDB("smallint") = Standard(DbType.Int32)
        ' SQLite "integer" reads as Int64 here but as Int32 through slot 0 elsewhere. The tables
        ' are separate, so one name may differ by server: SQLite "int8" is SByte while PostgreSql
        ' "int8" is Int64.
        SQLite("integer") = Standard(DbType.Int64)  'int32/64
        SQLite("tinyint") = Standard(DbType.Byte)   'Non standard
        SQLite("long") = Standard(DbType.Int64)     'DAO
        SQLite("mediumint") = Standard(DbType.Int32)    'Non standard
        SQLite("biguint") = Standard(DbType.UInt64) 'Non standard
        SQLite("mediumuint") = Standard(DbType.UInt32)   'Non standard
        SQLite("smalluint") = Standard(DbType.UInt16)    'Non standard
        SQLite("tinysint") = Standard(DbType.SByte)       'Non standard
        SQLite("counter") = Standard(DbType.Int64)          'Non standard
        SQLite("identity") = Standard(DbType.Int64)         'Non standard
        SQLite("int8") = Standard(DbType.SByte)             'Non standard
        SQLite("int16") = Standard(DbType.Int16)            'Non standard
        SQLite("int32") = Standard(DbType.Int32)            'Non standard
        SQLite("int64") = Standard(DbType.Int64)            'Non standard
        SQLite("integer8") = Standard(DbType.SByte)         'DAO
        SQLite("integer16") = Standard(DbType.Int16)        'DAO
        SQLite("integer32") = Standard(DbType.Int32)        'DAO
        SQLite("integer64") = Standard(DbType.Int64)        'DAO
        SQLite("uint") = Standard(DbType.UInt32)            'Non standard
        SQLite("uint8") = Standard(DbType.Byte)             'Non standard
        SQLite("uint16") = Standard(DbType.UInt16)          'Non standard
        SQLite("uint32") = Standard(DbType.UInt32)          'Non standard
        SQLite("uint64") = Standard(DbType.UInt64)          'Non standard
        SQLite("unsignedinteger") = Standard(DbType.UInt32)         'DAO
        SQLite("unsignedinteger8") = Standard(DbType.Byte)          'DAO
        SQLite("unsignedinteger16") = Standard(DbType.UInt16)       'DAO
        SQLite("unsignedinteger32") = Standard(DbType.UInt32)       'DAO
        SQLite("unsignedinteger64") = Standard(DbType.UInt64)       'DAO

        Common("single") = Standard(DbType.Single)
        Common("real") = Standard(DbType.Single)
        Common("float") = Standard(DbType.Single)
        Common("double") = Standard(DbType.Double)
        SqlServer("float") = Standard(DbType.Double)
        PostgreSql("double precision") = Standard(DbType.Double)
        PostgreSql("float8") = Standard(DbType.Double)
        PostgreSql("float4") = Standard(DbType.Single)
        Oracle("float") = FloatOracle
        Oracle("binary_float") = Standard(DbType.Single)
        Oracle("binary_double") = Standard(DbType.Double)
        Oracle("binarydouble") = Standard(DbType.Double)
        Db2("double precision") = Standard(DbType.Double)
        SQLite("real") = Standard(DbType.Double)
        SQLite("float") = Standard(DbType.Double)
        SQLite("number") = Standard(DbType.Double)
        SQLite("single") = Standard(DbType.Single)
        Snowflake("float") = Standard(DbType.Double)

        Common("decimal") = Standard(DbType.Decimal)
        Common("numeric") = Standard(DbType.Decimal)
        Oracle("number") = NumberOracle
        Db2("decimal") = DecimalDb2  'Forces double until sure about the original int value.
        Db2("decfloat") = DecfloatDb2  'Forces double until sure about the original int value.
        NuoDB("decimal") = Standard(DbType.Decimal)
        NuoDB("numeric") = Standard(DbType.Decimal)
        NuoDB("number") = Standard(DbType.Decimal)
        SQLite("decimal") = DecimalSQLite
        SQLite("numeric") = DecimalSQLite
        SQLite("number") = DecimalSQLite
        SQLite("numerictext") = DecimalSQLite
        Snowflake("number") = NumberSnowflake  'Precision = 38 and scale=0 -> int64
        '                                       'SnowFlakeAdoNet don't properly expose scale=0 numbers,
        '                                       'so, by now (20-11-2022) we must force a .Net numeric, int64/32/16 or decimal
        Snowflake("fixed") = NumberSnowflake

        Common("money") = Standard(DbType.Currency)
        Common("smallmoney") = Standard(DbType.Currency)
        Common("currency") = Standard(DbType.Currency)
        PostgreSql("money") = MoneyPgSql    'May have currency signs
        SQLite("currency") = DecimalSQLite   'Non standard
        SQLite("money") = DecimalSQLite       'Non standard
        SQLite("smallmoney") = Standard(DbType.Double)  'Non standard
        SQLite("decimaltext") = DecimalSQLite           'DAO

        Common("date") = Standard(DbType.Date)
        SqlServer("date") = DateSqlServer
        Oracle("date") = DateOracle    'Subclasses by server
        SQLite("date") = DateSQLite   'DAO
        Snowflake("date") = Standard(DbType.Date)
        Snowflake("type_date") = Standard(DbType.Date)

        Common("timestamp") = Standard(DbType.DateTime) 'MySql Read as datetime
        Common("datetime") = Standard(DbType.DateTime)
        SqlServer("datetime") = DateTimeSqlServer
        SqlServer("datetime2") = DateTime2SqlServer
        SqlServer("smalldatetime") = Standard(DbType.DateTime)
        PostgreSql("timestamp") = TimeStampPgSql
        PostgreSql("timestamp without time zone") = TimeStampPgSql
        PostgreSql("timestamp with time zone") = TimeStampTzPgSql
        PostgreSql("timestamptz") = TimeStampTzPgSql    'Short name
        MySql("datetime") = DateTimeMySql             'Subclassed by length
        MySql("timestamp") = DateTimeMySql
        Oracle("timestamp") = DateTimeOracle
        ' A precision-qualified form such as "timestamp(6) with local time zone" strips to this
        ' key.
        Oracle("timestamp with local time zone") = DateTimeOracle
        'DATETIME is Db2's classic type, but store both date and time up to the microseconds.
        'As is "timestamp without time zone" can be traced as such.
        'The issue is: Db2 allows the accurancy moving in 12 values for all common date/time
        'OLD: https://www.ibm.com/docs/en/db2-for-zos/11?topic=functions-cast-specification
        'CURRENT: https://www.ibm.com/docs/en/db2-for-zos/12?topic=functions-cast-specification
        Db2("timestamp") = DateTimeDb2
        SQLite("timestamp") = DateTimeSQLite
        SQLite("datetime") = DateTimeSQLite
        SQLite("datetime2") = DateTimeSQLite
        SQLite("smalldatetime") = DateTimeSQLite
        Snowflake("timestamp_ntz") = TimeStampSnowflake
        Snowflake("type_timestamp") = TimeStampSnowflake
        SqlServer("datetimeoffset") = DateTimeOffsetSqlServer
        Oracle("timestamp with time zone") = DateTimeOffsetOracle
        Snowflake("timestamp_ltz") = TimeStampLtzSnowflake
        Snowflake("timestamp_tz") = TimeStampTzSnowflake

        SqlServer("time") = TimeSqlServer
        PostgreSql("time") = TimePgSql
        PostgreSql("time without time zone") = TimePgSql
        PostgreSql("time with time zone") = TimeTzPgSql
        PostgreSql("timetz") = TimeTzPgSql
        MySql("time") = TimeMySql
        Db2("time") = Standard(DbType.Time)
        NuoDB("time") = TimeNuoDB
        SQLite("time") = Standard(DbType.DateTime)  'see: https://www.sqlite.org/lang_datefunc.html
        Snowflake("time") = TimeSnowflake
        Snowflake("type_time") = TimeSnowflake

        PostgreSql("interval") = IntervalPgSql  'Yes, weird, but ok.
        Oracle("interval day to second") = IntervalDSOracle
        Oracle("interval year to month") = IntervalYMOracle   'Yes, weird, but ok.

        ' SqlServer "nchar" and "nvarchar" have no entry of their own and resolve through slot 0
        ' to StringFixedLength and String, while its "char" and "varchar" use the Ansi types.
        Common("char") = Standard(DbType.StringFixedLength)
        Common("nchar") = Standard(DbType.StringFixedLength)
        SqlServer("char") = Standard(DbType.AnsiStringFixedLength)
        PostgreSql("char") = CharPgSql         'PAD SPACE strings
        PostgreSql("character") = CharPgSql
        PostgreSql("bpchar") = CharPgSql       'Short name
        Db2("character") = Standard(DbType.StringFixedLength)
        Db2("graphic") = Standard(DbType.StringFixedLength)  'Fixed-length ustring
        NuoDB("character") = Standard(DbType.StringFixedLength) 'As Referenced wide and NonWide strings
        SQLite("char") = Standard(DbType.AnsiStringFixedLength)
        SQLite("nchar") = Standard(DbType.StringFixedLength)
        SQLite("longchar") = StandardString  'Actually MEMO type under MsAccess

        Common("varchar") = StandardString
        Common("nvarchar") = StandardString    'Wide string
        Common("clob") = StandardString        'DbType.Text = DAO.DataTypeEnum.dbMemo
        SqlServer("varchar") = Standard(DbType.AnsiString)
        SqlServer("sysname") = StandardString
        SqlServer("text") = Standard(DbType.AnsiString)
        SqlServer("ntext") = StandardString     'Deprecated but must be recognized
        SqlServerCE("ntext") = StandardString
        PostgreSql("varchar") = VarcharPgSql
        PostgreSql("character varying") = VarcharPgSql
        PostgreSql("text") = StandardString
        MySql("text") = StandardString
        MySql("tinytext") = StandardString
        MySql("longtext") = StandardString
        MySql("mediumtext") = StandardString
        Oracle("varchar2") = StandardString    'Char and Nchar are expressed as strings in Oracle
        Oracle("nvarchar2") = StandardString
        Oracle("nclob") = StandardString
        Oracle("long") = LongOracle
        Db2("long varchar") = StandardString
        Db2("long vargraphic") = StandardString
        Db2("vargraphic") = StandardString
        Db2("clob") = ClobDb2
        Db2("dbclob") = DbclobDb2
        NuoDB("string") = StandardString
        SQLite("clob") = StandardString                     'Non standard
        SQLite("longchar") = StandardString                 'Actually MEMO type under MsAccess
        SQLite("longvarchar") = StandardString              'Readon in Vs/Firebird,  and MsAccess json files
        SQLite("memo") = StandardString                     'DAO
        SQLite("note") = StandardString                     'Actually MEMO type under MsAccess
        SQLite("text") = StandardString                     'Non standard
        SQLite("ntext") = StandardString                    'Non standard. Wide string
        SQLite("string") = StandardString                   'Non standard
        SQLite("varchar") = Standard(DbType.AnsiString)     'Non standard
        SQLite("varchar2") = Standard(DbType.AnsiString)    'Non standard
        Snowflake("text") = StandardString              'Let the driver have the greast max length value

        SqlServer("xml") = Xml
        PostgreSql("xml") = XmlPgSql
        Oracle("xmltype") = XmlOracle   'Writes "opaque/xmltype"
        Oracle("opaque/xmltype") = XmlOracle
        Db2("xml") = XmlDb2

        'MsAccess store the json files as memo then cast them
        PostgreSql("json") = JsonPgSql
        PostgreSql("jsonb") = JsonbPgSql
        MySql("json") = JsonMySql

        Common("uniqueidentifier") = Standard(DbType.Guid)
        PostgreSql("uuid") = Standard(DbType.Guid)
        SQLite("guid") = GuidSQLite               'DAO
        SQLite("uniqueidentifier") = GuidSQLite   'Non Standard

        Common("blob") = Binary    'DbType.Binary = DAO.DataTypeEnum.dbLongBinary
        Common("binary") = Binary
        Common("varbinary") = Binary
        SqlServer("binary") = BinarySqlServer   'Prepare for needed parsing
        SqlServerCE("binary") = BinarySqlServer
        SqlServer("varbinary") = BinarySqlServer
        SqlServerCE("varbinary") = BinarySqlServer
        SqlServer("image") = BinarySqlServer
        SqlServerCE("image") = BinarySqlServer
        PostgreSql("bytea") = Binary
        MySql("tinyblob") = Binary
        MySql("longblob") = Binary
        MySql("mediumblob") = Binary
        Oracle("raw") = Binary
        Oracle("long raw") = LongRawOracle
        Db2("blob") = BlobDb2
        NuoDB("binary") = BinaryNuoDB
        NuoDB("blob") = BinaryNuoDB
        NuoDB("binary varying") = BinaryNuoDB
        SQLite("blob") = BinarySQLite             'DAO
        SQLite("image") = BinarySQLite        'Non standard
        SQLite("general") = BinarySQLite      'DAO
        SQLite("oleobject") = BinarySQLite    'DAO
        SQLite("raw") = BinarySQLite          'Non standard
        SQLite("binary") = BinarySQLite           'DAO
        SQLite("varbinary") = BinarySQLite        'DAO

        ' These two keys are also what names ending in ".sys.geography" or ".sys.geometry" reduce
        ' to in GetTypeDescriptor.
        SqlServer("geography") = GeoSqlServer
        SqlServer("geometry") = GeoSqlServer
        PostgreSql("box") = GeoPgSqlBox
        PostgreSql("circle") = GeoPgSqlCircle
        PostgreSql("line") = GeoPgSqlLine
        PostgreSql("lseg") = GeoPgSqlLseg
        PostgreSql("path") = GeoPgSqlPath
        PostgreSql("point") = GeoPgSqlPoint
        PostgreSql("polygon") = GeoPgSqlPolygon
        MySql("geometry") = GeoMySqlGeometry
        MySql("geometrycollection") = GeoMySqlGeometryCollection
        MySql("geomcollection") = GeoMySqlGeometryCollection    'Short name
        MySql("linestring") = GeoMySqlLineString
        MySql("multilinestring") = GeoMySqlMultiLineString
        MySql("multipoint") = GeoMySqlMultiPoint
        MySql("multipolygon") = GeoMySqlMultiPolygon
        MySql("point") = GeoMySqlPoint
        MySql("polygon") = GeoMySqlPolygon
        ' An explicit entry, so "enum('a','b')" or "set('x')" strips to "enum" or "set" and
        ' resolves here; the result is then cached under the full name.
        MySql("enum") = DefaultAsString
        MySql("set") = DefaultAsString
        PostgreSql("enum") = EnumPgSql
        PostgreSql("cursor") = CursorPgSql
        PostgreSql("refcursor") = CursorPgSql   'OLD ODBC , JDBC  and Json files
        Oracle("ref cursor") = RefCursorOracle
        SqlServer("sql_variant") = SqlVariantSqlServer
        SqlServer("hierarchyid") = HierarchyIdSqlServer
        ' Overrides the common "timestamp" date entry for SqlServer and SqlServerCE, so there
        ' "timestamp" is not read as a date; "rowversion" maps to the same descriptor.
        SqlServer("timestamp") = TimestampSqlServer
        SqlServerCE("timestamp") = TimestampSqlServer
        SqlServer("rowversion") = TimestampSqlServer
        SqlServerCE("rowversion") = TimestampSqlServer
        ' Postgres NET, INTERNETWORK and MAC Types
        PostgreSql("cidr") = CidrPgSql
        PostgreSql("inet") = InetPgSql
        PostgreSql("macaddr") = MacaddrPgSql
        PostgreSql("macaddr8") = MacaddrPgSql   'May be a effectively an alias for POSTGRES scenarios
        Oracle("rowid") = RowIdOracle           '18 char string
        Oracle("urowid") = RowIdOracle          'max 4000 char '-' separated values
        SQLite("any") = Standard(DbType.Object)     'For non-strictTables. If not set, ?
        'Firebird, Informix, Sybase and other may have aliases
        'Snowflake make the data type definition wey easy. OK, they maybe extracting the value
        '  from a reference table, but so easy.. impossible simpler
        PostgreSql("object") = Standard(DbType.Object)
        Snowflake("array") = ArraySnowflake
        Snowflake("object") = ObjectSnowflake
        Snowflake("variant") = VariantSnowflake
        'Others --------------------------------
        Oracle("bfile") = Unsupported       'Reference of file in database
        Oracle("uritype") = Unsupported     'Aleged imposible to read it in OLEDB
        Db2("datalink") = Unsupported       'Reference of file in database
    End Sub

End Class
End Namespace
