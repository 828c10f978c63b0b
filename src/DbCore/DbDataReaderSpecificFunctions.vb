Namespace DbCore

    ''' <summary>
    ''' Converters and readers for values that only one provider returns in a form of its own.
    ''' Provider types are matched by name and read through late binding or reflection, so no
    ''' provider assembly is needed to load this class. The Shared members are stateless; the
    ''' instance members keep state for one DbDataReaderWrapper.
    ''' </summary>
    Friend Class DbDataReaderSpecificFunctions

#Region "Constants"
        ''' <summary>
        ''' Type names of the ODBC SQL types, as System.Data.Odbc names them, by their SQL_TYPE code.
        ''' TIMESTAMP and TYPE_TIMESTAMP share code 93; the ODBC 3 name is used.
        ''' </summary>
        Private Shared ReadOnly OdbcSqlTypeNames As New Dictionary(Of Short, String) From {
            {1, "CHAR"},
            {12, "VARCHAR"},
            {-1, "LONGVARCHAR"},
            {-8, "WCHAR"},
            {-9, "WVARCHAR"},
            {-10, "WLONGVARCHAR"},
            {3, "DECIMAL"},
            {2, "NUMERIC"},
            {5, "SMALLINT"},
            {4, "INTEGER"},
            {7, "REAL"},
            {6, "FLOAT"},
            {8, "DOUBLE"},
            {-7, "BIT"},
            {-6, "TINYINT"},
            {-5, "BIGINT"},
            {-2, "BINARY"},
            {-3, "VARBINARY"},
            {-4, "LONGVARBINARY"},
            {91, "TYPE_DATE"},
            {92, "TYPE_TIME"},
            {93, "TYPE_TIMESTAMP"},
            {-11, "GUID"},
            {-150, "SS_VARIANT"},
            {-151, "SS_UDT"},
            {-152, "SS_XML"},
            {-153, "SS_UTCDATETIME"},
            {-154, "SS_TIME_EX"}
        }

        ''' <summary>
        ''' Text forms in which the SQL Server OLE DB driver hands over sql_variant values of the
        ''' types a COM VARIANT cannot hold: datetimeoffset, datetime2, date and time.
        ''' </summary>
        Private Shared ReadOnly MsOleDbSqlDateTimeOffsetFormats As String() = {
            "yyyy'-'MM'-'dd' 'HH':'mm':'ss' 'zzz",
            "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'FFFFFFF' 'zzz"}
        Private Shared ReadOnly MsOleDbSqlDateTimeFormats As String() = {
            "yyyy'-'MM'-'dd' 'HH':'mm':'ss",
            "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'FFFFFFF",
            "yyyy'-'MM'-'dd"}
        Private Shared ReadOnly MsOleDbSqlTimeFormats As String() = {
            "hh':'mm':'ss",
            "hh':'mm':'ss'.'FFFFFFF"}

        Private Const NonPublicInstance As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
#End Region

#Region "Fields"
        ''' <summary>
        ''' Private members of System.Data.Odbc read by GetDbType and FixOdbcSchema, fetched once
        ''' from the first OdbcDataReader.
        ''' </summary>
        Private Shared OdbcDataCacheFI As Reflection.FieldInfo
        Private Shared OdbcGetSchemaMI, OdbcGetSqlTypeMI As Reflection.MethodInfo
        Private Shared ReadOnly OdbcReflectionLock As New Object()

        ''' <summary>
        ''' Columns whose object could not be built, for example because the assembly of a SQL
        ''' Server CLR type is missing. They are read as bytes from then on, so the failure costs
        ''' one exception per column rather than one per row.
        ''' </summary>
        Private ReadOnly BytesOnlyColumns As New HashSet(Of Integer)
#End Region

        ''' <summary>
        ''' True once a SQL Server time or datetimeoffset column of the ODBC driver has been set to
        ''' be read as VARBINARY. The driver then hands over its SQL_SS_TIME2_STRUCT and
        ''' SQL_SS_TIMESTAMPOFFSET_STRUCT as bytes, which the ReadSqlServerOdbc readers decode.
        ''' </summary>
        Friend Property SqlServerOdbcTimeTypeFixed As Boolean

