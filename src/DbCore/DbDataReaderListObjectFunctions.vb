' Converts database column values into objects suited to spreadsheet cells by overriding the
' type-specific hooks of DbDataReaderAdaptiveFunctions. Values that fit a native cell type are
' returned as numbers, OLE Automation dates or booleans. These include doubles, longs of up to 15
' digits, and times or dates without sub-millisecond parts. Other values become text, mostly with
' QuotePrefix in front so they stay literal. When UseFormatter is set, Formatter supplies the
' culture and formats for that text and must therefore be assigned. The per-column
' IDbReaderColumnContext provides precision flags, and its value function can be swapped, as the
' string path does to skip repeated parsing.
Imports System.Globalization

Namespace DbCore
Friend Class DbDataReaderListObjectFunctions
    Inherits DbDataReaderAdaptiveFunctions

    '* Non-Adaptive configuration properties *
    ' BooleanAsBit
    ' QuotePrefix
    ' ValuesQuoted
    ' BinaryPrefix

    Friend Property BooleanAsBit As Boolean

    ''' <summary>
    ''' This is prepended to text that would otherwise be read as a number, date or formula; a
    ''' leading apostrophe marks a cell as literal text.
    ''' </summary>
    Friend Property QuotePrefix As String = "'"
    Friend Property ValuesQuoted As Boolean = True

    ''' <summary>
    ''' Placed in front of the text produced for byte arrays.
    ''' </summary>
    Friend Property BinaryPrefix As String = "0x"

    '* Adaptive configuration properties *
    ' Formatter
    ' UseFormatter

    Friend Property Formatter As FormatSettings

    ''' <summary>
    ''' When True, the Decimal, TimeSpan, DateTime, DateTimeOffset and PostgreSQL time-with-zone
    ''' text uses Formatter's culture and formats instead of the fixed invariant ones, so Formatter
    ''' must then be non-null.
    ''' </summary>
    Friend Property UseFormatter As Boolean


    '* Overridden functions *
    ' GetvalueDouble
    ' GetvalueLong
    ' GetvalueULong
    ' GetvalueDecimal
    ' GetValue(TimeSpan)
    ' GetValue(DateTime)
    ' GetvalueDateTimeOffset
    ' GetvalueByteArray
    ' GetvalueGuid
    ' GetString

    Private Const ExcelLongMinValue As Long = -999999999999999L
    ''' <summary>
    ''' Values within plus or minus 999,999,999,999,999 have at most 15 digits and are returned
    ''' unchanged as numbers by the Long and ULong overloads.
    ''' </summary>
    Private Const ExcelLongMaxValue As Long = 999999999999999L

    ''' <summary>
    ''' The general long format; it is used for large integers and for time spans that have days or
    ''' fall outside the numeric range.
    ''' </summary>
    Private Const ExcelTimeSpanFormat As String = "G"

    ''' <summary>
    ''' Time of day with seven fractional digits, which is full tick precision, for example
    ''' 01:02:03.1234567.
    ''' </summary>
    Private Const ExcelTimeSpanFormat7 As String = "hh':'mm':'ss'.'fffffff"
    Private Const ExcelDateTimeFormat7 As String = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fffffff"
    Private Const ExcelDateTimeOffsetFormat As String = "yyyy-MM-dd HH:mm:ss zzz"
    Private Const ExcelDateTimeOffsetFormat7 As String = "yyyy-MM-dd HH:mm:ss.fffffff zzz"
    ' Postgres Timestamp with timezone has 26 characters including .fffffff
    ' Postgres Timestamp with timezone has 23 characters including .fff (default)
    ' Postgres Timestamp with timezone has 20 characters, without fraction of second
    ' Postgres Now/CurrentTimeStamp returns 2022-11-23 09:02:30.7833223 +01:00, this is an increase of 7 characters compared to Formatter.ToString()

    Friend Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Converting through Decimal keeps only the Single's significant digits, so 0.1F becomes the
    ''' double 0.1 rather than 0.100000001490116. Values beyond Decimal's range, as well as NaN and
    ''' infinities, throw OverflowException and are instead widened directly.
    ''' </summary>
    Friend Overrides Function [GetValue](ByVal value As Single, ByVal context As IDbReaderColumnContext) As Object
        ' Excel does not have a dedicated data type for Single
        Try
            Return CDbl(CDec(value))
        Catch ex As OverflowException
            Return CDbl(value)
        End Try
    End Function

    Friend Overrides Function [GetValue](ByVal value As Long, ByVal context As IDbReaderColumnContext) As Object
        If value >= ExcelLongMinValue AndAlso value <= ExcelLongMaxValue Then
            Return value
        Else
            ' Builds a 20-digit scientific mantissa; if its last five digits are zero the value
            ' stays numeric, and otherwise it becomes quoted text. For example,
            ' 1000000000000000000 gives 1.0000000000000000000E+018 and stays a number, while
            ' 1234567890123456789 gives 1.2345678901234567890E+018 and becomes
            ' '1234567890123456789.
            If value.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                ' Most Significant 14 Digits are represented in the E19 Format
                Return Me.QuotePrefix & value.ToString(ExcelTimeSpanFormat, CultureInfo.InvariantCulture)
            Else
                Return value
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies the same rule as the Long overload to unsigned values.
    ''' </summary>
    Friend Overrides Function [GetValue](ByVal value As ULong, ByVal context As IDbReaderColumnContext) As Object
        If value >= ExcelLongMinValue AndAlso value <= ExcelLongMaxValue Then
            Return value
        Else
            If value.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                ' Most Significant 14 Digits are represented in the E19 Format
                Return Me.QuotePrefix & value.ToString(ExcelTimeSpanFormat, CultureInfo.InvariantCulture)
            Else
                Return value
            End If
        End If
    End Function

    ''' <summary>
    ''' The Decimal is returned as a Double only when converting back gives the same Decimal. So
    ''' 0.5m becomes 0.5, while 12345678901234567890.12m exceeds Double precision and becomes quoted
    ''' text with up to 29 significant digits.
    ''' </summary>
    Friend Overrides Function [GetValue](ByVal value As Decimal, ByVal context As IDbReaderColumnContext) As Object
        Dim doubleValue As Double = CDbl(value)
        If CDec(doubleValue) = value Then
            ' Can be represented as a Double
            Return doubleValue
        ElseIf Me.UseFormatter = True Then
            ' Most Significant 29 Digits
            Return Me.QuotePrefix & value.ToString("G29", Me.Formatter.Culture)
        Else
            ' Most Significant 29 Digits
            Return Me.QuotePrefix & value.ToString("G29", CultureInfo.InvariantCulture)
        End If
    End Function

    Friend Overrides Function [GetValue](ByVal value As TimeSpan, ByVal context As IDbReaderColumnContext) As Object
        ' A tick remainder modulo 10,000 means precision finer than one millisecond. Once the
        ' context has checked the column, its flag overrides this per-value test.
        Dim hasMicroseconds As Boolean = If(context.TimeSpanChecked, context.HasMicroseconds, value.Ticks Mod 10000L > 0L)

        Dim dateTimeValue As DateTime = Nothing
        ' Negative spans and spans longer than 365 days are returned as quoted text instead of a
        ' number.
        If (value < TimeSpan.Zero OrElse value.TotalDays > 365) Then
            ' Excel only supports dates between 0001-01-01 and 9999-12-31
            If Me.UseFormatter = True Then
                Return Me.QuotePrefix & Me.Formatter.Format(value)
            Else
                Return Me.QuotePrefix & value.ToString(ExcelTimeSpanFormat, CultureInfo.InvariantCulture)
            End If
        ElseIf hasMicroseconds Then
            If Me.UseFormatter = True Then
                ' A positive span under one day is added to DateTime.MinValue and written with the
                ' formatter's time format; any other span uses the formatter's TimeSpan format.
                If value > TimeSpan.Zero AndAlso value.Days = 0 Then
                    Return Me.QuotePrefix & (DateTime.MinValue + value).ToString(Me.Formatter.TimeFormat7, Me.Formatter.Culture)
                Else
                    Return Me.QuotePrefix & value.ToString(Me.Formatter.TimeSpanFormat7, Me.Formatter.Culture)
                End If
            Else
                ' Without a formatter, spans under a day use hh:mm:ss.fffffff, and spans with days
                ' use the general long format, which includes the day count.
                Return Me.QuotePrefix & value.ToString(If(value.Days = 0, ExcelTimeSpanFormat7, ExcelTimeSpanFormat), CultureInfo.InvariantCulture)
            End If
        Else
            ' Without sub-millisecond ticks, the span is added to a fixed base date and returned
            ' as an OLE Automation date number.
            dateTimeValue = New DateTime(599264352000000000L) + value
            Return dateTimeValue.ToOADate
        End If
    End Function


    Friend Overrides Function [GetValue](ByVal value As DateTime, ByVal context As IDbReaderColumnContext) As Object
        ' Uses the same precision test as the TimeSpan overload, but governed by the context's
        ' DateTime flag.
        Dim hasMicroseconds As Boolean = If(context.DateTimeChecked, context.HasMicroseconds, value.Ticks Mod 10000L > 0L)
        If hasMicroseconds = False Then
            ' Dates in Excel do not have values earlier than 1900-01-01
            If value.Year = 1 Then
                Return (New DateTime(599264352000000000L) + value.Subtract(DateTime.MinValue)).ToOADate
            ElseIf value >= New DateTime(599264352000000000L) Then
                Return value.ToOADate
            End If
        End If

        ' Excel does not have a datatype that includes microseconds
        If Me.UseFormatter = True Then
            Return Me.QuotePrefix & value.ToString(Me.Formatter.DateTimeFormat7, Me.Formatter.Culture)
        Else
            Return Me.QuotePrefix & value.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
        End If
    End Function

    Friend Const OADate0 As Date = #12/30/1899#

    Friend Overrides Function [GetValue](ByVal value As DateTimeOffset, ByVal context As IDbReaderColumnContext) As Object
        ' Excel does not have a datatype that includes timezone
        If value.Year = 1 Then
            ' A year-1 offset carries only a time, so its time of day is sent through the TimeSpan
            ' overload.
            Return GetValue(value.TimeOfDay, context)
        ElseIf Me.UseFormatter = True Then
            Return Me.Formatter.Format(value)
        ElseIf value.Ticks Mod 10000000L > 0L Then
            Return value.ToString(ExcelDateTimeOffsetFormat7, CultureInfo.InvariantCulture)
        Else
            Return value.ToString(ExcelDateTimeOffsetFormat, CultureInfo.InvariantCulture)
        End If
    End Function

    Friend Overrides Function [GetValue](ByVal value As Byte(), ByVal context As IDbReaderColumnContext) As Object
        ' Excel does not have a native datatype to store a binary value like a BLOB or ByteArray
        Return DbDataReaderCommonFunctions.ConvertByteArrayToString(value, Me.BinaryPrefix)
    End Function

    Friend Overrides Function [GetValue](ByVal value As Guid, ByVal context As IDbReaderColumnContext) As Object
        ' Guid.ToString produces the hyphenated 32-digit form.
        Return value.ToString
    End Function

    Friend Overrides Function [GetValue](ByVal value As Boolean, ByVal context As IDbReaderColumnContext) As Object
        ' With BooleanAsBit, True and False become the integers 1 and 0; otherwise the Boolean
        ' itself is returned.
        If Me.BooleanAsBit = True Then
            Return If(CBool(value) = True, 1, 0)
        Else
            Return CBool(value)
        End If
    End Function

    Friend Overrides Function [GetMySqlDateValue](ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
        ' The MySQL conversion may or may not produce a Date. Only a Date is routed through the
        ' DateTime overload; anything else passes through unchanged.
        value = DbDataReaderSpecificFunctions.ConvertMySqlDate(value)
        If TypeOf (value) Is Date Then
            Return Me.GetValue(CDate(value), context)
        Else
            Return value
        End If
    End Function

    Friend Overrides Function [GetMySqlDateTimeValue](ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
        value = DbDataReaderSpecificFunctions.ConvertMySqlDateTime(value)
        If TypeOf (value) Is Date Then
            Return Me.GetValue(CDate(value), context)
        Else
            Return value
        End If
    End Function

    Friend Overrides Function [GetPgSqlTimeStampTzValue](ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
        ' Only DateTimeOffset values are converted; other types are returned unchanged.
        If TypeOf (value) Is DateTimeOffset Then
            Dim dateTimeTzValue As DateTimeOffset = CType(value, DateTimeOffset)
            ' Convert to the local timezone as no information about the timezone or offset have been stored in the database.
            dateTimeTzValue = TimeZoneInfo.ConvertTime(dateTimeTzValue, TimeZoneInfo.Local)
            ' After the shift to the local offset, the value follows the DateTimeOffset rules,
            ' including the choice of fractional-second format.
            Return Me.GetValue(dateTimeTzValue, context)
        Else
            Return value
        End If
    End Function

    Friend Overrides Function [GetPgSqlTimeTzValue](ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
        If TypeOf (value) Is DateTimeOffset Then
            Dim dateTimeTzValue As DateTimeOffset = CType(value, DateTimeOffset)
            ' Precision comes from the context's DateTime flags when they are set. Otherwise,
            ' microseconds means a remainder below one millisecond and milliseconds means any
            ' fraction of a second, so a value with microseconds also counts as having
            ' milliseconds.
            Dim hasMicroseconds As Boolean = If(context.DateTimeChecked, context.HasMicroseconds, dateTimeTzValue.Ticks Mod 10000L > 0L)
            Dim hasMilliseconds As Boolean = If(context.DateTimeChecked, context.HasMilliseconds, hasMicroseconds OrElse dateTimeTzValue.Ticks Mod 10000000L > 0L)
            ' Falls back to the invariant culture when no formatter is used.
            Dim culture As CultureInfo = If(Me.UseFormatter = True, Me.Formatter.Culture, CultureInfo.InvariantCulture)
            If hasMicroseconds Then
                Return dateTimeTzValue.ToString("HH:mm:ss.fffffff zzz", culture)
            ElseIf hasMilliseconds Then
                Return dateTimeTzValue.ToString("HH:mm:ss.fff zzz", culture)
            Else
                ' OriginalTimeFormat
                Return dateTimeTzValue.ToString("HH:mm:ss zzz", culture)
            End If
        ElseIf TypeOf (value) Is TimeSpan Then
            Dim timeSpanValue As TimeSpan = CType(value, TimeSpan)
            ' A bare time is placed on today's date with the machine's local offset, then
            ' formatted by the DateTimeOffset branch above, so the printed offset is the local
            ' one.
            Dim dateTimeTzValue As DateTimeOffset = New DateTimeOffset(Date.Now.Date.Add(timeSpanValue))
            Return Me.GetPgSqlTimeTzValue(dateTimeTzValue, context)
        Else
            Return value
        End If
    End Function

    Friend Overrides Function [GetPgSqlIntervalValue](ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
        Dim dataTypeText As String = Nothing
        If TypeOf (value) Is TimeSpan Then
            Dim timeSpanValue As TimeSpan = CType(value, TimeSpan)
            ' Derives precision the same way as the time-with-zone path, but from the context's
            ' TimeSpan flags.
            Dim hasMicroseconds As Boolean = If(context.TimeSpanChecked, context.HasMicroseconds, If(timeSpanValue.Ticks Mod 10000L <> 0L, True, False))
            Dim hasMilliseconds As Boolean = If(context.TimeSpanChecked, context.HasMilliseconds, If(hasMicroseconds, True, If(timeSpanValue.Ticks Mod 10000000L <> 0L, True, False)))
            If hasMicroseconds Then
                ' OriginalTimeFormat
                dataTypeText = timeSpanValue.ToString("d' 'hh':'mm':'ss'.'fffffff", CultureInfo.InvariantCulture)
            ElseIf hasMilliseconds Then
                ' OriginalTimeFormat
                dataTypeText = timeSpanValue.ToString("d' 'hh':'mm':'ss'.'fff", CultureInfo.InvariantCulture)
            Else
                ' OriginalTimeFormat
                dataTypeText = timeSpanValue.ToString("d' 'hh':'mm':'ss", CultureInfo.InvariantCulture)
            End If
            ' Custom TimeSpan formats print no sign, so a negative interval gets its minus added
            ' explicitly, behind QuotePrefix. For example, minus one day two hours prints as '-1
            ' 02:00:00, while non-negative intervals get no prefix.
            If timeSpanValue < TimeSpan.Zero Then
                dataTypeText = Me.QuotePrefix & "-" & dataTypeText
            End If
            Return dataTypeText
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' deepCheck starts as True, so values are parsed. Once one looks numeric or like a date, the
    ''' context's value function is replaced with GetStringQuoted. Later calls through this context
    ''' then quote digit-led or digit-ended text without parsing.
    ''' </summary>
    Friend Overrides Function [GetValue](ByVal value As String, ByVal context As IDbReaderColumnContext) As Object
        Dim deepCheck As Boolean = True
        value = GetStringValue(value, deepCheck, Me.QuotePrefix)
        If deepCheck = False Then
            context.GetValue = AddressOf Me.[GetStringQuoted]
        End If
        Return value
    End Function

    Friend Function [GetStringQuoted](ByVal value As Object, context As IDbReaderColumnContext) As Object
        Dim deepcheck As Boolean = False
        ' With deepCheck False, GetStringValue quotes by first and last character alone and never
        ' parses.
        Return GetStringValue(CType(value, String), deepcheck, Me.QuotePrefix)
    End Function

    ''' <summary>
    ''' Returns the value either unchanged, prefixed with quotePrefix or shortened. The ByRef
    ''' deepCheck is cleared when a parse finds a number or a date.
    ''' </summary>
    Friend Shared Function GetStringValue(value As String, ByRef deepCheck As Boolean, quotePrefix As String) As String
        If value Is Nothing Then
            Return Nothing

        ElseIf value.Length = 0 Then
            Return value

        ElseIf value.Length >= 32767 Then
            ' Text of 32767 characters or more is cut to its first 32767 characters and returned
            ' without the prefix checks below.
            Return value.Substring(0, 32767)

        Else
            ' Prevent formulas from being automatically executed
            ' When equal sign is at position 0, add a leading apostrophe to make it explicitly a string
            ' Always put a leading apostrophe in front of a cell containing a numeric (biginteger) identifier
            ' DateTime and TimeSpan values are supported as strings and quoted

            If value.Chars(0) = "="c OrElse value.Chars(0) = "'"c OrElse value.Chars(0) = "@"c OrElse value.Chars(0) = "+"c OrElse value.Chars(0) = "-"c Then
                ' A leading =, ', @, + or - always gets the prefix, so "-5" and "=A1" remain
                ' literal text.
                Return quotePrefix & value
            End If

            If "0123456789".IndexOf(value(0)) >= 0 Then
                If deepCheck = False Then
                    Return quotePrefix & value
                ElseIf Double.TryParse(value, NumberStyles.AllowDecimalPoint Or NumberStyles.AllowExponent Or NumberStyles.AllowThousands Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, Nothing) = True Then
                    deepCheck = False
                    Return quotePrefix & value
                ElseIf DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing) = True Then
                    deepCheck = False
                    Return quotePrefix & value
                End If
            End If

            ' Text of six or more characters ending in a digit is tested as a date, which catches
            ' forms that start with letters; with deepCheck False it is quoted without parsing.
            If value.Length >= 6 Then
                If "0123456789".IndexOf(value.Chars(value.Length - 1)) >= 0 Then
                    If deepCheck = False Then
                        Return quotePrefix & value
                    ElseIf DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing) = True Then
                        deepCheck = False
                        Return quotePrefix & value
                    End If
                End If
            End If

            Return value
        End If
    End Function

    ''' <summary>
    ''' Dictionary and list values are not converted; each becomes Nothing.
    ''' </summary>
    Friend Overrides Function [GetDictionaryValue](value As Object, context As IDbReaderColumnContext) As Object
        Return Nothing
    End Function

    Friend Overrides Function [GetListValue](value As Object, context As IDbReaderColumnContext) As Object
        Return Nothing
    End Function

End Class
End Namespace
