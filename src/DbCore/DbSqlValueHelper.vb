' Turns .NET values into SQL literal text for several database servers. GetExcelType sorts a
' runtime value into a DbExcelType category. FormatSqlValue reads a column's DbDataTypeProperties
' (its ExcelType, SqlValueFormat and ToStringFormat), parses the value for that category, and
' renders it per category and server type through a composite format whose {0} receives the text.
' String content goes through FormatSqlString, which doubles single quotes and escapes backslashes
' for MySQL; for long Oracle and DB2 text it hands off to SplitString, which joins chunks with ||.
' Null values, empty formats and unparseable values fall back to NULL or to FormatSqlString.
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace DbCore
    Friend NotInheritable Class DbSqlValueHelper

        ''' <summary>
        ''' The private constructor blocks instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Excel Types"

        ''' <summary>
        ''' Lookup is by exact runtime type, so any type not listed here, including arrays other
        ''' than Byte(), yields Unknown in GetExcelType. All integer widths, signed or not, share
        ''' Integer, and Single, Double and Decimal share Double.
        ''' </summary>
        Private Shared ReadOnly ExcelTypeDictionary As New Dictionary(Of Type, DbExcelType) _
            From {{GetType(Boolean), DbExcelType.Boolean},
                  {GetType(Byte), DbExcelType.Integer},
                  {GetType(SByte), DbExcelType.Integer},
                  {GetType(Int16), DbExcelType.Integer},
                  {GetType(UInt16), DbExcelType.Integer},
                  {GetType(Int32), DbExcelType.Integer},
                  {GetType(UInt32), DbExcelType.Integer},
                  {GetType(Int64), DbExcelType.Integer},
                  {GetType(UInt64), DbExcelType.Integer},
                  {GetType(Single), DbExcelType.Double},
                  {GetType(Double), DbExcelType.Double},
                  {GetType(Decimal), DbExcelType.Double},
                  {GetType(Char), DbExcelType.String},
                  {GetType(String), DbExcelType.String},
                  {GetType(Date), DbExcelType.DateTime},
                  {GetType(TimeSpan), DbExcelType.Time},
                  {GetType(DateTimeOffset), DbExcelType.DateTimeOffset},
                  {GetType(Guid), DbExcelType.Guid},
                  {GetType(Byte()), DbExcelType.Binary}}

        ''' <summary>
        ''' Returns Unknown for Nothing or an unmapped type. Date values are refined by their parts:
        ''' a midnight value becomes Date, and a value on Date.MinValue's day or on OLE automation
        ''' day zero becomes Time. For example, 14:30 on Date.MinValue's day gives Time, while a
        ''' plain midnight date gives Date.
        ''' </summary>
        Public Shared Function GetExcelType(ByVal value As Object) As DbExcelType
            Dim excelType As DbExcelType = DbExcelType.Unknown
            If value Is Nothing Then Return excelType

            Dim valueType As Type = value.GetType
            If Not ExcelTypeDictionary.TryGetValue(valueType, excelType) Then Return DbExcelType.Unknown

            If excelType = DbExcelType.DateTime Then
                ' Analyse DateTime value
                Dim datetimeValue As Date = CDate(value)
                ' This check must come first because Date.MinValue is itself a midnight value and
                ' would otherwise be reported as Date.
                If datetimeValue = Date.MinValue Then Return excelType ' Keep Datetime value
                If datetimeValue.Date = datetimeValue Then Return DbExcelType.Date ' Non-negative Date value
                ' The midnight test above runs first, so midnight on either base day still comes
                ' out as Date, not Time.
                If datetimeValue.Date = Date.MinValue Then Return DbExcelType.Time ' Non-negative Time in .NET dataReader
                If datetimeValue.Date = OleMinDate Then Return DbExcelType.Time ' Non-negative Time in OleDataReader
            End If

            Return excelType
        End Function

        ''' <summary>
        ''' This is OLE automation date zero, the base day that the comment in GetExcelType ties to
        ''' time values read through OleDataReader.
        ''' </summary>
        Private Shared ReadOnly OleMinDate As Date = Date.FromOADate(0)

#End Region

#Region "SQL String"

        ''' <summary>
        ''' Uses the server's StringValueFormat as the wrapping format.
        ''' </summary>
        Public Shared Function FormatSqlString(ByVal value As String, ByVal server As DbServer) As String
            Return FormatSqlString(value, server, Nothing)
        End Function

        ''' <summary>
        ''' Nothing becomes the NULL keyword. With no format given, the server's StringValueFormat
        ''' is used, and if that is empty too the text is returned raw, without quote doubling.
        ''' Otherwise quotes are doubled and the format is applied, so O'Neil with format '{0}'
        ''' becomes 'O''Neil'.
        ''' </summary>
        Private Shared Function FormatSqlString(ByVal value As String, ByVal server As DbServer, ByVal format As String) As String
            If value Is Nothing Then Return "NULL"
            If String.IsNullOrEmpty(format) Then
                format = server.StringValueFormat
                If String.IsNullOrEmpty(format) Then Return value
            End If

            value = value.Replace("'", "''")
            ' For MySQL, backslash is recognized as escape character
            Select Case server.ServerType
                Case DbServerType.MySQL
                    ' For example, a\b becomes a\\b, so MySQL reads the backslash literally.
                    value = value.Replace("\", "\\")
                Case DbServerType.Oracle
                    ' Split string value when the length is 4000 or longer
                    Const valueLimitCharacters As Integer = 4000
                    ' The length is measured after quote doubling, so the escaped text is what
                    ' gets chunked. A 4500-character value becomes two formatted chunks of 4000
                    ' and 500 joined with ||.
                    If value.Length >= valueLimitCharacters Then Return SplitString(value, format, valueLimitCharacters)
                Case DbServerType.DB2
                    ' Split string value when the length is 16336 or longer, unless it is passed to XMLPARSE
                    Const valueLimitBytes As Integer = 16336
                    ' The limit is compared against the character count. The format is never empty
                    ' here because of the fallback above, so StartsWith is always called on real
                    ' text.
                    If value.Length >= valueLimitBytes AndAlso Not format.StartsWith("XMLPARSE", StringComparison.Ordinal) Then
                        Return SplitString(value, format, valueLimitBytes)
                    End If
            End Select
            ' Short values, and values for servers without a split rule, are wrapped in a single
            ' format call.
            Return System.String.Format(CultureInfo.InvariantCulture, format, value)
        End Function

        ''' <summary>
        ''' Walks the escaped value in windows of at most limit characters, formats each window and
        ''' joins them with " || ". A window is shortened so that it never separates a CR LF pair or
        ''' a doubled quote. For example, with limit 4 and format '{0}', abc''d becomes 'abc' ||
        ''' '''d'.
        ''' </summary>
        Private Shared Function SplitString(ByVal value As String, ByVal format As String, ByVal limit As Integer) As String
            ' Split string value when long to avoid the scale limit of VARCHAR
            Dim text As New StringBuilder
            Dim position As Integer = 0
            Do While position < value.Length
                Dim length As Integer = value.Length - position
                If length > limit Then length = limit
                ' If the character after the window is LF and the window ends with CR, the window
                ' gives up the CR so the pair stays together in the next chunk.
                If position + length < value.Length AndAlso value.Substring(position + length, 1) = ControlChars.Lf AndAlso value.Substring(position + length - 1, 1) = ControlChars.Cr Then
                    ' Avoid falling on the line break
                    length -= 1
                End If
                Dim quoteCount As Integer = 0
                ' Counts the run of quotes at the end of the window, using the length left after
                ' any line-break adjustment. The count is bounded by length so it never reads
                ' before the chunk start.
                Do While quoteCount < length AndAlso value(position + length - 1 - quoteCount) = "'"c
                    quoteCount += 1
                Loop
                ' Escaped text holds quotes in pairs, so an odd trailing run means the window cut
                ' a pair in half. The last chunk is exempt because nothing follows it.
                If position + length < value.Length AndAlso quoteCount Mod 2 = 1 Then
                    ' Keep a doubled quote within one chunk
                    length -= 1
                End If
                ' The separator goes only between chunks, never before the first one.
                If text.Length > 0 Then
                    text.Append(" || ")
                End If
                text.AppendFormat(CultureInfo.InvariantCulture, format, value.Substring(position, length))

                position += length
            Loop
            Return text.ToString
        End Function

#End Region

#Region "SQL Value"

        ''' <summary>
        ''' This overload passes no culture, leaving culture handling to the parser.
        ''' </summary>
        Public Shared Function FormatSqlValue(ByVal value As Object,
                                              ByVal dataTypeProperties As DbDataTypeProperties,
                                              ByVal isNullable As Boolean) As String
            Return FormatSqlValue(value, dataTypeProperties, isNullable, Nothing)
        End Function

        ''' <summary>
        ''' Throws on missing type properties. It then returns NULL for types with no
        ''' SqlValueFormat, handles Nothing, and adjusts the category for Guid, binary and Object
        ''' columns. After parsing through ExcelValueHelper, it renders the parsed value per
        ''' category, with server-specific branches.
        ''' </summary>
        Public Shared Function FormatSqlValue(ByVal value As Object,
                                              ByVal dataTypeProperties As DbDataTypeProperties,
                                              ByVal isNullable As Boolean,
                                              ByVal culture As CultureInfo) As String
            If dataTypeProperties Is Nothing Then
                Throw New ArgumentNullException("dataTypeProperties")
            End If

            Dim server As DbServer = dataTypeProperties.DataTypes.Server
            Dim excelType As DbExcelType = dataTypeProperties.ExcelType
            Dim sqlValueFormat As String = dataTypeProperties.SqlValueFormat
            ' An empty SqlValueFormat yields NULL even for non-null values, since the type has no
            ' literal form.
            If String.IsNullOrEmpty(sqlValueFormat) Then Return "NULL"
            If value Is Nothing Then
                ' value is a database NULL value
                If Not isNullable AndAlso excelType = DbExcelType.String Then Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, String.Empty)

                Select Case server.ServerType
                    ' For SQL Server CE FLOAT columns, the NULL is cast to float. Every other case
                    ' gets a bare NULL.
                    Case DbServerType.SqlServerCE
                        Select Case dataTypeProperties.DataType.ToUpperInvariant
                            Case "FLOAT"
                                Return "CAST(NULL AS float)"
                        End Select
                End Select
                Return "NULL"
            End If

            Dim parseValue As Object = value
            Select Case excelType
                Case DbExcelType.String
                    ' String columns stored as Binary or Image are rendered through the binary
                    ' branch, but they keep the column's own SqlValueFormat.
                    Select Case dataTypeProperties.DbType
                        Case DbTypeEx.Binary, DbTypeEx.Image
                            excelType = DbExcelType.Binary
                    End Select
                Case DbExcelType.Guid
                    Select Case dataTypeProperties.DbType
                        Case DbTypeEx.Binary, DbTypeEx.Image
                            ' A Guid column stored as binary keeps a parseable Guid string as a
                            ' Guid. A non-Guid string or a byte array switches to the server's
                            ' Binary type properties and format.
                            If TypeOf (value) Is String Then
                                Dim guidValue As Guid
                                If Guid.TryParse(CStr(value), guidValue) Then
                                    value = guidValue
                                Else
                                    excelType = DbExcelType.Binary
                                    dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
                                    sqlValueFormat = dataTypeProperties.SqlValueFormat
                                End If
                            ElseIf TypeOf (value) Is Byte() Then
                                excelType = DbExcelType.Binary
                                dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
                                sqlValueFormat = dataTypeProperties.SqlValueFormat
                            End If
                    End Select
                ' The category comes from the runtime value, and the format from the server's
                ' properties for that category. A category without a format gives NULL.
                Case DbExcelType.Object
                    excelType = GetExcelType(value)
                    dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
                    sqlValueFormat = dataTypeProperties.SqlValueFormat
                    If String.IsNullOrEmpty(sqlValueFormat) Then Return "NULL"
            End Select
            ' When parsing fails, whitespace-only strings become NULL and anything else is written
            ' as text through FormatSqlString with the server's string format.
            If Not ExcelValueHelper.TryParseExcelValue(value, excelType, culture, parseValue) Then
                ' Not a valid Excel-typed value => Return string
                Dim stringValue As String = TryCast(value, String)
                If stringValue IsNot Nothing AndAlso String.IsNullOrWhiteSpace(stringValue) Then Return "NULL"
                Return FormatSqlString(value.ToString, server, Nothing)
            End If
            If parseValue Is Nothing Then Return "NULL"

            Dim toStringFormat As String = dataTypeProperties.ToStringFormat
            Select Case excelType
                ' Integers use plain ToString and skip SqlValueFormat.
                Case DbExcelType.Integer
                    Return parseValue.ToString
                Case DbExcelType.Double
                    ' Invariant culture keeps the decimal separator a period. Decimal uses G29 so
                    ' all of its significant digits are kept.
                    If TypeOf parseValue Is Decimal Then
                        Return CDec(parseValue).ToString("G29", CultureInfo.InvariantCulture)
                    End If
                    Return CDbl(parseValue).ToString("G", CultureInfo.InvariantCulture)
                Case DbExcelType.String
                    ' Passing the column's format lets quoting, escaping and Oracle/DB2 splitting
                    ' apply.
                    Return FormatSqlString(CStr(parseValue), server, sqlValueFormat)
                Case DbExcelType.Date, DbExcelType.DateTime
                    ' For MySQL, a string returned by the parser is inserted as is, without
                    ' applying ToStringFormat.
                    If server.ServerType = DbServerType.MySQL AndAlso TypeOf (parseValue) Is String Then
                        Return System.String.Format(CultureInfo.InvariantCulture, sqlValueFormat, parseValue)
                    End If
                    Dim dateValue As Date = CDate(parseValue)
                    Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, dateValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                Case DbExcelType.Time
                    Dim timeSpanValue As TimeSpan = DirectCast(parseValue, System.TimeSpan)
                    ' A format starting with HHH:mm:ss allows hour counts of 24 or more. A length
                    ' of 9 means no fraction; otherwise the text after the dot is the fraction
                    ' format. For example, 26h 5m 7s gives 26:05:07, and with HHH:mm:ss.fff the
                    ' fraction pattern is fff.
                    If toStringFormat.StartsWith("HHH:mm:ss", StringComparison.Ordinal) Then
                        Dim format As String
                        If timeSpanValue.TotalHours >= 24 Then
                            format = If(toStringFormat.Length = 9, "{0}:{1:mm}:{1:ss}", "{0}:{1:mm}:{1:ss}.{1:" & toStringFormat.Substring(10) & "}")
                            Return String.Format(CultureInfo.InvariantCulture,
                                                 sqlValueFormat,
                                                 String.Format(CultureInfo.InvariantCulture, format, CInt(Math.Truncate(timeSpanValue.TotalHours)), timeSpanValue))
                        Else
                            format = If(toStringFormat.Length = 9, "hh':'mm':'ss", "hh':'mm':'ss'.'" & toStringFormat.Substring(10))
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString(format, CultureInfo.InvariantCulture))
                        End If
                    ElseIf toStringFormat.EndsWith("zzz", StringComparison.Ordinal) Then
                        Dim timeSpanOffsetValue As DateTimeOffset
                        If Not (TypeOf (value) Is String AndAlso
                                DateTimeOffset.TryParseExact(CStr(value), ValueParser.TimeSpanOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, timeSpanOffsetValue)) Then
                            timeSpanOffsetValue = New DateTimeOffset(Date.Now.Date.Add(timeSpanValue))
                        End If
                        Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanOffsetValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                    ElseIf server.ServerType = DbServerType.Oracle Then
                        ' Durations of a day or more use the d hh:mm:ss form, so 1 day 2h 3m 4.5s
                        ' becomes 1 02:03:04.5. The fraction is added only when Milliseconds is
                        ' above zero.
                        If timeSpanValue.TotalHours >= 24 Then
                            If timeSpanValue.Milliseconds > 0 Then
                                Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString("d' 'hh':'mm':'ss'.'FFFFFFF", CultureInfo.InvariantCulture))
                            Else
                                Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString("d' 'hh':'mm':'ss", CultureInfo.InvariantCulture))
                            End If
                        Else
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                        End If
                    ElseIf server.ServerType = DbServerType.NuoDB Then
                        ' With 10,000,000 ticks per second, any sub-second part adds a fraction
                        ' that the plain format would drop.
                        If toStringFormat = "hh':'mm':'ss" AndAlso timeSpanValue.Ticks Mod 10000000 > 0 Then
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString("hh':'mm':'ss'.'FFFFFFF", CultureInfo.InvariantCulture))
                        Else
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                        End If
                    Else
                        Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeSpanValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim dateTimeOffsetValue As DateTimeOffset = DirectCast(parseValue, DateTimeOffset)
                    ' Unless the format starts with H, PostgreSQL values are shifted to UTC with a
                    ' zero offset, so 10:00 +02:00 becomes 08:00 +00:00.
                    If server.ServerType = DbServerType.PostgreSQL AndAlso toStringFormat(0) <> "H"c Then
                        dateTimeOffsetValue = New DateTimeOffset(dateTimeOffsetValue.UtcDateTime)
                    End If
                    Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, dateTimeOffsetValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
                Case DbExcelType.Guid
                    Dim guidValue As Guid = DirectCast(parseValue, Guid)
                    Dim s As String = guidValue.ToString
                    Select Case server.ServerType
                        Case DbServerType.Oracle
                            ' Oracle receives the 32 hex digits without hyphens.
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, s.Replace("-", ""))
                        Case DbServerType.DB2
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, s.ToLowerInvariant)
                        Case Else
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, s)
                    End Select
                Case DbExcelType.Boolean
                    Dim boolValue As Boolean = CBool(parseValue)
                    Select Case server.ServerType
                        Case DbServerType.PostgreSQL
                            ' PostgreSQL takes true/false literals, and other servers take 1/0.
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, If(boolValue, "true", "false"))
                        Case Else
                            Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, If(boolValue, "1", "0"))
                    End Select
                Case DbExcelType.Binary, DbExcelType.Image
                    Dim prefix As String = sqlValueFormat.Substring(2)
                    Dim hexStartsWith As String = Nothing
                    ' When the prefix is one of the known hex markers, the hex text carries the
                    ' marker itself and is returned without SqlValueFormat. X' also gets a closing
                    ' quote.
                    If prefix = "0x" OrElse prefix = "\x" OrElse prefix = "'\" OrElse prefix = "X'" Then hexStartsWith = prefix
                    Dim hexEndsWith As String = If(prefix = "X'", "'", Nothing)
                    If TypeOf (parseValue) Is Byte() Then
                        Dim hexString As String = DbDataReaderCommonFunctions.ConvertByteArrayToHexString(DirectCast(parseValue, Byte()), hexStartsWith, hexEndsWith)
                        If hexStartsWith Is Nothing Then Return System.String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexString)
                        Return hexString
                    Else
                        ' A string already carrying the recognised marker and valid hex digits is
                        ' returned unchanged. Otherwise a 0x, \x or X'...' wrapper is stripped, so
                        ' X'0AFF' yields 0AFF. Non-hex text falls back to a string literal.
                        Dim hexString As String = parseValue.ToString
                        If hexStartsWith IsNot Nothing AndAlso hexString.StartsWith(hexStartsWith, StringComparison.Ordinal) Then
                            Dim prefixedDigits As String = hexString.Substring(hexStartsWith.Length)
                            If hexEndsWith IsNot Nothing AndAlso prefixedDigits.EndsWith(hexEndsWith, StringComparison.Ordinal) Then
                                prefixedDigits = prefixedDigits.Substring(0, prefixedDigits.Length - hexEndsWith.Length)
                            End If
                            If IsHexString(prefixedDigits) Then Return hexString
                        End If
                        Dim hexDigits As String
                        If hexString.StartsWith("0x", StringComparison.Ordinal) OrElse hexString.StartsWith("\x", StringComparison.Ordinal) Then
                            hexDigits = hexString.Substring(2)
                        ElseIf hexString.StartsWith("X'", StringComparison.Ordinal) Then
                            hexDigits = hexString.Substring(2, hexString.Length - 3)
                        Else
                            hexDigits = hexString
                        End If
                        If Not IsHexString(hexDigits) Then Return FormatSqlString(hexString, server, Nothing)
                        Return System.String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexDigits)
                    End If
            End Select
            ' Categories not handled above insert the value object itself, not the parsed value,
            ' into the format.
            Return System.String.Format(CultureInfo.InvariantCulture, sqlValueFormat, value)
        End Function

        ''' <summary>
        ''' Uri.IsHexDigit accepts 0-9, a-f and A-F. An empty string passes, because the loop finds
        ''' no failing character.
        ''' </summary>
        Private Shared Function IsHexString(ByVal value As String) As Boolean
            For Each c As Char In value
                If Not Uri.IsHexDigit(c) Then Return False
            Next
            Return True
        End Function

#End Region

    End Class
End Namespace
