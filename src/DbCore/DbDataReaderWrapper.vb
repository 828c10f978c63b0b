' Wraps a DbDataReader so that each provider's result columns come out as the .NET types the
' caller expects. The constructor works out the provider, picks one per-provider detector and
' calls ReadFields, which records each column's name, type name and .NET type. The detector may
' add a per-column reader, a value converter or an ODBC schema fix. ConfigureReaderColumns can
' then add more converters to match requested client types. GetValues and LoadDataTable read rows
' through the per-column readers and then the converters, in the order they were added.
Imports System.Data.Common
Imports System.Collections.Generic
Imports System.Globalization


Namespace DbCore
Friend Class DbDataReaderWrapper
  ''' <summary>
  ''' Turns on the per-column trace lines that ConfigureReaderColumns writes for each column.
  ''' </summary>
  Friend Shared ReadOnly TraceDbReaderHelper As New BooleanSwitch("TraceDbReaderHelper", "Trace DbReaderHelper")

  Private _Reader As DbDataReader
  ''' <summary>
  ''' Set by a detector when at least one column has its own entry in GetValueFunctions; GetValues
  ''' then reads column by column instead of making one bulk Reader.GetValues call.
  ''' </summary>
  Private _ReadByFields As Boolean
  Friend ReadOnly ColumnNames() As String
  Friend ReadOnly DataTypeNames() As String
  Friend ReadOnly DataTypes() As Type
  ''' <summary>
  ''' Types the reader reports after the FixFields calls have run, kept apart from DataTypes so the
  ''' trace can show where the target type differs.
  ''' </summary>
  Friend ReadOnly SourceDataTypes() As Type
  ''' <summary>
  ''' ConverterColumns and ConverterFunctions are parallel lists: entry k of one is the column
  ''' ordinal for entry k of the other. A column may appear more than once, and its converters then
  ''' run as a chain.
  ''' </summary>
  Friend ReadOnly ConverterColumns As IList(Of Integer)
  Friend ReadOnly ConverterFunctions As IList(Of Func(Of Object, Object))
  Friend ReadOnly ColumnsToCheck As IList(Of Integer)
  Friend ReadOnly ProviderType As DbProviderType
  Private ReadOnly SpecificFunctions As DbDataReaderSpecificFunctions
  ''' <summary>
  ''' Indexed by ordinal; a non-Nothing entry replaces IsDBNull/GetValue for that column, but only
  ''' while ReadByFields is True.
  ''' </summary>
  Private ReadOnly GetValueFunctions() As Func(Of DbDataReader, Integer, Object)
  ''' <summary>
  ''' Each tuple holds the ordinal, a short code, an optional type name and a .NET type. ReadFields
  ''' passes them to FixOdbcSchema only after every column has been detected.
  ''' </summary>
  Private ReadOnly FixFields As IList(Of Tuple(Of Integer, Short, String, Type))
  ''' <summary>
  ''' PropertyInfo lookups are shared and cached on first use, so reflection runs once per process
  ''' and not once per reader.
  ''' </summary>
  Private Shared OleDbCommandPI, OdbcCommandPI, OdbcDriverPI As Reflection.PropertyInfo
  ''' <summary>
  ''' Built lazily by InitializeOdbcTypes. It maps the type names returned by GetDbType to the
  ''' lower-case names that DetectMySqlOdbcType switches on.
  ''' </summary>
  Private Shared MySqlOdbcTypes As IDictionary(Of String, String)
  ''' <summary>
  ''' Stays Nothing for providers without a detector, and ReadFields then uses the reader's own
  ''' types unchanged.
  ''' </summary>
  Private ReadOnly DetectType As DetectFunction

  Friend ReadOnly Property Reader As DbDataReader
    Get
      Return _Reader
    End Get
  End Property

  ''' <summary>
  ''' Can also be set from outside. Turning it on without GetValueFunctions entries makes GetValues
  ''' use IsDBNull/GetValue per column, which yields Nothing instead of DBNull for nulls.
  ''' </summary>
  Friend Property ReadByFields As Boolean
    Get
      Return _ReadByFields
    End Get
    Set(value As Boolean)
      _ReadByFields = value
    End Set
  End Property

  ''' <summary>
  ''' Passes NotInitialized, so the provider is detected from the reader's runtime type.
  ''' </summary>
  Friend Sub New(reader As DbDataReader)
    Me.New(reader, DbProviderType.NotInitialized)
  End Sub
  ''' <summary>
  ''' Everything, including ReadFields, runs here, so the wrapper must be created while the reader's
  ''' schema is available.
  ''' </summary>
  Friend Sub New(reader As DbDataReader, providerType As DbProviderType)
    _Reader = reader
    Dim FieldCount = reader.FieldCount - 1
    ' A reader with no columns returns early, leaving the arrays and converter lists as Nothing;
    ' LoadDataTable checks for this through ColumnNames.
    If FieldCount = -1 Then
      Return
    End If

    ReDim ColumnNames(FieldCount), DataTypeNames(FieldCount), DataTypes(FieldCount), SourceDataTypes(FieldCount), GetValueFunctions(FieldCount)
    SpecificFunctions = New DbDataReaderSpecificFunctions
    FixFields = New List(Of Tuple(Of Integer, Short, String, Type))
    ConverterColumns = New List(Of Integer)
    ConverterFunctions = New List(Of Func(Of Object, Object))

    ' Unknown is detected again as well, so a caller-supplied value only wins when it names a
    ' specific provider.
    If providerType = DbProviderType.NotInitialized OrElse providerType = DbProviderType.Unknown Then
      providerType = DetectProviderType(reader)
    End If
    Dim pt = providerType
    Me.ProviderType = pt

    ' The detector must be chosen before ReadFields runs, because ReadFields calls it once for
    ' each column.
    Select Case pt
      Case DbProviderType.SqlServerNet
        DetectType = AddressOf DetectSqlClientType
      Case DbProviderType.SqlServerOdbc13
        DetectType = AddressOf DetectSqlOdbcXType
      Case DbProviderType.SqlServerMsOleDbSql
        DetectType = AddressOf DetectMsOleDbSqlType
      Case DbProviderType.SQLiteOdbc
        DetectType = AddressOf DetectSqliteOdbcType
      Case DbProviderType.PostgreSqlNet
        DetectType = AddressOf DetectNpgsqlType
      Case DbProviderType.PostgreSqlOdbc
        DetectType = AddressOf DetectPgSqlOdbcType
      Case DbProviderType.MySqlNet
        DetectType = AddressOf DetectMySqlClientType
      Case DbProviderType.MySqlOdbc
        InitializeOdbcTypes()
        DetectType = AddressOf DetectMySqlOdbcType
      Case DbProviderType.OracleNet
        DetectType = AddressOf DetectOracleClientType
      Case DbProviderType.OracleOdbc
        DetectType = AddressOf DetectOracleOdbcType
      Case DbProviderType.DB2Odbc
        DetectType = AddressOf DetectDb2OdbcType
      Case DbProviderType.NuoDbNet
        DetectType = AddressOf DetectNuoDbType
      Case DbProviderType.SnowflakeOdbc
        DetectType = AddressOf DetectSnowflakeOdbcType
      Case DbProviderType.SnowflakeNet
        DetectType = AddressOf DetectSnowflakeType
    End Select

    ' Must come last: the detectors write into the arrays and lists created above.
    ReadFields()

  End Sub

  ''' <summary>
  ''' Matches on the reader class's simple name, so no provider assembly has to be referenced. ODBC
  ''' and OleDb readers need more probing because one reader class serves many drivers. Anything
  ''' unmatched falls through to Unknown.
  ''' </summary>
  Friend Shared Function DetectProviderType(reader As DbDataReader) As DbProviderType
    Dim t = reader.GetType
    Select Case t.Name
      Case "SqlDataReader"
        Return DbProviderType.SqlServerNet
      Case "NpgsqlDataReader"
        Return DbProviderType.PostgreSqlNet
      Case "MySqlDataReader"
        Return DbProviderType.MySqlNet
      Case "OracleDataReader"
        Return DbProviderType.OracleNet
      Case "NuoDbDataReader"
        Return DbProviderType.NuoDbNet
      Case "SnowflakeDbDataReader"
        Return DbProviderType.SnowflakeNet
      Case "SqlCeDataReader"
        Return DbProviderType.SqlServerCeNet
      Case "OdbcDataReader"
        ' Each property is resolved once through a non-public "Command" property on the reader,
        ' then Connection, then Driver on the command's connection type.
        If OdbcCommandPI Is Nothing OrElse OdbcDriverPI Is Nothing Then
          OdbcCommandPI = t.GetProperty("Command", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetProperty)
          OdbcDriverPI = OdbcCommandPI.PropertyType.GetProperty("Connection", Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public).PropertyType.GetProperty("Driver", Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        End If
        Dim cmd = TryCast(OdbcCommandPI.GetValue(reader), DbCommand)
        ' cmd?.Connection passes Nothing to GetValue when the command cannot be read as a
        ' DbCommand.
        Dim driver = CStr(OdbcDriverPI.GetValue(cmd?.Connection))
        ' The driver file name is tried first; only when it matches none of these does the code
        ' fall back to scanning the connection string.
        Select Case driver
          Case "sqlncli11.dll", "msodbcsql13.dll", "msodbcsql17.dll" : Return DbProviderType.SqlServerOdbc13
          Case "myodbc8w.dll", "myodbc8a.dll" : Return DbProviderType.MySqlOdbc
          Case "SQLSRV32.DLL" : Return DbProviderType.SqlServerOdbc
          Case "PSQLODBC35W.DLL", "PSQLODBC30A.DLL" : Return DbProviderType.PostgreSqlOdbc
          Case "SQORA32.DLL" : Return DbProviderType.OracleOdbc
          Case "DB2CLI.DLL" : Return DbProviderType.DB2Odbc
          Case "sqlite3odbc.dll" : Return DbProviderType.SQLiteOdbc
          Case "Snowflake" : Return DbProviderType.SnowflakeOdbc
          Case Else
            ' Substrings are tested in a fixed order, and the first hit wins. For example, a
            ' string containing both "PostgreSQL" and "MySQL" yields PostgreSqlOdbc. With no hit,
            ' control leaves the Select and the function returns Unknown.
            Dim cn = cmd?.Connection?.ConnectionString
            If Not String.IsNullOrEmpty(cn) Then
              If cn.IndexOf("for SQL Server", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.SqlServerOdbc13
              ElseIf cn.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.PostgreSqlOdbc
              ElseIf cn.IndexOf("MySQL", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.MySqlOdbc
              ElseIf cn.IndexOf("DB2", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.DB2Odbc
              ElseIf cn.IndexOf("SnowflakeDSIIDriver", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.SnowflakeOdbc
              ElseIf cn.IndexOf("SQLite", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return DbProviderType.SQLiteOdbc
              End If
            End If
        End Select
      ' OleDb uses only the connection string; the provider keywords are checked in order, and the
      ' first one found decides the result.
      Case "OleDbDataReader"
        If OleDbCommandPI Is Nothing Then
          OleDbCommandPI = t.GetProperty("Command", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetProperty)
        End If
        Dim cmd = TryCast(OleDbCommandPI.GetValue(reader), DbCommand)
        Dim cn = cmd?.Connection?.ConnectionString
        If Not String.IsNullOrEmpty(cn) Then
          If cn.IndexOf("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
            Return DbProviderType.SqlServerMsOleDbSql
          ElseIf cn.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
            Return DbProviderType.SqlServerOleDb
          ElseIf cn.IndexOf("SQLNCLI", StringComparison.OrdinalIgnoreCase) > 0 Then
            Return DbProviderType.SqlServerOleDb11
          End If
        End If
    End Select
    ' Reached for unrecognised reader classes and for ODBC/OleDb connections whose driver or
    ' connection string matched nothing.
    Return DbProviderType.Unknown
  End Function

  ''' <summary>
  ''' Builds the shared dictionary only once; the constructor calls it only for MySqlOdbc, before
  ''' that detector is assigned.
  ''' </summary>
  Private Shared Sub InitializeOdbcTypes()
    If MySqlOdbcTypes Is Nothing Then
      MySqlOdbcTypes = New Dictionary(Of String, String)(StringComparer.Ordinal) From {
          {"BIGINT", "bigint"},
          {"BINARY", "binary"},
          {"BIT", "bit"},
          {"CHAR", "char"},
          {"DECIMAL", "decimal"},
          {"DOUBLE", "double"},
          {"INTEGER", "integer"},
          {"FLOAT", "float"},
          {"GUID", "uniqueidentifier"},
          {"LONGVARBINARY", "blob"},
          {"LONGVARCHAR", "text"},
          {"NUMERIC", "decimal"},
          {"REAL", "float"},
          {"SMALLINT", "smallint"},
          {"SS_VARIANT", "sql_variant"},
          {"TINYINT", "tinyint"},
          {"TYPE_DATE", "date"},
          {"TYPE_TIME", "time"},
          {"TYPE_TIMESTAMP", "timestamp"},
          {"VARBINARY", "varbinary"},
          {"VARCHAR", "varchar"},
          {"WCHAR", "char"},
          {"WLONGVARCHAR", "text"},
          {"WVARCHAR", "varchar"}
      }
    End If
  End Sub

  ''' <summary>
  ''' Adds a converter without changing DataTypes; the detectors call this form after setting the
  ''' target type themselves through the ByRef parameter.
  ''' </summary>
  Friend Sub AddConverter(columnIndex As Integer, convertFunction As Func(Of Object, Object))
    ConverterColumns.Add(columnIndex)
    ConverterFunctions.Add(convertFunction)
  End Sub

  ''' <summary>
  ''' A type name containing '.' past the first character makes the column be read as a String
  ''' through a custom per-column reader.
  ''' </summary>
  Private Sub DetectSqlClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    If typeName.IndexOf("."c) > 0 Then
      ReadByFields = True
      type = GetType(String)
      GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerObjectOrBytes
    End If
  End Sub
  ''' <summary>
  ''' Both cases install a custom reader, set a flag on this wrapper's SpecificFunctions instance
  ''' and queue a schema fix that asks for a Byte() type, so the raw value can be rebuilt as
  ''' DateTimeOffset or TimeSpan.
  ''' </summary>
  Private Sub DetectSqlOdbcXType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "datetimeoffset"
        type = GetType(DateTimeOffset)
        ReadByFields = True
        GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerOdbcDateTimeOffset
        SpecificFunctions.SqlServerOdbcTimeTypeFixed = True
        FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-3), Nothing, GetType(Byte())))
      Case "time"
        type = GetType(TimeSpan)
        ReadByFields = True
        GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerOdbcTime
        SpecificFunctions.SqlServerOdbcTimeTypeFixed = True
        FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-3), Nothing, GetType(Byte())))
    End Select
  End Sub
  ''' <summary>
  ''' Only variant columns get a converter; the type is left unset, so ReadFields keeps the reader's
  ''' reported type.
  ''' </summary>
  Private Sub DetectMsOleDbSqlType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "DBTYPE_VARIANT"
        AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertMsOleDbSqlObject)
    End Select
  End Sub

  ''' <summary>
  ''' Network, geometric and time-with-zone types are turned into strings by converters.
  ''' Timestamp-with-zone and bit types are changed only after checking what .NET type the reader
  ''' actually returns.
  ''' </summary>
  Private Sub DetectNpgsqlType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "cidr"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertCidrToString)
      Case "macaddr", "macaddr8"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertMacaddrToString)
      Case "inet"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToString)
      Case "box", "circle", "line", "lseg", "path", "point", "polygon", "NpgsqlBox", "NpgsqlCircle", "NpgsqlLine", "NpgsqlLSeg", "NpgsqlPath", "NpgsqlPoint", "NpgsqlPolygon"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToString)
      Case "timetz"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertPgSqlTimeTz)
      Case Else
        ' AndAlso binds tighter than OrElse, so this means "timestamptz", or a name that starts
        ' with "timestamp" and ends with "with time zone". A plain "time with time zone" therefore
        ' falls to the next branch.
        If typeName = "timestamptz" OrElse typeName.EndsWith("with time zone", StringComparison.Ordinal) AndAlso typeName.StartsWith("timestamp", StringComparison.Ordinal) Then
          type = Reader.GetFieldType(ordinal)
          If type Is GetType(DateTime) Then
            type = GetType(DateTimeOffset)
            AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertLocalDateTimeToDateTimeOffset)
          End If
        ElseIf typeName.EndsWith("with time zone", StringComparison.Ordinal) AndAlso typeName.StartsWith("time", StringComparison.Ordinal) Then
          type = GetType(String)
          AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertPgSqlTimeTz)
        ElseIf typeName.StartsWith("bit", StringComparison.Ordinal) Then
          type = Reader.GetFieldType(ordinal)
          If type Is GetType(Collections.BitArray) Then
            type = GetType(String)
            AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertBitArrayToString)
          End If
        End If
    End Select
  End Sub
  ''' <summary>
  ''' timestamptz is changed only when the reader gives DateTime. bool values are parsed from
  ''' strings. time columns are fixed to a string-typed schema and then parsed into TimeSpan.
  ''' </summary>
  Private Sub DetectPgSqlOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "timestamptz"
        type = Reader.GetFieldType(ordinal)
        If type Is GetType(DateTime) Then
          type = GetType(DateTimeOffset)
          AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertLocalDateTimeToDateTimeOffset)
        End If
      Case "bool"
        type = GetType(Boolean)
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertStringToBoolean)
      Case "time"
        type = GetType(TimeSpan)
        FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(12), Nothing, GetType(String)))
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
    End Select
  End Sub

  Private Sub DetectMySqlClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
  End Sub
  ''' <summary>
  ''' Type detection has two stages. First the reader's field type is read, with a fallback to text.
  ''' Then the ODBC name from GetDbType replaces typeName through MySqlOdbcTypes; for example
  ''' TYPE_TIME becomes "time", which selects the TimeSpan conversion.
  ''' </summary>
  Private Sub DetectMySqlOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Try
      ' When GetFieldType throws an ArgumentException whose message contains "- 0", the column is
      ' forced to text and a matching schema fix is queued; any other exception propagates out of
      ' the constructor.
      type = Reader.GetFieldType(ordinal)
    Catch e As ArgumentException When e.Message.IndexOf("- 0") > 0
      'for some versions of MySql, with wrong SqlSet value, GetFieldType fails
      typeName = "text"
      type = GetType(String)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-10), "text", GetType(String)))
    End Try

    Dim tn = DbDataReaderSpecificFunctions.GetDbType(Reader, ordinal), tt As String = Nothing
    If MySqlOdbcTypes.TryGetValue(tn, tt) Then
      typeName = tt
    End If
    ' This switches on the mapped name, so an unmapped GetDbType name keeps the reader's original
    ' type name. A "bit" column becomes Int32 only when the reader reports it as Boolean.
    Select Case typeName
      Case "bit"
        Select Case type.Name
          Case "Boolean"
            type = GetType(Int32)
            AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertBooleanToInt)
        End Select
      Case "time"
        type = GetType(TimeSpan)
        FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(12), Nothing, GetType(String)))
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
    End Select
  End Sub

  ''' <summary>
  ''' Each recognised type name gets its own handling: a custom reader for TimeStampTZ, a widening
  ''' converter for BinaryFloat and a string converter for IntervalYM.
  ''' </summary>
  Private Sub DetectOracleClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "TimeStampTZ" 'handle Date value loss for Oracle TimeStampTZ
        ReadByFields = True
        type = GetType(DateTimeOffset)
        GetValueFunctions(ordinal) = AddressOf DbDataReaderSpecificFunctions.ReadOracleDateTimeOffset
      Case "BinaryFloat"
        type = GetType(Double)
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertSingle)
      Case "IntervalYM"
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertOracleIntervalYM)
    End Select
  End Sub
  Private Sub DetectOracleOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "TIMESTAMP WITH LOCAL TIME ZONE"
    End Select
  End Sub

  ''' <summary>
  ''' Each recognised type name queues a schema fix with its own code and .NET type; XML also gets a
  ''' converter on top of the string fix.
  ''' </summary>
  Private Sub DetectDb2OdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    If typeName = "DECFLOAT" Then
      type = GetType(Decimal)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(8), Nothing, GetType(Decimal)))
    ElseIf typeName = "XML" Then
      type = GetType(String)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-10), Nothing, GetType(String)))
      AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertDb2Xml)
    ElseIf typeName = "BLOB" Then
      type = GetType(Byte())
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-2), Nothing, GetType(Byte())))
    ElseIf typeName = "CLOB" Then
      type = GetType(String)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-10), Nothing, GetType(String)))
    ElseIf typeName = "DBCLOB" Then
      type = GetType(String)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-10), Nothing, GetType(String)))
    End If
  End Sub

  ''' <summary>
  ''' The type name is compared case-insensitively, so "BIGINT" and "bigint" both get the Int64
  ''' schema fix.
  ''' </summary>
  Private Sub DetectSqliteOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    If String.Equals(typeName, "bigint", StringComparison.OrdinalIgnoreCase) Then
      type = GetType(Int64)
      FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(-5), Nothing, GetType(Int64)))
    End If
  End Sub

  ''' <summary>
  ''' Time columns are read with a custom per-column reader, which also switches the wrapper to
  ''' column-by-column reading.
  ''' </summary>
  Private Sub DetectNuoDbType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    If typeName = "time" Then
      type = GetType(TimeSpan)
      ReadByFields = True
      GetValueFunctions(ordinal) = AddressOf DbDataReaderSpecificFunctions.ConvertNuoDbTimeSpan
    End If
  End Sub

  ''' <summary>
  ''' TIMESTAMP_LTZ uses an instance method of this wrapper's SpecificFunctions; TIME and VARIANT
  ''' use shared converters.
  ''' </summary>
  Private Sub DetectSnowflakeType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    If typeName = "TIMESTAMP_LTZ" Then
      type = GetType(DateTime)
      AddConverter(ordinal, AddressOf SpecificFunctions.ConvertSnowflakeTimestampLtzToDateTime)
    ElseIf typeName = "TIME" Then
      type = GetType(TimeSpan)
      AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertSnowflakeTime)
    ElseIf typeName = "VARIANT" Then
      type = GetType(String)
      AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
    End If
  End Sub
  Private Sub DetectSnowflakeOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
    Select Case typeName
      Case "VARIANT" 'this value comes as a string with added to ColumnSize int value at the beginning
        type = GetType(String)
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
      ' The type is left unset, so ReadFields records whatever type the reader reports at
      ' detection time, before the queued string fix is applied.
      Case "TYPE_TIME"
        FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CShort(12), Nothing, GetType(String)))
        AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
    End Select
  End Sub

  ''' <summary>
  ''' Runs in three passes. The first detects and records each column's name and type. The second
  ''' applies every queued FixFields entry to the reader. The third reads the source types, so they
  ''' reflect the fixes.
  ''' </summary>
  Private Sub ReadFields()
    Dim SchemaTableRows As DataRowCollection = Nothing, DataTypeNameIndex As Integer
    ' Only NuoDbNet takes type names from the schema table's DataTypeName column instead of
    ' GetDataTypeName.
    Dim FixFromSchema = ProviderType = DbProviderType.NuoDbNet

    If FixFromSchema Then
      With Reader.GetSchemaTable()
        SchemaTableRows = .Rows
        DataTypeNameIndex = .Columns("DataTypeName").Ordinal
      End With
    End If

    For i = 0 To Reader.FieldCount - 1
      ColumnNames(i) = Reader.GetName(i)
      ' dtn is passed ByRef, so a detector may rename it (the MySQL ODBC detector does). The
      ' stored DataTypeNames then hold the renamed value.
      Dim dtn = If(FixFromSchema, SchemaTableRows(i).Item(DataTypeNameIndex).ToString, Reader.GetDataTypeName(i)), t As Type = Nothing
      DetectType?.Invoke(i, dtn, t)
      ' A detector that sets no type leaves t as Nothing, and the reader's own field type is used.
      If t Is Nothing Then
        t = Reader.GetFieldType(i)
      End If
      DataTypeNames(i) = dtn
      DataTypes(i) = t
    Next

    ' Fixes run only after the loop, so no detector's GetFieldType call sees a schema that was
    ' already changed for another column.
    For Each item In FixFields
      DbDataReaderSpecificFunctions.FixOdbcSchema(Reader, item.Item1, item.Item2, item.Item3, item.Item4)
    Next

    For i = 0 To Reader.FieldCount - 1
      SourceDataTypes(i) = Reader.GetFieldType(i)
    Next

  End Sub

  ''' <summary>
  ''' Fills values from the current row and returns how many slots were read. In per-field mode that
  ''' is the smaller of the array length and FieldCount; otherwise it is whatever Reader.GetValues
  ''' returns.
  ''' </summary>
  Friend Function GetValues(values() As Object) As Integer
    If values Is Nothing Then
      Return 0
    End If
    Dim len = values.Length
    If len > Reader.FieldCount Then len = Reader.FieldCount

    ' Per-column mode: a custom reader if one is set, otherwise Nothing for nulls and GetValue for
    ' the rest.
    If ReadByFields Then
      For i = 0 To len - 1
        If GetValueFunctions(i) IsNot Nothing Then
          values(i) = GetValueFunctions(i).Invoke(Reader, i)
        ElseIf Reader.IsDBNull(i) Then
          values(i) = Nothing
        Else
          values(i) = Reader.GetValue(i)
        End If
      Next
    Else
      len = Reader.GetValues(values)
    End If

    ' Converters run in the order they were added, and each reads the slot's current value. If a
    ' detector and ConfigureReaderColumns both add one to column 3, the second gets the first
    ' one's output. Nothing and DBNull are never passed to a converter.
    For i = 0 To ConverterColumns.Count - 1
      Dim v = values(ConverterColumns(i))
      If v IsNot Nothing AndAlso Not IsDBNull(v) Then
        values(ConverterColumns(i)) = ConverterFunctions(i).Invoke(v)
      End If
    Next
    Return len
  End Function

  ''' <summary>
  ''' Picks a client type for each column, from fieldTypes by column name or else from the type
  ''' descriptor for the server type. When its .NET type differs from DataTypes(i), a converter is
  ''' chosen from the source type's namespace and name.
  ''' </summary>
  Friend Sub ConfigureReaderColumns(fieldTypes As IDictionary(Of String, DbTypeEx))
    Dim ServerType = DbProviderExtensions.ServerType(ProviderType), ClientType = DbTypeEx.Object, ClientNetType As Type = Nothing

    For i = 0 To ColumnNames.Length - 1
      Dim SourceNetType = DataTypes(i)
      Dim SourceNetTypeName = SourceNetType.Name
      Dim NetTypeName = DataTypeNames(i)

      ' A missing entry or an Object entry both fall back to the descriptor looked up by the
      ' stored type name. Because detectors may have renamed that name, detector choices feed into
      ' this lookup.
      If (fieldTypes Is Nothing OrElse Not fieldTypes.TryGetValue(ColumnNames(i), ClientType)) OrElse ClientType = DbTypeEx.Object Then
        Dim td = DbTypeDescriptor.GetTypeDescriptor(NetTypeName, Nothing, Nothing, Nothing, ServerType)
        ClientType = td.ClientType
      End If

      ' DataTypes already holds the detector-adjusted type, so a column the detector already
      ' converted to the client type gets no second converter.
      ClientNetType = ClientType.GetNetType()
      If ClientNetType IsNot SourceNetType Then
        ' A type name of "ANY" always gets the object converter, whatever the client type is.
        If NetTypeName = "ANY" Then
          AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
        ElseIf ClientType <> DbTypeEx.Object Then
          ' Source types without a listed namespace or name get no converter, and the column keeps
          ' its current type.
          Select Case SourceNetType.Namespace

            Case "System"
              Select Case SourceNetTypeName

                Case "String", "Object"
                  If ClientNetType Is GetType(DateTime) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToDateTime)
                  ElseIf ClientNetType Is GetType(DateTimeOffset) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToDateTimeOffset)
                  ElseIf ClientNetType Is GetType(TimeSpan) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToTimeSpan)
                  ElseIf ClientNetType Is GetType(Decimal) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertStringToDecimal)
                  ElseIf ClientNetType Is GetType(Guid) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertStringToGuid)
                  ElseIf NetTypeName = "udt" Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer)
                  ElseIf ClientNetType Is GetType(String) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToString)
                  ElseIf ClientNetType Is GetType(Byte()) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertStringToByteArray)
                  ElseIf ClientNetType Is GetType(Int32) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertStringToInt)
                  ElseIf ClientNetType Is GetType(Int64) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertStringToLong)
                  End If

                Case "Byte"
                  If ClientNetType Is GetType(Boolean) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteToBoolean)
                  End If

                ' For Byte() sources turned into strings, the converter depends on the server
                ' type: PostgreSQL gets its own, and every other server uses the SqlServer one.
                Case "Byte[]"
                  If ClientNetType Is GetType(String) Then
                    If ServerType = DbServerType.PostgreSQL Then
                      AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringPostgreSql)
                    Else
                      AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer)
                    End If
                  ElseIf ClientNetType Is GetType(Guid) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToGuid)
                  ElseIf ClientNetType Is GetType(UInt64) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToULong)
                  End If

                Case "Decimal"
                  If ClientNetType Is GetType(TimeSpan) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertDecimalToTimeSpan)
                  End If

                Case "Double"
                  If ClientNetType Is GetType(TimeSpan) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertDecimalToTimeSpan)
                  End If

                Case "Int32"
                  If ClientNetType Is GetType(UInt64) Then
                    AddConverter(i, ClientNetType, AddressOf DbDataReaderCommonFunctions.ConvertToULong)
                  End If
              End Select

            ' BitArray and MySqlDateTime sources get a fixed target type (String and DateTime)
            ' whatever ClientNetType is.
            Case "System.Collections"
              If SourceNetTypeName = "BitArray" Then
                AddConverter(i, GetType(String), AddressOf DbDataReaderCommonFunctions.ConvertBitArrayToString)
              End If

            Case "MySql.Data.Types", "MySqlConnector"
              If SourceNetTypeName = "MySqlDateTime" Then
                AddConverter(i, GetType(DateTime), AddressOf DbDataReaderSpecificFunctions.ConvertMySqlDateTimeStrong)
              End If

          End Select
        End If
      End If

      ' The padding keeps "required:" aligned. The " => name" and " *" parts add 6 plus the name's
      ' length, so for a DataTimeOffset target (14 characters) 20 − 20 = 0 spaces are added, and
      ' when the types match, 20 spaces are added.
      Trace.WriteLineIf(TraceDbReaderHelper.Enabled, String.Format(CultureInfo.InvariantCulture, "{0,-2} {1,-25} {2,-28} => {3,-14}{4}{5}{6}", i, ColumnNames(i), DataTypeNames(i), SourceDataTypes(i)?.Name, If(SourceDataTypes(i) Is DataTypes(i), Nothing, " => " & DataTypes(i).Name), If(SourceDataTypes(i) Is DataTypes(i), Nothing, " *"), If(ClientNetType Is Nothing OrElse ClientNetType Is DataTypes(i), Nothing, New String(" "c, Math.Max(0, 20 - If(SourceDataTypes(i) Is DataTypes(i), 0, 6 + DataTypes(i).Name.Length))) & " required: " & ClientNetType.Name)))
    Next

  End Sub

  ''' <summary>
  ''' Unlike the two-argument overload, this also rewrites DataTypes and DataTypeNames, so
  ''' LoadDataTable creates the column with the converted type and the trace shows the .NET type
  ''' name.
  ''' </summary>
  Friend Sub AddConverter(columnIndex As Integer, targetType As Type, convertFunction As Func(Of Object, Object))
    DataTypes(columnIndex) = targetType
    DataTypeNames(columnIndex) = targetType.Name
    ConverterColumns.Add(columnIndex)
    ConverterFunctions.Add(convertFunction)
  End Sub


  ''' <summary>
  ''' Rebuilds dt's columns from the recorded names and types, then loads every remaining row
  ''' through GetValues, so the per-column readers and converters apply to each row.
  ''' </summary>
  Friend Sub LoadDataTable(dt As DataTable)
    If ColumnNames Is Nothing Then Exit Sub
    ' The primary key is cleared first so that the existing key does not refer to the columns that
    ' are about to be removed.
    dt.PrimaryKey = Nothing
    dt.Columns.Clear()
    Dim n = ColumnNames.Length
    For icol = 0 To ColumnNames.Length - 1
      Dim type = If(DataTypes(icol), GetType(Object)),
        dc = New DataColumn(ColumnNames(icol), type)
      dt.Columns.Add(dc)
    Next
    ' BeginLoadData suspends notifications, index upkeep and constraints during the bulk load; the
    ' Finally block makes sure EndLoadData restores them even when a read or a converter throws.
    dt.BeginLoadData()
    Try
      While Reader.Read
        Dim values(n - 1) As Object
        GetValues(values)
        ' With no primary key set, each LoadDataRow call appends a new row, and the True argument
        ' accepts its changes right away.
        dt.LoadDataRow(values, True)
      End While
    Finally
      dt.EndLoadData()
    End Try
    dt.AcceptChanges()
  End Sub

  ''' <summary>
  ''' Both parameters are ByRef, so a detector can rename the type name and set the target type.
  ''' Leaving the type as Nothing tells ReadFields to use the reader's type.
  ''' </summary>
  Private Delegate Sub DetectFunction(ordinal As Integer, ByRef typeName As String, ByRef type As Type)

End Class
End Namespace
