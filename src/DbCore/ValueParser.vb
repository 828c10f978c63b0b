' Converts loosely typed values into TimeSpan, Date, DateTimeOffset, Guid, Long, Double or
' Decimal, and Boolean through overloaded TryParse functions that report failure by returning
' False. Such values include strings read from a database, OLE Automation doubles, dates and boxed
' numbers. Each target type has an Object overload that dispatches on the runtime type and hands
' strings to a String overload. The String overloads try the shared invariant format tables first,
' then the supplied culture, then the invariant culture. The overloads lean on each other: a time
' text may be parsed as a Date and reduced to a TimeSpan, an unparsable date text is split into
' date and time parts, and DateTimeOffset falls back to Date parsing. Some TimeSpan results
' compare against Date.Now, so the same input can give different spans on different days.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization

Namespace DbCore

    ''' <summary>
    ''' Low level routines to parse and convert values, typically read from a database (becoming strings).
    ''' </summary>
    Friend Class ValueParser

        ''' <summary>
        ''' Custom TimeSpan patterns with quoted literals, tried with the invariant culture:
        ''' hours-minutes with optional seconds, an optional fraction after "." or ",", and
        ''' day-prefixed forms separated by ":", "." or a space; as TimeSpan fields, hours only go
        ''' up to 23.
        ''' </summary>
        Friend Shared ReadOnly TimeSpanFormats() As String =
            {"h':'m", "h':'m':'s", "h':'m':'s'.'FFFFFFF", "h':'m':'s','FFFFFFF",
             "d':'h':'m':'s", "d'.'h':'m':'s", "d':'h':'m':'s'.'FFFFFFF", "d':'h':'m':'s','FFFFFFF",
             "d'.'h':'m':'s'.'FFFFFFF", "d'.'h':'m':'s','FFFFFFF", "d' 'h':'m':'s'.'FFFFFFF"}
        ''' <summary>
        ''' Time-of-day patterns carrying a UTC offset ("zz" like +02, "zzz" like +02:00); they are
        ''' parsed as DateTimeOffset and only the local time of day is kept.
        ''' </summary>
        Friend Shared ReadOnly TimeSpanOffsetFormats() As String =
            {"HH:mm:sszz", "HH:mm:ss.FFFFFFFzz", "HH:mm:sszzz", "HH:mm:ss.FFFFFFFzzz",
             "HH:mm:ss zzz", "HH:mm:ss.FFFFFFF zzz"}
        ''' <summary>
        ''' Day zero of the OLE Automation date scale, which Date.FromOADate(0) returns; dates
        ''' measured from it are treated as spans.
        ''' </summary>
        Friend Const OADate0 As Date = #12/30/1899#
        ''' <summary>
        ''' Upper bound of the window after OADate0 in which a date is read as a span from OADate0
        ''' rather than as a calendar date.
        ''' </summary>
        Friend Const OADate1 As Date = #12/31/1900#
        ''' <summary>
        ''' Exact invariant patterns tried before any culture parsing; with NoCurrentDateDefault the
        ''' time-only patterns yield a Date on 0001-01-01.
        ''' </summary>
        Friend Shared ReadOnly DateTimeFormats() As String =
            {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
             "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF",
             "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFFFFFF",
             "yyyy-MM-dd", "yyyyMMdd",
             "HH:mm:ss", "HH:mm:ss.FFFFFFF"}
        ''' <summary>
        ''' Every pattern requires an offset, either after a space or attached directly to the time.
        ''' </summary>
        Friend Shared ReadOnly DateTimeOffsetFormats() As String =
            {"yyyy-MM-dd HH:mm:ss zzz", "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz",
             "yyyy-MM-dd'T'HH:mm:sszzz", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz",
             "yyyyMMdd HH:mm:ss zzz", "yyyyMMdd HH:mm:ss.FFFFFFF zzz"}

