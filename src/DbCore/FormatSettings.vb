' Builds culture-based patterns for time spans, times, dates and date-time offsets, then picks one
' for each value by its sign, its day count and whether it carries fractions of a second.
' FormatSettings resolves a culture in its constructors and may clone it to change the separators.
' Initialize then derives every pattern property from that culture, and the Format overloads read
' those properties. Initialize must run again whenever Culture changes, which ChangeSeparators
' does itself. ValueFormatter maps loosely typed values onto typed abstract overloads: Nothing
' becomes NullValue, Date, Double and TimeSpan are unwrapped, and some other types fall back to an
' invariant-culture composite format.
Namespace DbCore

    ''' <summary>
    ''' Pattern suffixes mark precision: 0 shows whole seconds, 3 adds milliseconds and 7 adds all
    ''' seven tick digits. The unsuffixed TimeSpan and offset patterns equal their 0 forms, but the
    ''' unsuffixed time and date-time patterns use the short time, which may drop seconds.
    ''' </summary>
    Friend Class FormatSettings
        ''' <summary>
        ''' The validated culture
        ''' </summary>
        Public Property Culture As Globalization.CultureInfo
        ''' <summary>
        ''' The time span format patterns
        ''' </summary>
        ''' <returns>General patterns (hh:mm:ss[.fffffff]) in the output language.</returns>
        Public Property TimeSpanFormat As String
        ''' <summary>
        ''' The 3 and 7 forms append the culture's decimal separator, quoted as a literal, and then
        ''' three or seven fraction digits.
        ''' </summary>
        Public Property TimeSpanFormat0 As String
        Public Property TimeSpanFormat3 As String
        Public Property TimeSpanFormat7 As String
        ''' <summary>
        ''' Custom TimeSpan format strings never print a sign, so each negative pattern starts with
        ''' a quoted literal minus.
        ''' </summary>
        Public Property NegativeTimeSpanFormat As String
        Public Property NegativeTimeSpanFormat0 As String
        Public Property NegativeTimeSpanFormat3 As String
        Public Property NegativeTimeSpanFormat7 As String
        ''' <summary>
        ''' The time span format patterns for timespan longer than one day
        ''' </summary>
        ''' <returns>General patterns (d h:mm:ss[.fffffff]) in the output language.</returns>
        Public Property TimeSpanFormatD As String
        ''' <summary>
        ''' The day forms print the day count and a literal colon before h:mm:ss, so 1 day, 2 hours,
        ''' 3 minutes and 4 seconds shows as 1:2:03:04.
        ''' </summary>
        Public Property TimeSpanFormatD0 As String
        Public Property TimeSpanFormatD3 As String
        Public Property TimeSpanFormatD7 As String
        Public Property NegativeTimeSpanFormatD As String
        Public Property NegativeTimeSpanFormatD0 As String
        Public Property NegativeTimeSpanFormatD3 As String
        Public Property NegativeTimeSpanFormatD7 As String
        ''' <summary>
        ''' The date/time format patterns
        ''' </summary>
        ''' <returns>General patterns in the output language.</returns>
        Public Property DateFormat As String
        ''' <summary>
        ''' TimeFormat is the culture's short time and TimeFormat0 its long time; the 3 and 7 forms
        ''' add fraction digits after the seconds.
        ''' </summary>
        Public Property TimeFormat As String
        Public Property TimeFormat0 As String
        Public Property TimeFormat3 As String
        Public Property TimeFormat7 As String
        Public Property DateTimeFormat As String
        Public Property DateTimeFormat0 As String
        Public Property DateTimeFormat3 As String
        Public Property DateTimeFormat7 As String
        ''' <summary>
        ''' The date/time (timezone) format patterns
        ''' </summary>
        ''' <returns>General patterns in the output language.</returns>
        Public Property DateTimeOffsetFormat As String
        Public Property DateTimeOffsetFormat0 As String
        Public Property DateTimeOffsetFormat3 As String
        Public Property DateTimeOffsetFormat7 As String

        ''' <summary>
        ''' The colons in ts1, ts2 and d are quoted because custom TimeSpan formats reject unescaped
        ''' literal characters.
        ''' </summary>
        Private Const zzz = " zzz"
        Private Const fff = "fff"
        Private Const fffffff = "fffffff"
        Private Const minus = "'-'"
        Private Const ss = "ss"
        Private Const ts1 = "h':'mm':'ss"
        Private Const ts2 = "hh':'mm':'ss"
        Private Const d = "d':'"

        Public Sub New(culture As Globalization.CultureInfo)
            ' A Nothing culture falls back to the invariant culture.
            If culture Is Nothing Then culture = Globalization.CultureInfo.InvariantCulture
            Me.Culture = culture
            Initialize()
        End Sub
        Public Sub New(name As String)
            ' Nothing is turned into an empty name so CreateSpecificCulture gets a string. An
            ' unknown name falls back to the current culture, not the invariant one.
            If name Is Nothing Then name = String.Empty
            Try
                Me.Culture = Globalization.CultureInfo.CreateSpecificCulture(name)
            Catch ex As Globalization.CultureNotFoundException
                Me.Culture = Globalization.CultureInfo.CurrentCulture
            End Try
            Initialize()
        End Sub
        Public Sub New(culture As Globalization.CultureInfo, decimalSeparator As String, groupSeparator As String)
            If culture Is Nothing Then culture = Globalization.CultureInfo.InvariantCulture
            Me.Culture = culture
            ' ChangeSeparators calls Initialize itself when it changes anything and returns False
            ' when it changes nothing, so the patterns are built exactly once either way.
            If ChangeSeparators(decimalSeparator, groupSeparator) = False Then Initialize()
        End Sub
        Public Sub New(name As String, decimalSeparator As String, groupSeparator As String)
            If name Is Nothing Then name = String.Empty
            Try
                Me.Culture = Globalization.CultureInfo.CreateSpecificCulture(name)
            Catch ex As Globalization.CultureNotFoundException
                Me.Culture = Globalization.CultureInfo.CurrentCulture
            End Try
            If ChangeSeparators(decimalSeparator, groupSeparator) = False Then Initialize()
        End Sub

        ''' <summary>
        ''' Returns False and leaves everything untouched when both separators already match.
        ''' Otherwise it works on a clone, so the caller's culture object is not altered and
        ''' read-only cultures such as the invariant one can still be edited. It then sets the
        ''' number and currency separators and rebuilds all patterns.
        ''' </summary>
        Public Function ChangeSeparators(decimalSeparator As String, groupSeparator As String) As Boolean
            Dim numberFormat = Culture.NumberFormat
            If numberFormat.NumberDecimalSeparator = decimalSeparator AndAlso numberFormat.NumberGroupSeparator = groupSeparator Then Return False
            Culture = CType(Culture.Clone(), Globalization.CultureInfo)
            numberFormat = Culture.NumberFormat
            numberFormat.NumberDecimalSeparator = decimalSeparator
            numberFormat.NumberGroupSeparator = groupSeparator
            numberFormat.CurrencyDecimalSeparator = decimalSeparator
            numberFormat.CurrencyGroupSeparator = groupSeparator
            Initialize()
            Return True
        End Function

        Private Sub Initialize()
            Dim nf = Me.Culture.NumberFormat
            With Me.Culture.DateTimeFormat

                ' The group separator is read here but no pattern uses it.
                Dim ds = nf.NumberDecimalSeparator
                Dim gs = nf.NumberGroupSeparator

                ' A colon at index 1 of the long time pattern means it starts with a one-digit
                ' hour, as in H:mm:ss, so the unpadded h is used. HH:mm:ss gets the two-digit hh
                ' instead.
                TimeSpanFormat = If(.LongTimePattern(1) = ":"c, ts1, ts2)
                TimeSpanFormat0 = TimeSpanFormat
                ' With a comma as the separator this gives h':'mm':'ss','fff.
                TimeSpanFormat3 = TimeSpanFormat & "'" & ds & "'" & fff
                TimeSpanFormat7 = TimeSpanFormat & "'" & ds & "'" & fffffff
                NegativeTimeSpanFormat = minus & TimeSpanFormat
                NegativeTimeSpanFormat0 = minus & TimeSpanFormat0
                NegativeTimeSpanFormat3 = minus & TimeSpanFormat3
                NegativeTimeSpanFormat7 = minus & TimeSpanFormat7

                ' The day patterns always use the unpadded hour, whatever the culture's time
                ' pattern.
                TimeSpanFormatD = d & ts1
                TimeSpanFormatD0 = TimeSpanFormatD
                TimeSpanFormatD3 = TimeSpanFormatD & "'" & ds & "'" & fff
                TimeSpanFormatD7 = TimeSpanFormatD & "'" & ds & "'" & fffffff
                NegativeTimeSpanFormatD = minus & TimeSpanFormatD
                NegativeTimeSpanFormatD0 = minus & TimeSpanFormatD0
                NegativeTimeSpanFormatD3 = minus & TimeSpanFormatD3
                NegativeTimeSpanFormatD7 = minus & TimeSpanFormatD7

                DateFormat = .ShortDatePattern
                TimeFormat = .ShortTimePattern
                TimeFormat0 = .LongTimePattern
                ' Replace inserts the separator and the digits after every ss, so HH:mm:ss with a
                ' comma becomes HH:mm:ss,fff.
                TimeFormat3 = TimeFormat0.Replace(ss, ss & ds & fff)
                TimeFormat7 = TimeFormat0.Replace(ss, ss & ds & fffffff)
                DateTimeFormat = .ShortDatePattern & " " & .ShortTimePattern
                DateTimeFormat0 = .ShortDatePattern & " " & .LongTimePattern
                DateTimeFormat3 = DateTimeFormat0.Replace(ss, ss & ds & fff)
                DateTimeFormat7 = DateTimeFormat0.Replace(ss, ss & ds & fffffff)

                ' zzz appends the offset with sign, hours and minutes, for example +02:00.
                DateTimeOffsetFormat = DateTimeFormat & zzz
                DateTimeOffsetFormat0 = DateTimeFormat0 & zzz
                DateTimeOffsetFormat3 = DateTimeFormat3 & zzz
                DateTimeOffsetFormat7 = DateTimeFormat7 & zzz
            End With
        End Sub

        ''' <summary>
        ''' A tick is 100 ns, so whole seconds are multiples of 10,000,000 and whole milliseconds
        ''' multiples of 10,000. For 1.5 s (15,000,000 ticks), the first remainder is 5,000,000, so
        ''' IsFraction is set; the second is 0, so IsPrecision is not, and the 3-digit pattern is
        ''' chosen. The tests use &lt;&gt; so negative remainders from negative ticks also count.
        ''' </summary>
        Public Function Format(ts As TimeSpan) As String
            Dim ticks = ts.Ticks
            Dim IsFraction = ticks Mod TimeSpan.TicksPerSecond <> 0L
            Dim IsPrecision = IsFraction AndAlso ticks Mod 10000L <> 0L
            If ts < TimeSpan.Zero Then 'negative string
                ' Days truncates toward zero, so -1.5 days has Days = -1 and uses the day pattern,
                ' while -0.5 days has Days = 0 and uses the hour pattern.
                If ts.Days < 0 Then 'one day or more
                    If IsPrecision Then
                        Return ts.ToString(Me.NegativeTimeSpanFormatD7, Me.Culture)
                    ElseIf IsFraction Then
                        Return ts.ToString(Me.NegativeTimeSpanFormatD3, Me.Culture)
                    Else
                        Return ts.ToString(Me.NegativeTimeSpanFormatD0, Me.Culture)
                    End If
                ElseIf IsPrecision Then
                    Return ts.ToString(Me.NegativeTimeSpanFormat7, Me.Culture)
                ElseIf IsFraction Then
                    Return ts.ToString(Me.NegativeTimeSpanFormat3, Me.Culture)
                Else
                    Return ts.ToString(Me.NegativeTimeSpanFormat0, Me.Culture)
                End If
            ElseIf ts.Days > 0 Then 'longer than 1 day
                If IsPrecision Then
                    Return ts.ToString(Me.TimeSpanFormatD7, Me.Culture)
                ElseIf IsFraction Then
                    Return ts.ToString(Me.TimeSpanFormatD3, Me.Culture)
                Else
                    Return ts.ToString(Me.TimeSpanFormatD0, Me.Culture)
                End If
            Else    'less than 1 day
                ' A non-negative span under one day is added to Date.MinValue so the culture's own
                ' time patterns, including any AM/PM designator, apply to it.
                Dim t = Date.MinValue.Add(ts)
                If IsPrecision Then
                    Return t.ToString(Me.TimeFormat7, Me.Culture)
                ElseIf IsFraction Then
                    Return t.ToString(Me.TimeFormat3, Me.Culture)
                ElseIf ts.Seconds > 0 Then
                    Return t.ToString(Me.TimeFormat0, Me.Culture)
                End If
                Return t.ToString(Me.TimeFormat, Me.Culture)
            End If
        End Function

        ''' <summary>
        ''' Convert the DateTime to a string.
        ''' </summary>
        ''' <param name="dt">date or time value</param>
        ''' <returns>the formatted string</returns>
        ''' <remarks>The default DateTime is OADate0 if the driver reports a time without date</remarks>
        Public Function Format(dt As Date) As String
            ' Date.MinValue itself is shown as a bare time, midnight in the short time pattern.
            If dt = Date.MinValue Then Return dt.ToString(Me.TimeFormat, Me.Culture)
            Dim datePart = dt.Date
            ' Any value at exactly midnight prints as a date only. This test runs before the
            ' OADate0 check, so midnight on that day prints as a date too.
            If datePart = dt Then Return dt.ToString(Me.DateFormat, Me.Culture)

            ' Date ticks are never negative, so > 0 works here in the same way as <> 0 does for
            ' TimeSpan.
            Dim IsFraction = dt.Ticks Mod TimeSpan.TicksPerSecond > 0L
            Dim IsPrecision = IsFraction AndAlso dt.Ticks Mod 10000L > 0
            If datePart = Date.MinValue OrElse datePart = OADate0 Then
                If IsPrecision Then
                    Return dt.ToString(Me.TimeFormat7, Me.Culture)
                ElseIf IsFraction Then
                    Return dt.ToString(Me.TimeFormat3, Me.Culture)
                ElseIf dt.Second > 0 Then
                    Return dt.ToString(Me.TimeFormat0, Me.Culture)
                End If
                Return dt.ToString(Me.TimeFormat, Me.Culture)
            End If
            ' All other dates print date and time, choosing 7, 3 or 0 fraction digits, or the
            ' short time when the seconds are zero.
            If IsPrecision Then
                Return dt.ToString(Me.DateTimeFormat7, Me.Culture)
            ElseIf IsFraction Then
                Return dt.ToString(Me.DateTimeFormat3, Me.Culture)
            ElseIf dt.Second > 0 Then
                Return dt.ToString(Me.DateTimeFormat0, Me.Culture)
            End If
            Return dt.ToString(Me.DateTimeFormat, Me.Culture)
        End Function
        ''' <summary>
        ''' The fraction tests use the local clock ticks. This overload never selects
        ''' DateTimeOffsetFormat, so seconds are always shown.
        ''' </summary>
        Public Function Format(dto As DateTimeOffset) As String
            Dim IsFraction = dto.Ticks Mod TimeSpan.TicksPerSecond > 0L
            If IsFraction AndAlso dto.Ticks Mod 10000L > 0L Then
                Return dto.ToString(Me.DateTimeOffsetFormat7, Me.Culture)
            ElseIf IsFraction Then
                Return dto.ToString(Me.DateTimeOffsetFormat3, Me.Culture)
            Else
                Return dto.ToString(Me.DateTimeOffsetFormat0, Me.Culture)
            End If
        End Function

        ''' <summary>
        ''' OADate0 is day zero of the OLE Automation date scale used by Date.FromOADate.
        ''' </summary>
        Public Const OADate0 As Date = #12/30/1899#
    End Class

    ''' <summary>
    ''' Derived classes supply the typed overloads and the null marker; the Object overloads here
    ''' only normalize the input and dispatch it.
    ''' </summary>
    Friend MustInherit Class ValueFormatter
        ''' <summary>
        ''' Returned for every Nothing input; it stays Nothing unless a derived class assigns it.
        ''' </summary>
        Protected NullValue As Object

        ''' <summary>
        ''' Used with the invariant culture for values of unhandled types; {0} just inserts the
        ''' value's ToString text.
        ''' </summary>
        Protected DateTimeStringFormat As String = "{0}"
        Protected DurationStringFormat As String = "{0}"

        ' String & Guid
        Friend Function FormatEncodedString(value As Object) As Object
            ' Any non-null object, a Guid included, is turned into text by ToString before
            ' reaching the string overload.
            If value Is Nothing Then Return Me.NullValue
            Return FormatEncodedString(value.ToString)
        End Function
        Friend MustOverride Function FormatSimpleString(value As String) As Object
        Friend MustOverride Function FormatEncodedString(value As String) As Object
        Friend MustOverride Function FormatGuid(value As Guid) As Object

        ' numbers
        Friend Overridable Function FormatInteger(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            ' ToString is called without a culture, so a boxed Double or Decimal uses the current
            ' thread culture's decimal separator unless a derived class overrides this.
            Return value.ToString
        End Function
        Friend Overridable Function FormatFloat(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            Return value.ToString
        End Function

        ' boolean
        Friend Overridable Function FormatBoolean(value As Boolean) As Object
            ' Returns the lowercase literals, not Boolean.ToString, which gives True or False.
            If value Then Return "true"
            Return "false"
        End Function
        Friend Function FormatBoolean(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            Dim v = GetBoolean(value)
            Return FormatBoolean(v)
        End Function
        ''' <summary>
        ''' Only a boxed Boolean, Integer 1 or Double 1.0 gives True. Equals also checks the type,
        ''' so a Long 1, a Decimal 1 or the string "true" all give False.
        ''' </summary>
        Friend Shared Function GetBoolean(value As Object) As Boolean
            If TypeOf (value) Is Boolean Then Return value
            If 1.Equals(value) OrElse 1.0R.Equals(value) Then Return True
            Return False
        End Function

        ' Guid
        Friend Function FormatGuid(value As Object) As Object
            ' A Guid passes through, and a string is parsed. Any other type, or an unparsable
            ' string, yields NullValue instead of an error.
            If value Is Nothing Then Return Me.NullValue
            If TypeOf value Is Guid Then Return FormatGuid(CType(value, Guid))
            Dim v As Guid
            If TypeOf value Is String AndAlso Guid.TryParse(value.ToString, v) Then Return FormatGuid(v)
            Return Me.NullValue
        End Function

        ' Date and times
        Friend Function FormatTime(value As Date) As Object
            ' The date part is dropped and only the time of day is formatted.
            Return FormatTime(value.TimeOfDay)
        End Function
        Friend Function FormatDuration(value As Date) As Object
            ' Values before OADate0 are measured from Date.MinValue and later ones from OADate0,
            ' so a value one day and six hours after OADate0 becomes 1.06:00:00. A result over 365
            ' days is taken as a real date, and only its time of day is kept.
            Dim ts = If(value < OADate0, value.Subtract(Date.MinValue), value.Subtract(OADate0))
            If ts.TotalDays > 365R Then ts = value.TimeOfDay
            Return FormatDuration(ts)
        End Function

        Friend Function FormatDate(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            If TypeOf value Is Date Then Return FormatDate(CDate(value))
            ' A Double is read as an OLE Automation date.
            If TypeOf value Is Double Then Return FormatDate(Date.FromOADate(value))
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End Function
        Friend Function FormatDateTime(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            If TypeOf value Is Date Then Return FormatDateTime(CDate(value))
            If TypeOf value Is Double Then Return FormatDateTime(Date.FromOADate(value))
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End Function
        Friend Function FormatDateTimeOffset(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            ' A Date goes to the Date overload of FormatDateTimeOffset, which derived classes
            ' implement.
            If TypeOf value Is Date Then Return FormatDateTimeOffset(CDate(value))
            If TypeOf value Is DateTimeOffset Then Return FormatDateTimeOffset(CType(value, DateTimeOffset))
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End Function
        Friend Function FormatTime(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            If TypeOf value Is DateTime Then Return FormatTime(CDate(value).TimeOfDay)
            If TypeOf value Is TimeSpan Then Return FormatTime(CType(value, TimeSpan))
            ' A Double is read as an OLE Automation date, and only its time of day is kept.
            If TypeOf value Is Double Then Return FormatTime(Date.FromOADate(value).TimeOfDay)
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End Function
        Friend Function FormatDuration(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            ' Date and Double inputs go through the Date overload, which measures them from
            ' OADate0 or Date.MinValue.
            If TypeOf value Is DateTime Then Return FormatDuration(CDate(value))
            If TypeOf value Is TimeSpan Then Return FormatDuration(CType(value, TimeSpan))
            If TypeOf value Is Double Then Return FormatDuration(Date.FromOADate(value))
            ' Uses DurationStringFormat, not the date-time format, for unhandled types.
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DurationStringFormat, value)
        End Function
        Friend MustOverride Function FormatDate(value As Date) As Object
        Friend MustOverride Function FormatDateTime(value As Date) As Object
        Friend MustOverride Function FormatDateTimeOffset(value As Date) As Object
        Friend MustOverride Function FormatDateTimeOffset(value As DateTimeOffset) As Object

        Friend MustOverride Function FormatTime(value As TimeSpan) As Object
        Friend MustOverride Function FormatDuration(value As TimeSpan) As Object

        ' geometry
        Friend Overridable Function FormatGeometry(value As Object) As Object
            ' Geometry and geography values are formatted by default as encoded strings from their
            ' ToString text.
            Return Me.FormatEncodedString(value)
        End Function

        ' geo
        Friend Overridable Function FormatGeography(value As Object) As Object
            Return Me.FormatEncodedString(value)
        End Function
        ' binary
        Friend Overridable Function FormatBinary(value As Object) As Object
            If value Is Nothing Then Return Me.NullValue
            Return FormatSimpleString(value.ToString)
        End Function

        ''' <summary>
        ''' This has the same value as FormatSettings.OADate0 and serves as the duration base in
        ''' FormatDuration.
        ''' </summary>
        Friend Const OADate0 As Date = #12/30/1899#

    End Class

End Namespace