#Region "PostgreSQL"
        ''' <summary>
        ''' Gives a cidr value in the server's text form, address/prefix length, e.g.
        ''' "192.168.0.0/24". Npgsql returns NpgsqlCidr (NpgsqlInet in some versions) or a tuple of
        ''' IPAddress and prefix length.
        ''' </summary>
        Friend Shared Function ConvertCidrToString(ByVal value As Object) As Object

            If value Is Nothing OrElse TypeOf value Is String Then Return value

            If TypeOf value Is ValueTuple(Of System.Net.IPAddress, Integer) Then
                Dim t = CType(value, ValueTuple(Of System.Net.IPAddress, Integer))
                Return t.Item1.ToString() & "/" & t.Item2.ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            Select Case value.GetType.Name
                Case "NpgsqlCidr", "NpgsqlInet"
                    Dim v As Object = value
                    Return v.Address.ToString() & "/" & CInt(v.Netmask).ToString(Globalization.CultureInfo.InvariantCulture)
            End Select

            Return value.ToString()

        End Function

        ''' <summary>
        ''' Gives a macaddr or macaddr8 value in the server's text form, lowercase hex pairs joined
        ''' by colons, e.g. "08:00:2b:01:02:03". PhysicalAddress.ToString has no separators.
        ''' </summary>
        Friend Shared Function ConvertMacaddrToString(ByVal value As Object) As Object

            Dim address = TryCast(value, System.Net.NetworkInformation.PhysicalAddress)
            If address Is Nothing Then Return value

            Dim bytes = address.GetAddressBytes()
            Dim parts(bytes.Length - 1) As String
            For i As Integer = 0 To bytes.Length - 1
                parts(i) = bytes(i).ToString("x2", Globalization.CultureInfo.InvariantCulture)
            Next
            Return String.Join(":", parts)

        End Function

        ''' <summary>
        ''' Gives a timetz value, which Npgsql returns as a DateTimeOffset, in the server's text
        ''' form: the time with up to six fraction digits and the offset, as "+03" for whole hours
        ''' or "+05:30". For example 12:00:00.5 at +03:00 gives "12:00:00.5+03".
        ''' </summary>
        Friend Shared Function ConvertPgSqlTimeTz(ByVal value As Object) As Object

            If Not TypeOf value Is DateTimeOffset Then Return value

            Dim o As DateTimeOffset = CType(value, DateTimeOffset)
            ' F digits drop trailing zeros, and the dot too when the fraction is zero.
            Dim format As String = If(o.Offset.Minutes = 0, "HH':'mm':'ss.FFFFFFzz", "HH':'mm':'ss.FFFFFFzzz")
            Return o.ToString(format, Globalization.CultureInfo.InvariantCulture)

        End Function
#End Region