#Region " TimeSpan "

        ''' <summary>
        ''' Only String, Date, Double and TimeSpan are accepted; any other type, including Integer
        ''' or Decimal, returns False.
        ''' </summary>
        Public Shared Function TryParse(
                value As Object, culture As CultureInfo, ByRef ts As TimeSpan) As Boolean
            If value Is Nothing Then
                Return False
            ElseIf TypeOf value Is String Then
                Return TryParse(CStr(value), culture, ts)
            ElseIf TypeOf value Is Date Then
                Return TryParse(CDate(value), ts)
            ElseIf TypeOf value Is Double Then
                Return TryParse(CDbl(value), ts)
            ElseIf TypeOf value Is TimeSpan Then
                ts = DirectCast(value, TimeSpan)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Order: exact TimeSpan patterns, offset time patterns, then culture and invariant Date
        ''' parsing, then an "hours:rest" form whose hours may exceed 23, and finally a "days
        ''' hh:mm:ss" style text.
        ''' </summary>
        Public Shared Function TryParse(
                value As String, culture As CultureInfo, ByRef ts As TimeSpan) As Boolean
            Dim [date] As Date
            Dim dto As DateTimeOffset

            If String.IsNullOrWhiteSpace(value) Then
                Return False
            End If
            value = value.Trim()

            ' remove sign in front (anyway handled by TimeSpan.TryParseExact())
            Dim isMinus As Boolean = (value.Chars(0) = "-"c)
            ' A lone sign leaves an empty string; it has no colon and ends at the colonIndex check
            ' further down without throwing.
            If isMinus OrElse value.Chars(0) = "+"c Then
                value = value.Substring(1)
            End If
            Dim colonIndex As Integer = value.IndexOf(":"c)

            ' parse supported formats for TimeSpans
            If colonIndex > 0 AndAlso
               TimeSpan.TryParseExact(value, TimeSpanFormats, CultureInfo.InvariantCulture, ts) Then
                ' The sign was stripped before parsing, so it is reapplied here: "-1:30" parses to
                ' 01:30:00 and becomes -01:30:00.
                If isMinus Then
                    ts = ts.Negate()
                End If
                Return True
            ElseIf colonIndex > 0 AndAlso
               DateTimeOffset.TryParseExact(value, TimeSpanOffsetFormats, CultureInfo.InvariantCulture,
                                            DateTimeStyles.None, dto) Then
                ' LocalDateTime shifts the instant to the local zone, so "10:00:00+02:00" yields
                ' the local clock time of that moment, not necessarily 10:00.
                ts = dto.LocalDateTime.TimeOfDay
                Return True

                ' parse special formats for Dates
            ElseIf Not isMinus Then

                ' first use props culture
                If culture IsNot Nothing AndAlso
                   Date.TryParse(value, culture, DateTimeStyles.NoCurrentDateDefault, [date]) Then
                    ' NoCurrentDateDefault leaves a time-only text on year 1, so "10:20 PM"
                    ' becomes 0001-01-01 22:20 and the Date overload turns it into 22:20:00.
                    Return TryParse([date], ts)
                    ' next use invariant culture
                ElseIf Date.TryParse(value, CultureInfo.InvariantCulture,
                                     DateTimeStyles.NoCurrentDateDefault, [date]) Then
                    Return TryParse([date], ts)
                End If
            End If

            ' parse special format: an Integer (hours) followed by a TimeString
            If colonIndex < 2 Then
                Return False
            End If

            Dim hours As Integer
            ' For "25:30:00" the exact patterns fail because hours stop at 23, so the digits
            ' before the colon are read as hours.
            If Not Integer.TryParse(value.Substring(0, colonIndex),
                                    NumberStyles.Integer, CultureInfo.InvariantCulture, hours) Then
                ' maybe valid DateString
                If isMinus Then
                    Return False
                End If

                ' next: check if DateString is following an integer (valid example: '1 10:20:23')
                Dim prevWhitespaceIndex As Integer = value.LastIndexOf(" "c, colonIndex)
                If prevWhitespaceIndex < 0 Then
                    Return False
                End If
                Return TimeSpan.TryParseExact(value.Substring(prevWhitespaceIndex + 1),
                                              TimeSpanFormats, CultureInfo.InvariantCulture, ts)
            End If

            ' the string starts with an Integer followed by a TimeString: it is assumed that the
            '   time part takes more than 23 hours
            If Not TimeSpan.TryParseExact("0" & value.Substring(colonIndex),
                                          TimeSpanFormats, CultureInfo.InvariantCulture, ts) Then
                Return False
            End If

            ' adjust for preceding integer
            ts = ts.Add(TimeSpan.FromSeconds(hours * 3600))
            If isMinus Then
                ts = ts.Negate()
            End If
            Return True
        End Function

        ' convert date to TimeSpan   
        Public Shared Function TryParse(value As Date, ByRef ts As TimeSpan) As Boolean

            ' Branch order matters: year 1 is checked before the comparison with today, and the
            ' OLE window before the plain time-of-day case.
            If value = Date.MinValue Then ' on MinValue we keep everything in TimeSpan
                ts = value.TimeOfDay
            ElseIf value.Year = 1 Then ' all dates in year 1 assumed to be a TimeString converted to TimeSpan
                ts = value.Subtract(Date.MinValue)
            ElseIf value > Date.Now.Date Then ' all dates after today are assumed to be offset
                ts = value.Subtract(Date.Now.Date)
            ElseIf value > OADate0 AndAlso value < OADate1 Then ' dates close to the OLE DATE origin are assumed to be a TimeSpan relative to it
                ts = value.Subtract(OADate0)
            Else
                ts = value.TimeOfDay ' assumed to be a Date: only the time of day is kept
            End If
            Return True
        End Function

        ' see https://docs.microsoft.com/en-us/windows/win32/api/oleauto/nf-oleauto-dateadd
        ' for doubles: anything that decays into TimeString is assumed to be a TimeSpan (relative to today)
        Public Shared Function TryParse(value As Double, ByRef ts As TimeSpan) As Boolean
            ' Negative values and values beyond the accepted upper bound return False before
            ' Date.FromOADate, which throws for values outside its range.
            If value < 0 OrElse value > 2958465.0 Then
                Return False
            End If

            ' Worked values: 0.5 gives 1899-12-30 12:00, so 12:00:00; 1.5 gives 1899-12-31 12:00,
            ' so 1.12:00:00; a past calendar date keeps only its time of day.
            Dim myDate As Date = Date.FromOADate(value)
            If myDate < OADate1 Then
                ts = myDate.Subtract(OADate0)
            ElseIf myDate > Date.Now.Date Then
                ts = myDate.Subtract(Date.Now.Date)
            Else
                ts = myDate.TimeOfDay
            End If
            Return True
        End Function

#End Region

#Region " DateTime "

        ''' <summary>
        ''' Dispatch compares only the simple runtime type name, so Date matches "DateTime"; any
        ''' type whose name is in the list is routed the same way.
        ''' </summary>
        Public Shared Function TryParse(
                value As Object, culture As CultureInfo, ByRef dt As Date) As Boolean
            If value Is Nothing Then
                Return False
            End If
            Select Case value.GetType.Name
                Case NameOf([String])
                    Return TryParse(CStr(value), culture, dt)
                Case NameOf([DateTime])
                    dt = CDate(value)
                    Return True
                Case NameOf([Double])
                    ' see https://docs.microsoft.com/en-us/windows/win32/api/oleauto/nf-oleauto-dateadd
                    Dim d As Double = CDbl(value)
                    ' Same accepted range as the Double TimeSpan overload, so Date.FromOADate is
                    ' never handed a value outside it.
                    If d < 0 OrElse d > 2958465.0 Then
                        Return False
                    End If
                    dt = [Date].FromOADate(d)
                    Return True
                ' A value whose type name is "MySqlDateTime" is delegated to
                ' DbDataReaderSpecificFunctions without being converted here.
                Case "MySqlDateTime"
                    Return DbDataReaderSpecificFunctions.TryParseMySqlDateTime(value, dt)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Order: exact invariant patterns, supplied culture, invariant culture, and finally a
        ''' split into a date part and a time part that may exceed 24 hours.
        ''' </summary>
        Public Shared Function TryParse(
                value As String, culture As CultureInfo, ByRef dt As Date) As Boolean

            If String.IsNullOrEmpty(value) Then
                Return False

            ElseIf Date.TryParseExact(value, DateTimeFormats, CultureInfo.InvariantCulture,
                    DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return True

            ElseIf culture IsNot Nothing AndAlso
                       Date.TryParse(value, culture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return True

            ElseIf Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return True

            Else
                ' The split fallback needs a colon to find the time part; without one the text
                ' cannot be repaired.
                Dim colonIndex As Integer = value.IndexOf(":"c)
                If colonIndex < 0 Then
                    Return False
                End If
                Dim ts As TimeSpan
                Dim [date] As Date
                ' The date part ends at the last space before the first colon: "2020-01-02
                ' 25:00:00" yields date 2020-01-02 and span 1.01:00:00, so the result is
                ' 2020-01-03 01:00.
                Dim spaceIndex As Integer = value.LastIndexOf(" "c, colonIndex)
                If spaceIndex < 0 Then
                    ' Without a space the whole text is a span added to Date.MinValue, so
                    ' "25:00:00" becomes 0001-01-02 01:00.
                    If Not TryParse(value, culture, ts) Then
                        Return False
                    End If
                    [date] = Date.MinValue
                Else
                    If Not TryParse(value.Substring(spaceIndex + 1), culture, ts) Then
                        Return False
                    End If
                    ' The date part contains no colon, so this recursive call cannot reach the
                    ' split branch again and ends.
                    If Not TryParse(value.Substring(0, spaceIndex), culture, [date]) Then
                        Return False
                    End If
                End If
                dt = [date].Add(ts)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Accepts plain date or date-time texts, ISO texts with "T" at index 10, and the
        ''' "\/Date(ms)\/" form; Nothing or anything else returns False.
        ''' </summary>
        Friend Shared Function TryParseJsonDate(value As String, ByRef dt As Date) As Boolean
            If value Is Nothing Then
                Return False
            ElseIf DateTime.TryParseExact(value, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return True
            ElseIf value.Length > 10 AndAlso value.Chars(10) = "T"c AndAlso DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dt) Then
                Return True
            ElseIf value.EndsWith(")\/", StringComparison.Ordinal) AndAlso
                   value.StartsWith("\/Date(", StringComparison.OrdinalIgnoreCase) Then
                ' The text between "\/Date(" (7 characters) and ")\/" (3 characters) must be a
                ' whole number of milliseconds, otherwise False is returned.
                ' "\/Date(86400000)\/" gives 1970-01-02.
                Dim l As Long
                ' NumberStyles.Integer allows a leading sign, so negative milliseconds give dates
                ' before the start of the count.
                If Not Long.TryParse(value.Substring(7, value.Length - 10), NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then
                    Return False
                End If
                ' The constructed Date has Kind Unspecified, so no time-zone adjustment is applied
                ' to the milliseconds.
                dt = New Date(621355968000000000L).AddMilliseconds(l)
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region " DateTimeOffset "

        ''' <summary>
        ''' Doubles go through the same range check as in the Date overload, and the converted Date
        ''' is turned into an offset by the Date overload.
        ''' </summary>
        Public Shared Function TryParse(
                value As Object, culture As CultureInfo, ByRef dto As DateTimeOffset) As Boolean
            If value Is Nothing Then
                Return False
            ElseIf TypeOf value Is String Then
                Return TryParse(CStr(value), culture, dto)
            ElseIf TypeOf value Is Date Then
                Return TryParse(CDate(value), dto)
            ElseIf TypeOf value Is Double Then
                Dim d As Double = CDbl(value)
                If d < 0 OrElse d > 2958465.0 Then
                    Return False
                End If
                Return TryParse([Date].FromOADate(d), dto)
            ElseIf TypeOf value Is DateTimeOffset Then
                dto = DirectCast(value, DateTimeOffset)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Order: exact offset patterns, supplied culture, the same culture with the first comma
        ''' after a colon replaced by a dot, invariant culture, then the Date parser.
        ''' </summary>
        Public Shared Function TryParse(
                value As String, culture As CultureInfo, ByRef dto As DateTimeOffset) As Boolean

            If String.IsNullOrEmpty(value) Then
                Return False

            ElseIf DateTimeOffset.TryParseExact(value, DateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                ' no need to use <culture>
                Return True

            Else
                If culture IsNot Nothing Then
                    If DateTimeOffset.TryParse(value, culture, DateTimeStyles.None, dto) Then
                        Return True
                    Else
                        ' check if the date string uses a "," as delimiter of the fraction of seconds
                        '   and retry with a "." instead
                        Dim index As Integer = value.IndexOf(":"c)
                        If index > 0 Then
                            index = value.IndexOf(","c, index)
                            If index > 0 Then
                                If DateTimeOffset.TryParse(value.Substring(0, index) & "." & value.Substring(index + 1), culture, DateTimeStyles.None, dto) Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If
                ' next use invariant culture
                If DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                    Return True
                Else
                    ' try a DateTime conversion (TimeSpan might exceed 23:59 and this should be converted anyway)
                    Dim dt As Date
                    ' This fallback also covers time parts over 23:59 handled by the Date split;
                    ' the offset then comes from the resulting Date as the constructor assigns it.
                    If TryParse(value, culture, dt) Then
                        dto = New DateTimeOffset(dt)
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' The DateTimeOffset constructor takes the offset from the Date's Kind: zero for UTC, the
        ''' local zone offset otherwise.
        ''' </summary>
        Public Shared Function TryParse(value As Date, ByRef dto As DateTimeOffset) As Boolean
            dto = New DateTimeOffset(value)
            Return True
        End Function

#End Region

#Region " Guid "

        ''' <summary>
        ''' Strings pass through the binary-string conversion; a boxed Guid is returned unchanged
        ''' and other types return False.
        ''' </summary>
        Public Shared Function TryParse(value As Object, ByRef g As Guid) As Boolean
            If value Is Nothing Then
                Return False
            End If

            Dim s As String = TryCast(value, String)
            If s IsNot Nothing Then
                Return TryParse(s, g)
            ElseIf TypeOf value Is Guid Then
                g = DirectCast(value, Guid)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Text in neither binary form is passed through unchanged, so the standard textual forms
        ''' accepted by Guid.TryParse still work.
        ''' </summary>
        Public Shared Function TryParse(value As String, ByRef g As Guid) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False
            End If

            value = ConvertBinaryStringToGuidString(value)

            If [Guid].TryParse(value, g) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Positions 2 to 33 hold 32 hex digits in both prefixed forms; the first three groups are
        ''' byte-reversed, so "0x0102030405060708090A0B0C0D0E0F10" becomes
        ''' "04030201-0605-0807-090A-0B0C0D0E0F10". The hex digits are not validated here;
        ''' Guid.TryParse rejects bad ones.
        ''' </summary>
        Friend Shared Function ConvertBinaryStringToGuidString(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            ElseIf (value.Length = 34 AndAlso value.Chars(0) = "0"c AndAlso value.Chars(1) = "x"c) OrElse
                   (value.Length = 35 AndAlso value.Chars(0) = "X"c AndAlso value.Chars(1) = "'"c AndAlso
                    value.Chars(value.Length - 1) = "'"c) Then
                ' MySQL defines Guid as BinaryString, which might be like '0x0102030405060708090A0B0C0D0E0F10'
                ' SqlServer defines Guid as BinaryString, which might be like 'X'0102030405060708090A0B0C0D0E0F10''
                ' ... and which is assumed to be a Microsoft byte order (little endian)
                Return value.Substring(8, 2) & value.Substring(6, 2) & value.Substring(4, 2) & value.Substring(2, 2) & "-" &
                    value.Substring(12, 2) & value.Substring(10, 2) & "-" & value.Substring(16, 2) & value.Substring(14, 2) & "-" &
                    value.Substring(18, 4) & "-" & value.Substring(22, 12)
            Else
                Return value
            End If
        End Function

#End Region

#Region " ToInteger "

        ''' <summary>
        ''' Integers, strings, floating values, decimals, booleans and byte arrays can succeed;
        ''' every other type returns False.
        ''' </summary>
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef [int] As Long) As Boolean
            If value Is Nothing Then
                Return False
            End If

            Select Case value.GetType.Name
                Case NameOf([Byte]), NameOf([SByte]),
                     NameOf(Int16), NameOf(Int32), NameOf(Int64),
                     NameOf(UInt16), NameOf(UInt32), NameOf(UInt64)
                    ' Comparing as Decimal lets a UInt64 above the Long range be rejected instead
                    ' of overflowing in CLng.
                    If CDec(value) > Int64.MaxValue Then
                        Return False
                    End If
                    [int] = CLng(value)
                    Return True
                Case NameOf([String])
                    Return TryParse(CStr(value), culture, [int])
                Case NameOf([Double]), NameOf([Single])
                    ' NaN, infinity and values beyond the Int64 range return False
                    Dim rounded As Double = Math.Round(CDbl(value), 0)
                    If Not (rounded >= Int64.MinValue AndAlso rounded < Int64.MaxValue) Then
                        Return False
                    End If
                    [int] = CLng(rounded)
                    Return True
                Case NameOf([Decimal])
                    ' values beyond the Int64 range return False
                    Dim roundedDecimal As Decimal = Math.Round(CDec(value), 0)
                    If roundedDecimal < Int64.MinValue OrElse roundedDecimal > Int64.MaxValue Then
                        Return False
                    End If
                    [int] = CLng(roundedDecimal)
                    Return True
                Case NameOf([Boolean])
                    [int] = If(CBool(value), 1L, 0L)
                    Return True
                Case "Byte[]"
                    ' converting a byte-array (which might be converted from a numeric which has at least 
                    ' 8 bytes -> ulong) might violate the int-range, so we will verify this
                    Dim [ulong] As ULong = CULng(DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte())))
                    If CDec([ulong]) <= Int64.MaxValue Then
                        [int] = CLng([ulong])
                        Return True
                    End If
            End Select

            ' values that cannot be converted or are out of range return False
            Return False
        End Function

        ''' <summary>
        ''' With a culture, thousands separators and exponents are allowed, so "1,000" in an English
        ''' culture or "1e3" gives 1000; the invariant retry accepts only plain signed digits.
        ''' </summary>
        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef [int] As Long) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False

            ElseIf culture IsNot Nothing AndAlso Long.TryParse(value,
                    NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                    NumberStyles.AllowExponent Or NumberStyles.AllowLeadingSign Or
                    NumberStyles.AllowThousands, culture, [int]) Then
                Return True

            ElseIf Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, [int]) Then
                Return True

            Else
                Return False
            End If
        End Function

#End Region

#Region " ToDecimal, ToDouble"

        ''' <summary>
        ''' Exactly one output carries the number: d holds it and dec is 0, or, when a Double would
        ''' lose precision, dec holds it and d is 0. Paths that only set d leave dec as the caller
        ''' passed it.
        ''' </summary>
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef d As Double, ByRef dec As Decimal) As Boolean
            If value Is Nothing Then
                Return False
            End If

            Select Case value.GetType.Name
                Case NameOf([Double]), NameOf([Byte]), NameOf([SByte]),
                     NameOf(Int16), NameOf(Int32),
                     NameOf(UInt16), NameOf(UInt32)
                    ' these conversions will result in a double with no infinite risk
                    d = CDbl(value)
                    Return True
                Case NameOf([Single]) ' strange enough a single will result in wrong values if converted to a double
                    ' Going through Decimal keeps the single's shortest digits, so 0.1F gives 0.1
                    ' instead of 0.100000001490116.
                    d = CDbl(CDec(value))
                    Return True
                Case NameOf(Int64), NameOf(UInt64), NameOf([Decimal]) ' even the double will loose precision
                    ' A Long beyond 2^53 such as 9007199254740993 does not survive the Double
                    ' round trip, so it stays in dec and d becomes 0.
                    dec = CDec(value)
                    d = CDbl(value)
                    If CDec(d) = dec Then
                        dec = Nothing
                    Else
                        d = 0
                    End If
                    Return True
                Case NameOf([String])
                    Return TryParse(CStr(value), culture, d, dec)
                Case NameOf([Boolean])
                    d = If(CBool(value), 1, 0)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Short texts are parsed as Double, with a trailing percent supported; longer texts are
        ''' parsed as Decimal and moved to d only when a Double reproduces them exactly.
        ''' </summary>
        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef d As Double, ByRef dec As Decimal) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False
            End If

            ' if value has less than 16 digits we assume a double (else a decimal)
            If value.Length < 16 Then
                dec = Nothing
                If culture IsNot Nothing AndAlso Double.TryParse(value,
                        NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                        NumberStyles.AllowExponent Or NumberStyles.AllowLeadingSign Or
                        NumberStyles.AllowTrailingSign Or NumberStyles.AllowThousands Or
                        NumberStyles.AllowDecimalPoint, culture, d) Then
                    Return True
                ElseIf Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                    Return True
                ElseIf value.Length > 1 AndAlso value.EndsWith("%", StringComparison.Ordinal) Then
                    ' add support for numeric % ('50%' returns 0.5)
                    Dim s As String = value.Substring(0, value.Length - 1)
                    If (culture IsNot Nothing AndAlso Double.TryParse(s, NumberStyles.Number, culture, d)) OrElse
                       Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                        d = d / 100 ' convert percent to fraction
                        Return True
                    End If
                End If
                Return False

            Else
                ' The culture attempt uses the broad style set; the invariant retry uses
                ' NumberStyles.Number.
                If culture Is Nothing OrElse
                   Not Decimal.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowExponent Or
                                    NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowThousands Or
                                    NumberStyles.AllowDecimalPoint, culture, dec) Then
                    If Not Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, dec) Then
                        Return False
                    End If
                End If
                ' Same rule as the Object overload: d keeps the value only if converting it back
                ' gives the same Decimal.
                d = CDbl(dec)
                If CDec(d) = dec Then
                    dec = Nothing
                Else
                    d = 0
                End If
                Return True
            End If
        End Function

