' Declares the state of the descriptor registry: eleven per-server name tables, the array of
' standard descriptors and read-only properties for the specialized descriptors. The constructor
' creates the descriptor instances through the backing fields, FillTypeDescriptors maps type names
' to them, and GetTypeDescriptor reads the tables and caches resolved names in them. Each property
' holds one object, so every name mapped to it, on any server, gets that same instance.
Namespace DbCore.TypeDescriptors
Partial Friend Class DbTypeDescriptors
    ''' <summary>
    ''' Eleven tables, one per CInt(DbServerType) value from 0 to 10; a larger value throws on
    ''' lookup. Slot 0 holds names that apply to any server and is searched after the server's own
    ''' slot. Slot 1 gets no entries, so that server resolves through slot 0 alone. The tables keep
    ''' growing after construction, because GetTypeDescriptor stores each name it resolved through
    ''' its base name, such as "varchar(50)", in the server's slot.
    ''' </summary>
    Friend ReadOnly Property TypeDescriptors() As IDictionary(Of String, DbTypeDescriptor)() = New IDictionary(Of String, DbTypeDescriptor)(10) {}

    ''' <summary>
    ''' The constructor sizes this array with ReDim _Standard(50), giving indices 0 to 50, and fills
    ''' it with one descriptor per DbTypeEx value. Any DbTypeEx value above 50 would throw while the
    ''' constructor fills it. The Byte and Guid entries are marked not orderable.
    ''' </summary>
    Private ReadOnly _Standard As DbTypeDescriptor()

    ''' <summary>
    ''' Used only after construction has filled _Standard. Repeated calls with the same DbType
    ''' return the same shared descriptor, so FillTypeDescriptors maps many names, such as "int",
    ''' "int4" and "serial", to one object.
    ''' </summary>
    Friend Function Standard(dbType As DbType) As DbTypeDescriptor
        ' The DbType is translated to DbTypeEx first because _Standard is indexed by DbTypeEx
        ' values, not DbType values.
        Dim typeEx As DbTypeEx = dbType.GetDbTypeEx()
        Return _Standard(CInt(typeEx))
    End Function

    ''' <summary>
    ''' StandardString and DefaultAsString are one object, the String entry of _Standard.
    ''' GetTypeDescriptor returns DefaultAsString for a name it cannot resolve and DefaultAsObject
    ''' for a null or empty name.
    ''' </summary>
    Friend ReadOnly Property StandardString As DbTypeDescriptor
    Friend ReadOnly Property DefaultAsString As DbTypeDescriptor
    Friend ReadOnly Property DefaultAsObject As DbTypeDescriptor
    ''' <summary>
    ''' Mapped to Oracle "bfile" and "uritype" and to Db2 "datalink".
    ''' </summary>
    Friend ReadOnly Property Unsupported As DbTypeDescriptor
    Friend ReadOnly Property DecimalInt64 As DbTypeDescriptor
    ''' <summary>
    ''' One instance serves the common "blob", "binary" and "varbinary", PostgreSQL "bytea", the
    ''' MySQL blob names and Oracle "raw".
    ''' </summary>
    Friend ReadOnly Property Binary As DbTypeDescriptor
    Friend ReadOnly Property Binary16 As DbTypeDescriptor
    Friend ReadOnly Property Json As DbTypeDescriptor
    ''' <summary>
    ''' Mapped only to SQL Server "xml"; PostgreSQL, Oracle and Db2 have their own Xml descriptors.
    ''' </summary>
    Friend ReadOnly Property Xml As DbTypeDescriptor

    Friend ReadOnly Property DateSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property TimeSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property Time0SqlServer() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property DateTime2SqlServer() As DbTypeDescriptor
    Friend ReadOnly Property DateTime20SqlServer() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeOffsetSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property BinarySqlServer() As DbTypeDescriptor
    ''' <summary>
    ''' One instance serves both "geography" and "geometry".
    ''' </summary>
    Friend ReadOnly Property GeoSqlServer() As DbTypeDescriptor
    ''' <summary>
    ''' Mapped to "timestamp" and "rowversion" in both the SqlServer and SqlServerCE tables, so for
    ''' those servers "timestamp" does not fall through to the common DateTime entry.
    ''' </summary>
    Friend ReadOnly Property TimestampSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property SqlVariantSqlServer() As DbTypeDescriptor
    Friend ReadOnly Property HierarchyIdSqlServer() As DbTypeDescriptor

    ''' <summary>
    ''' Serves "char", "character" and "bpchar".
    ''' </summary>
    Friend ReadOnly Property CharPgSql() As DbTypeDescriptor
    Friend ReadOnly Property VarcharPgSql() As DbTypeDescriptor
    Friend ReadOnly Property EnumPgSql() As DbTypeDescriptor
    Friend ReadOnly Property MoneyPgSql() As DbTypeDescriptor
    Friend ReadOnly Property BitPgSql() As DbTypeDescriptor
    Friend ReadOnly Property VarBitPgSql() As DbTypeDescriptor
    ''' <summary>
    ''' Serves "timestamp" and "timestamp without time zone".
    ''' </summary>
    Friend ReadOnly Property TimeStampPgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimeStamp3PgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimeStampTzPgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimeStampTz3PgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimePgSql() As DbTypeDescriptor
    Friend ReadOnly Property Time0PgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimeTzPgSql() As DbTypeDescriptor
    Friend ReadOnly Property TimeTz0PgSql() As DbTypeDescriptor
    Friend ReadOnly Property IntervalPgSql() As DbTypeDescriptor
    ''' <summary>
    ''' JsonPgSql and JsonbPgSql are two instances of one class, built with "json" and "jsonb".
    ''' </summary>
    Friend ReadOnly Property JsonPgSql() As DbTypeDescriptor
    Friend ReadOnly Property JsonbPgSql() As DbTypeDescriptor
    Friend ReadOnly Property XmlPgSql() As DbTypeDescriptor
    Friend ReadOnly Property CursorPgSql() As DbTypeDescriptor
    Friend ReadOnly Property CidrPgSql() As DbTypeDescriptor
    Friend ReadOnly Property InetPgSql() As DbTypeDescriptor
    Friend ReadOnly Property MacaddrPgSql() As DbTypeDescriptor

    ''' <summary>
    ''' Seven instances of one class, each built with its own geometric type name.
    ''' </summary>
    Friend ReadOnly Property GeoPgSqlBox() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlCircle() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlLine() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlLseg() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlPath() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlPoint() As DbTypeDescriptor
    Friend ReadOnly Property GeoPgSqlPolygon() As DbTypeDescriptor

    Friend ReadOnly Property BitMySql() As DbTypeDescriptor
    ''' <summary>
    ''' Overrides the common "tinyint" entry, which maps to SByte, for MySQL.
    ''' </summary>
    Friend ReadOnly Property TinyIntMySql() As DbTypeDescriptor
    Friend ReadOnly Property TimeMySql() As DbTypeDescriptor
    Friend ReadOnly Property Time0MySql() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeMySql() As DbTypeDescriptor
    Friend ReadOnly Property DateTime0MySql() As DbTypeDescriptor
    Friend ReadOnly Property JsonMySql() As DbTypeDescriptor

    ''' <summary>
    ''' Each instance is built with a format string whose {0} placeholder is wrapped in a
    ''' ST_...FromText call. "geometrycollection" and "geomcollection" share one instance.
    ''' </summary>
    Friend ReadOnly Property GeoMySqlGeometry() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlGeometryCollection() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlLineString() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlMultiLineString() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlMultiPoint() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlMultiPolygon() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlPoint() As DbTypeDescriptor
    Friend ReadOnly Property GeoMySqlPolygon() As DbTypeDescriptor

    ''' <summary>
    ''' Replaces the common "float" entry, which maps to Single, for Oracle.
    ''' </summary>
    Friend ReadOnly Property FloatOracle() As DbTypeDescriptor
    ''' <summary>
    ''' Mapped to Oracle "number", replacing the common "decimal"/"numeric" path for that name.
    ''' </summary>
    Friend ReadOnly Property NumberOracle() As DbTypeDescriptor
    Friend ReadOnly Property BigintOracle() As DbTypeDescriptor
    Friend ReadOnly Property DateOracle() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeOracle() As DbTypeDescriptor
    Friend ReadOnly Property DateTime0Oracle() As DbTypeDescriptor
    Friend ReadOnly Property DateTime3Oracle() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeOffsetOracle() As DbTypeDescriptor
    Friend ReadOnly Property RefCursorOracle() As DbTypeDescriptor
    Friend ReadOnly Property RowIdOracle() As DbTypeDescriptor
    Friend ReadOnly Property LongOracle() As DbTypeDescriptor
    Friend ReadOnly Property LongRawOracle() As DbTypeDescriptor
    Friend ReadOnly Property XmlOracle() As DbTypeDescriptor
    Friend ReadOnly Property IntervalDSOracle() As DbTypeDescriptor
    Friend ReadOnly Property IntervalYMOracle() As DbTypeDescriptor

    ''' <summary>
    ''' BooleanDb2, DecimalDb2 and DecfloatDb2 replace the common "boolean" and "decimal" entries
    ''' for Db2.
    ''' </summary>
    Friend ReadOnly Property BooleanDb2() As DbTypeDescriptor
    Friend ReadOnly Property DecimalDb2() As DbTypeDescriptor
    Friend ReadOnly Property DecfloatDb2() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeDb2() As DbTypeDescriptor
    Friend ReadOnly Property DateTime3Db2() As DbTypeDescriptor
    Friend ReadOnly Property BlobDb2() As DbTypeDescriptor
    Friend ReadOnly Property ClobDb2() As DbTypeDescriptor
    Friend ReadOnly Property DbclobDb2() As DbTypeDescriptor
    Friend ReadOnly Property XmlDb2() As DbTypeDescriptor

    Friend ReadOnly Property TimeNuoDB() As DbTypeDescriptor
    ''' <summary>
    ''' Serves "binary", "blob" and "binary varying".
    ''' </summary>
    Friend ReadOnly Property BinaryNuoDB() As DbTypeDescriptor

    Friend ReadOnly Property BinarySQLite() As DbTypeDescriptor
    ''' <summary>
    ''' Serves "decimal", "numeric", "number", "numerictext", "currency", "money" and "decimaltext".
    ''' </summary>
    Friend ReadOnly Property DecimalSQLite() As DbTypeDescriptor
    Friend ReadOnly Property GuidSQLite() As DbTypeDescriptor
    Friend ReadOnly Property DateSQLite() As DbTypeDescriptor
    Friend ReadOnly Property DateTimeSQLite() As DbTypeDescriptor

    ''' <summary>
    ''' Serves both "number" and "fixed".
    ''' </summary>
    Friend ReadOnly Property NumberSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property TimeSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property TimeStampSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property TimeStampLtzSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property TimeStampTzSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property ArraySnowflake() As DbTypeDescriptor
    Friend ReadOnly Property ObjectSnowflake() As DbTypeDescriptor
    Friend ReadOnly Property VariantSnowflake() As DbTypeDescriptor

End Class
End Namespace