#Region "SQL Server"
        ''' <summary>
        ''' Converts a sql_variant value read through the SQL Server OLE DB driver. A COM VARIANT
        ''' has no place for datetimeoffset, datetime2, date and time, so the driver hands these
        ''' over as text; text in exactly one of their forms is turned back into DateTimeOffset,
        ''' DateTime or TimeSpan. Every other value passes unchanged.
        ''' </summary>
        Friend Shared Function ConvertMsOleDbSqlObject(ByVal value As Object) As Object

            Dim s As String = TryCast(value, String)
            If String.IsNullOrEmpty(s) Then Return value

            Dim offset As DateTimeOffset
            If DateTimeOffset.TryParseExact(s, MsOleDbSqlDateTimeOffsetFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, offset) Then
                Return offset
            End If

            Dim dt As DateTime
            If DateTime.TryParseExact(s, MsOleDbSqlDateTimeFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
                Return dt
            End If

            Dim ts As TimeSpan
            If TimeSpan.TryParseExact(s, MsOleDbSqlTimeFormats, Globalization.CultureInfo.InvariantCulture, ts) Then
                Return ts
            End If

            Return value

        End Function

        ''' <summary>
        ''' Reads a column of a SQL Server CLR type (geography, geometry, hierarchyid or a user
        ''' type) as text. The object's ToString gives the text, e.g. well-known text for
        ''' geography. Where the object cannot be built, as when the type's assembly is missing,
        ''' the serialized bytes are returned as "0x" hex text instead.
        ''' </summary>
        Friend Function ReadSqlServerObjectOrBytes(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader.IsDBNull(ordinal) Then Return Nothing

            If Not BytesOnlyColumns.Contains(ordinal) Then
                Dim value As Object
                Try
                    value = reader.GetValue(ordinal)
                Catch ex As Exception
                    ' The error differs by client version (a missing assembly, a failed cast);
                    ' a reader that is really broken fails again on the byte read below.
                    BytesOnlyColumns.Add(ordinal)
                    value = Nothing
                End Try

                If Not BytesOnlyColumns.Contains(ordinal) Then
                    If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
                    Dim valueBytes = TryCast(value, Byte())
                    If valueBytes IsNot Nothing Then
                        Return DbDataReaderCommonFunctions.ConvertByteArrayToHexString(valueBytes, DbDataReaderCommonFunctions.BinaryPrefixDefault, Nothing)
                    End If
                    Return value.ToString()
                End If
            End If

            Dim bytes = ReadAllBytes(reader, ordinal)
            If bytes Is Nothing Then Return Nothing
            Return DbDataReaderCommonFunctions.ConvertByteArrayToHexString(bytes, DbDataReaderCommonFunctions.BinaryPrefixDefault, Nothing)

        End Function

        ''' <summary>
        ''' Reads a datetimeoffset column of the SQL Server ODBC driver. Once the column is read as
        ''' VARBINARY, the bytes are the driver's SQL_SS_TIMESTAMPOFFSET_STRUCT: year, month, day,
        ''' hour, minute, second (2 bytes each), fraction in nanoseconds (4 bytes), and the offset
        ''' hours and minutes (2 bytes each), in machine byte order. The date and time are local to
        ''' the offset. Any other value goes through the common string conversion.
        ''' </summary>
        Friend Function ReadSqlServerOdbcDateTimeOffset(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader.IsDBNull(ordinal) Then Return Nothing

            Dim value As Object = reader.GetValue(ordinal)
            Dim bytes = TryCast(value, Byte())
            If SqlServerOdbcTimeTypeFixed AndAlso bytes IsNot Nothing AndAlso bytes.Length >= 20 Then
                Dim clock As New DateTime(BitConverter.ToInt16(bytes, 0), BitConverter.ToUInt16(bytes, 2), BitConverter.ToUInt16(bytes, 4),
                                          BitConverter.ToUInt16(bytes, 6), BitConverter.ToUInt16(bytes, 8), BitConverter.ToUInt16(bytes, 10))
                ' 100 nanoseconds to a tick.
                clock = clock.AddTicks(BitConverter.ToUInt32(bytes, 12) \ 100)
                ' The minutes carry the sign of the hours, e.g. -5 and -30 for -05:30.
                Dim offset As New TimeSpan(BitConverter.ToInt16(bytes, 16), BitConverter.ToInt16(bytes, 18), 0)
                Return New DateTimeOffset(clock, offset)
            End If

            Return DbDataReaderCommonFunctions.ConvertToDateTimeOffset(value)

        End Function

        ''' <summary>
        ''' Reads a time column of the SQL Server ODBC driver. Once the column is read as
        ''' VARBINARY, the bytes are the driver's SQL_SS_TIME2_STRUCT: hour, minute and second
        ''' (2 bytes each), two bytes of padding, and the fraction in nanoseconds (4 bytes at
        ''' offset 8). Any other value goes through the common string conversion.
        ''' </summary>
        Friend Function ReadSqlServerOdbcTime(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader.IsDBNull(ordinal) Then Return Nothing

            Dim value As Object = reader.GetValue(ordinal)
            Dim bytes = TryCast(value, Byte())
            If SqlServerOdbcTimeTypeFixed AndAlso bytes IsNot Nothing AndAlso bytes.Length >= 12 Then
                Dim time As New TimeSpan(BitConverter.ToUInt16(bytes, 0), BitConverter.ToUInt16(bytes, 2), BitConverter.ToUInt16(bytes, 4))
                Return time.Add(TimeSpan.FromTicks(BitConverter.ToUInt32(bytes, 8) \ 100))
            End If

            Return DbDataReaderCommonFunctions.ConvertToTimeSpan(value)

        End Function

        ''' <summary>
        ''' Reads the whole field as bytes: through GetSqlBytes where the reader has it (SQL Server
        ''' gives the serialized form of a CLR type that way without loading its assembly),
        ''' otherwise through GetBytes.
        ''' </summary>
        Private Shared Function ReadAllBytes(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Byte()

            Dim getSqlBytes = reader.GetType().GetMethod("GetSqlBytes", New Type() {GetType(Integer)})
            If getSqlBytes IsNot Nothing Then
                Dim sqlBytes As Object = getSqlBytes.Invoke(reader, New Object() {ordinal})
                If sqlBytes Is Nothing OrElse sqlBytes.IsNull Then Return Nothing
                Return CType(sqlBytes.Value, Byte())
            End If

            Dim length = reader.GetBytes(ordinal, 0, Nothing, 0, 0)
            Dim buffer(CInt(length) - 1) As Byte
            Dim read As Long = 0
            While read < length
                Dim n = reader.GetBytes(ordinal, read, buffer, CInt(read), CInt(length - read))
                If n <= 0 Then Exit While
                read += n
            End While
            Return buffer

        End Function
#End Region

#Region "Oracle"
        ''' <summary>
        ''' Reads a TIMESTAMP WITH TIME ZONE column of ODP.NET with its offset. GetValue gives a
        ''' DateTime and drops the offset, so the OracleTimeStampTZ is read instead.
        ''' </summary>
        Friend Shared Function ReadOracleDateTimeOffset(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader.IsDBNull(ordinal) Then Return Nothing

            Dim r As Object = reader
            Dim tz As Object = r.GetOracleTimeStampTZ(ordinal)
            If tz.IsNull Then Return Nothing

            Dim clock As DateTime = DateTime.SpecifyKind(CDate(tz.Value), DateTimeKind.Unspecified)
            Dim offset As TimeSpan = CType(tz.GetTimeZoneOffset(), TimeSpan)
            Return New DateTimeOffset(clock, offset)

        End Function

        ''' <summary>
        ''' Gives an INTERVAL YEAR TO MONTH value, which ODP.NET returns as a count of months
        ''' (Int64) or as an OracleIntervalYM, in the server's text form: sign, years, months, e.g.
        ''' "+02-03" for 27 months and "-01-06" for -18.
        ''' </summary>
        Friend Shared Function ConvertOracleIntervalYM(ByVal value As Object) As Object

            Dim months As Long
            If TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Decimal Then
                months = CLng(value)
            ElseIf value IsNot Nothing AndAlso value.GetType.Name = "OracleIntervalYM" Then
                Dim v As Object = value
                If v.IsNull Then Return Nothing
                months = CLng(v.Value)
            Else
                Return value
            End If

            Dim sign As String = If(months < 0, "-", "+")
            months = Math.Abs(months)
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}{1:00}-{2:00}", sign, months \ 12, months Mod 12)

        End Function
#End Region

#Region "DB2"
        ''' <summary>
        ''' Gives a DB2 XML value as plain XML text. The server serializes it with a byte order mark
        ''' and an XML declaration naming the encoding of the transfer (UTF-16), which would be
        ''' wrong once the text is written out in another encoding, so both are removed. Bytes are
        ''' decoded by their byte order mark, UTF-8 without one.
        ''' </summary>
        Friend Shared Function ConvertDb2Xml(ByVal value As Object) As Object

            Dim s As String
            Dim bytes = TryCast(value, Byte())
            If bytes IsNot Nothing Then
                Using reader As New System.IO.StreamReader(New System.IO.MemoryStream(bytes), System.Text.Encoding.UTF8, True)
                    s = reader.ReadToEnd()
                End Using
            Else
                s = TryCast(value, String)
                If s Is Nothing Then Return value
            End If

            s = s.TrimStart(ChrW(&HFEFF))
            If s.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) Then
                Dim declarationEnd As Integer = s.IndexOf("?>", StringComparison.Ordinal)
                If declarationEnd > 0 Then
                    s = s.Substring(declarationEnd + 2).TrimStart()
                End If
            End If

            Return s

        End Function
#End Region

#Region "NuoDB"
        ''' <summary>
        ''' Reads a NuoDB time column as a TimeSpan. The driver may give the time as a DateTime, a
        ''' TimeSpan or text; each is reduced to the time of day.
        ''' </summary>
        Friend Shared Function ConvertNuoDbTimeSpan(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader.IsDBNull(ordinal) Then Return Nothing

            Dim value As Object = reader.GetValue(ordinal)
            If TypeOf value Is TimeSpan Then Return value

            Return DbDataReaderCommonFunctions.ConvertToTimeSpan(value)

        End Function
#End Region

#Region "Snowflake"
        ''' <summary>
        ''' Gives a Snowflake TIME value as a TimeSpan. The driver returns a DateTime whose time of
        ''' day is the value; text may carry up to nine fraction digits, of which the seven a
        ''' TimeSpan holds are kept.
        ''' </summary>
        Friend Shared Function ConvertSnowflakeTime(ByVal value As Object) As Object

            If TypeOf value Is DateTime Then Return CDate(value).TimeOfDay

            Dim s As String = TryCast(value, String)
            If s IsNot Nothing Then
                Dim dot As Integer = s.IndexOf("."c)
                If dot >= 0 AndAlso s.Length - dot - 1 > 7 Then
                    s = s.Substring(0, dot + 8)
                End If
                Return DbDataReaderCommonFunctions.ConvertToTimeSpan(s)
            End If

            Return DbDataReaderCommonFunctions.ConvertToTimeSpan(value)

        End Function

        ''' <summary>
        ''' Gives a TIMESTAMP_LTZ value as a local DateTime. The driver returns a DateTimeOffset;
        ''' the column holds a point in time shown in the local time zone, so the offset is
        ''' applied and dropped. Text is parsed first.
        ''' </summary>
        Friend Function ConvertSnowflakeTimestampLtzToDateTime(ByVal value As Object) As Object

            Dim converted As Object = value
            If TypeOf value Is String Then
                converted = DbDataReaderCommonFunctions.ConvertToDateTimeOffset(value)
            End If

            If TypeOf converted Is DateTimeOffset Then
                Return CType(converted, DateTimeOffset).LocalDateTime
            End If

            Return value

        End Function
#End Region

#Region "MySQL"
        ''' <summary>
        ''' Gives the DateTime of a MySqlDateTime (MySqlConnector or MySql.Data), or of a DateTime.
        ''' False for Nothing, other types, and MySQL's zero or partial dates such as 0000-00-00,
        ''' which no DateTime can hold.
        ''' </summary>
        Friend Shared Function TryParseMySqlDateTime(ByVal value As Object, ByRef dt As DateTime) As Boolean

            If value Is Nothing Then Return False

            If TypeOf value Is DateTime Then
                dt = CDate(value)
                Return True
            End If

            If IsMySqlDateTime(value) Then
                Dim v As Object = value
                If CBool(v.IsValidDateTime) Then
                    dt = CDate(v.GetDateTime())
                    Return True
                End If
            End If

            Return False

        End Function

        ''' <summary>
        ''' Gives a MySQL date as a DateTime with no time part. A zero or partial date comes back as
        ''' its text, e.g. "0000-00-00". Other values pass unchanged.
        ''' </summary>
        Friend Shared Function ConvertMySqlDate(ByVal value As Object) As Object

            Dim dt As DateTime
            If TryParseMySqlDateTime(value, dt) Then Return dt.Date
            If IsMySqlDateTime(value) Then Return FormatMySqlDateTime(value, False)
            Return value

        End Function

        ''' <summary>
        ''' Gives a MySQL datetime or timestamp as a DateTime. A zero or partial value comes back as
        ''' its text, e.g. "0000-00-00 00:00:00". Other values pass unchanged.
        ''' </summary>
        Friend Shared Function ConvertMySqlDateTime(ByVal value As Object) As Object

            Dim dt As DateTime
            If TryParseMySqlDateTime(value, dt) Then Return dt
            If IsMySqlDateTime(value) Then Return FormatMySqlDateTime(value, True)
            Return value

        End Function

        ''' <summary>
        ''' For columns retyped to DateTime, which can hold nothing else: a zero or partial value,
        ''' MySQL's stand-in for a missing date, gives Nothing.
        ''' </summary>
        Friend Shared Function ConvertMySqlDateTimeStrong(ByVal value As Object) As Object

            Dim dt As DateTime
            If TryParseMySqlDateTime(value, dt) Then Return dt
            If IsMySqlDateTime(value) Then Return Nothing
            Return value

        End Function

        Private Shared Function IsMySqlDateTime(ByVal value As Object) As Boolean
            Return value IsNot Nothing AndAlso value.GetType.Name = DbDataReaderAdaptiveFunctions.MySqlDateTime
        End Function

        ''' <summary>
        ''' Writes the parts of a MySqlDateTime as MySQL writes them, with the microseconds only
        ''' when they are not zero.
        ''' </summary>
        Private Shared Function FormatMySqlDateTime(ByVal value As Object, ByVal withTime As Boolean) As String

            Dim v As Object = value
            Dim text As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0000}-{1:00}-{2:00}", CInt(v.Year), CInt(v.Month), CInt(v.Day))
            If withTime Then
                text &= String.Format(Globalization.CultureInfo.InvariantCulture, " {0:00}:{1:00}:{2:00}", CInt(v.Hour), CInt(v.Minute), CInt(v.Second))
                Dim microsecond As Integer = CInt(v.Microsecond)
                If microsecond <> 0 Then
                    text &= "." & microsecond.ToString("000000", Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            Return text

        End Function
#End Region

#Region "ODBC"
        ''' <summary>
        ''' Gives the ODBC SQL type name of a column of an OdbcDataReader, e.g. "WVARCHAR" or
        ''' "TYPE_TIMESTAMP", as System.Data.Odbc names the SQL_TYPE codes. The code is read from
        ''' the reader's column cache, where it stays even when the reader cannot map it to a .NET
        ''' type. For other readers, or where the code cannot be read, the reader's own type name
        ''' is returned.
        ''' </summary>
        Friend Shared Function GetDbType(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As String

            Dim info As Object = GetOdbcSchemaInfo(reader, ordinal)
            If info IsNot Nothing Then
                Dim dbTypeFI = info.GetType().GetField("_dbtype", NonPublicInstance)
                If dbTypeFI IsNot Nothing Then
                    Dim code As Object = dbTypeFI.GetValue(info)
                    If code Is Nothing AndAlso OdbcGetSqlTypeMI IsNot Nothing Then
                        ' GetSqlType stores the code in the cache before mapping it, so the code
                        ' is there even when the mapping throws.
                        Try
                            OdbcGetSqlTypeMI.Invoke(reader, New Object() {ordinal})
                        Catch ex As Reflection.TargetInvocationException
                        End Try
                        code = dbTypeFI.GetValue(info)
                    End If
                    If code IsNot Nothing Then
                        Dim name As String = Nothing
                        If OdbcSqlTypeNames.TryGetValue(System.Convert.ToInt16(code, Globalization.CultureInfo.InvariantCulture), name) Then Return name
                        Return code.ToString()
                    End If
                End If
            End If

            Return If(reader.GetDataTypeName(ordinal), String.Empty)

        End Function

        ''' <summary>
        ''' Makes an OdbcDataReader read a column as another ODBC SQL type, for columns whose type
        ''' the reader cannot map or maps badly. The type is set in the reader's column cache, so
        ''' GetValue fetches the data as that type; typeName and type, when given, replace what
        ''' GetDataTypeName and GetFieldType report. Readers of other providers are left as they
        ''' are.
        ''' </summary>
        ''' <param name="sqlType">ODBC SQL_TYPE code, e.g. -3 for VARBINARY or -10 for WLONGVARCHAR.</param>
        Friend Shared Sub FixOdbcSchema(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer, ByVal sqlType As Short, ByVal typeName As String, ByVal type As Type)

            Dim info As Object = GetOdbcSchemaInfo(reader, ordinal)
            If info Is Nothing Then Return

            Dim infoType = info.GetType()
            Dim dbTypeFI = infoType.GetField("_dbtype", NonPublicInstance)
            If dbTypeFI IsNot Nothing Then
                Dim codeType = If(Nullable.GetUnderlyingType(dbTypeFI.FieldType), dbTypeFI.FieldType)
                dbTypeFI.SetValue(info, [Enum].ToObject(codeType, sqlType))
            End If

            If typeName IsNot Nothing Then
                infoType.GetField("_typename", NonPublicInstance)?.SetValue(info, typeName)
            End If

            If type IsNot Nothing Then
                infoType.GetField("_type", NonPublicInstance)?.SetValue(info, type)
            End If

        End Sub

        ''' <summary>
        ''' Gives the cached column information (DbSchemaInfo) of an OdbcDataReader, or Nothing for
        ''' other readers and when the reader has no cache yet.
        ''' </summary>
        Private Shared Function GetOdbcSchemaInfo(ByVal reader As System.Data.Common.DbDataReader, ByVal ordinal As Integer) As Object

            If reader Is Nothing OrElse reader.GetType().Name <> "OdbcDataReader" Then Return Nothing

            If OdbcDataCacheFI Is Nothing Then
                SyncLock OdbcReflectionLock
                    If OdbcDataCacheFI Is Nothing Then
                        Dim readerType = reader.GetType()
                        Dim cacheFI = readerType.GetField("_dataCache", NonPublicInstance)
                        If cacheFI Is Nothing Then Return Nothing
                        OdbcGetSchemaMI = cacheFI.FieldType.GetMethod("GetSchema", NonPublicInstance Or Reflection.BindingFlags.Public, Nothing, New Type() {GetType(Integer)}, Nothing)
                        OdbcGetSqlTypeMI = readerType.GetMethod("GetSqlType", NonPublicInstance, Nothing, New Type() {GetType(Integer)}, Nothing)
                        OdbcDataCacheFI = cacheFI
                    End If
                End SyncLock
            End If

            If OdbcGetSchemaMI Is Nothing Then Return Nothing

            ' The cache is created when FieldCount is first read.
            Dim cache As Object = OdbcDataCacheFI.GetValue(reader)
            If cache Is Nothing AndAlso reader.FieldCount > 0 Then
                cache = OdbcDataCacheFI.GetValue(reader)
            End If
            If cache Is Nothing Then Return Nothing

            Return OdbcGetSchemaMI.Invoke(cache, New Object() {ordinal})

        End Function
#End Region

    End Class

End Namespace