#End Region

#Region " Boolean "

        ''' <summary>
        ''' Numbers are accepted only when they equal 0 or 1; other values and unlisted types return
        ''' False.
        ''' </summary>
        Public Shared Function TryParse(value As Object, ByRef bool As Boolean) As Boolean
            If value Is Nothing Then
                Return False
            End If

            Select Case value.GetType.Name
                Case NameOf([Boolean])
                    bool = CBool(value)
                    Return True
                Case NameOf([Byte]), NameOf([SByte]),
                     NameOf(Int16), NameOf(Int32), NameOf(Int64),
                     NameOf(UInt16), NameOf(UInt32), NameOf(UInt64)
                    ' Any other integer, such as 2 or -1, matches neither case and falls through
                    ' to False.
                    Select Case CLng(value)
                        Case 1
                            bool = True
                            Return True
                        Case 0
                            bool = False
                            Return True
                    End Select
                Case NameOf([Single]), NameOf([Double]), NameOf([Decimal])
                    ' 1.0 and 0.0 are accepted, while 0.5 falls through to False.
                    Select Case CDbl(value)
                        Case 1
                            bool = True
                            Return True
                        Case 0
                            bool = False
                            Return True
                    End Select
                Case NameOf([String])
                    Return TryParse(CStr(value), bool)
            End Select

            Return False
        End Function

        ''' <summary>
        ''' The text is not trimmed, so " 1" or "true " return False.
        ''' </summary>
        Public Shared Function TryParse(value As String, ByRef bool As Boolean) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False
            End If

            ' check the special (fastes) values first
            Select Case value
                Case "1", "Y", "y", "Yes", "True"
                    bool = True
                    Return True
                Case "0", "N", "n", "No", "False"
                    bool = False
                    Return True
            End Select

            ' check further valid strings with ordinal comparison
            Select Case value.ToUpperInvariant()
                Case "YES", "TRUE"
                    bool = True
                    Return True
                Case "NO", "FALSE"
                    bool = False
                    Return True
            End Select

            ' all others are invalid
            Return False
        End Function

#End Region

    End Class
End Namespace
