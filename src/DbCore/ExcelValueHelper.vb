' Converts values between three forms, steered by a DbExcelType: text typed into a ribbon box,
' values going into or coming out of Excel cells, and SQL literal text. Ribbon text is parsed by
' TryParseRibbonValue. Cell values become display text through ExcelValueToRibbonValue and typed
' values through TryParseExcelValue. SQL literals and filter expressions go through
' SelectSqlValueToExcelValue and ParseSqlValue. The GetExcelValue overloads are the shared last
' step: they reduce .NET values to numbers, OLE Automation serials or invariant strings.
' ExcelValueEquals compares values across these forms with a double tolerance, and the ribbon
' formatting overloads read the shared RibbonFormatter, so it must be assigned first.
Imports System.Globalization
Namespace DbCore
Friend NotInheritable Class ExcelValueHelper
    ''' <summary>
    ''' General long TimeSpan form, which always carries a day count and seven fraction digits;
    ''' minus one minute becomes "-0:00:01:00.0000000". GetExcelValue(TimeSpan) uses it only for
    ''' spans that cannot become a serial.
    ''' </summary>
    Private Const ExcelTimeSpanFormat = "G"
    ''' <summary>
    ''' Three output shapes chosen by how much precision the ticks hold: whole seconds,
    ''' milliseconds, or all seven tick digits. Quoting the separators makes them literal characters
    ''' instead of culture-dependent placeholders.
    ''' </summary>
    Private Const ExcelDateTimeFormat = "yyyy'-'MM'-'dd' 'HH':'mm':'ss"
    Private Const ExcelDateTimeFormat3 = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fff"
    Private Const ExcelDateTimeFormat7 = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fffffff"
    ''' <summary>
    ''' Offset shapes used by GetExcelValue(DateTimeOffset); zzz writes the offset as hours and
    ''' minutes with a sign, so the text keeps the offset that a cell serial would lose.
    ''' </summary>
    Private Const ExcelDateTimeOffsetFormat = "yyyy-MM-dd HH:mm:ss zzz"
    Private Const ExcelDateTimeOffsetFormat7 = "yyyy-MM-dd HH:mm:ss.fffffff zzz"
    ''' <summary>
    ''' Upper bound checked before every Date.FromOADate call in ExcelValueEquals, so a number
    ''' outside the serial range compares as False instead of letting FromOADate throw.
    ''' </summary>
    Private Const OADateMaxValue As Double = 2958465.0
    ''' <summary>
    ''' Base date built from a raw tick count. TimeSpan values and year-1 dates are added to it and
    ''' then passed to ToOADate, so durations become serials relative to this base.
    ''' GetExcelValue(Date) writes dates earlier than it as text.
    ''' </summary>
    Private Shared ReadOnly OADate0 As Date = New DateTime(599264352000000000)
    ''' <summary>
    ''' Tolerance for DoubleValueEquals, used first as an absolute difference and then as a
    ''' difference relative to the first operand.
    ''' </summary>
    Private Const PositiveThreshold As Double = 0.0000000000000014
    Private Const NegativeThreshold As Double = -0.0000000000000014
    ''' <summary>
    ''' Integers of up to fifteen nines in magnitude are treated as exactly held by a Double. Once
    ''' DoubleValueEquals matches, such values count as equal without the extra digit test in
    ''' ExcelValueEquals.
    ''' </summary>
    Private Const PositiveSaveLong As Long = 999999999999999
    Private Const NegativeSaveLong As Long = -999999999999999
    ''' <summary>
    ''' Shapes accepted for SQL date-time-offset literals: a dashed or compact date, a space or 'T'
    ''' before the time, an optional fraction of up to seven digits, and an offset. Every entry ends
    ''' in zzz, so text without an offset never matches; this is why the Object branch of
    ''' ParseSqlValueQuoted can safely try these first.
    ''' </summary>
    Friend Shared ReadOnly SqlDateTimeOffsetFormats() As String = {"yyyy-MM-dd HH:mm:ss zzz", _
                                                                   "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", _
                                                                   "yyyy-MM-dd'T'HH:mm:sszzz", _
                                                                   "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz", _
                                                                   "yyyyMMdd HH:mm:ss zzz", _
                                                                   "yyyyMMdd HH:mm:ss.FFFFFFF zzz"}
    ''' <summary>
    ''' SQL date-time shapes without an offset, including the two date-only entries, so a bare date
    ''' literal parses to midnight of that day.
    ''' </summary>
    Friend Shared ReadOnly SqlDateTimeFormats() As String = {"yyyy-MM-dd HH:mm:ss", _
                                                             "yyyy-MM-dd HH:mm:ss.FFFFFFF", _
                                                             "yyyy-MM-dd'T'HH:mm:ss", _
                                                             "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", _
                                                             "yyyyMMdd HH:mm:ss", _
                                                             "yyyyMMdd HH:mm:ss.FFFFFFF", _
                                                             "yyyy-MM-dd", _
                                                             "yyyyMMdd"}
    ''' <summary>
    ''' Time literals with optional days and fraction; "1.02:03:04" matches the third entry as one
    ''' day, two hours, three minutes and four seconds.
    ''' </summary>
    Friend Shared ReadOnly SqlTimeSpanFormats() As String = {"h':'m':'s", _
                                                             "h':'m':'s'.'FFFFFFF", _
                                                             "d'.'h':'m':'s", _
                                                             "d'.'h':'m':'s'.'FFFFFFF"}
    ''' <summary>
    ''' Characters that hint a string may hold a date or time. ExcelValueEquals only tries date
    ''' parsing on a number/string pair when the string contains at least one of them.
    ''' </summary>
    Private Shared ReadOnly DateTimeChars() As Char = {":"c, "/"c, "."c, "-"c}

#Region "Parse Ribbon Value"

    ''' <summary>
    ''' Turns ribbon text into the value sent to Excel for the column type. It returns True on
    ''' success and otherwise sets errorMessage and returns False. Numbers, dates, times, offsets
    ''' and Guids go through GetExcelValue, so the result is what a cell holds rather than the raw
    ''' .NET value.
    ''' </summary>
    Friend Shared Function TryParseRibbonValue(ribbonValue As String, excelType As DbExcelType, culture As CultureInfo, ByRef excelValue As Object, ByRef errorMessage As String) As Boolean
        ' Keeps the untrimmed text, because the Object branch falls back to it when nothing else
        ' parses.
        Dim s = ribbonValue
        ribbonValue = ribbonValue.Trim
        ' Blank or whitespace-only input counts as success without assigning excelValue, so the
        ' caller keeps whatever excelValue held before the call.
        If String.IsNullOrEmpty(ribbonValue) Then
            Return True
        Else
            Dim DateValue As Date
            Dim TimeValue As TimeSpan
            Dim DateTimeOffsetValue As DateTimeOffset
            Dim BooleanValue As Boolean
            Dim LongValue As Long
            Dim DoubleValue As Double
            Dim DecimalValue As Decimal
            Dim GuidValue As Guid
            Select Case excelType
                Case DbExcelType.Double
                    ' When the parser leaves DecimalValue at zero, the double is stored directly.
                    ' Otherwise the decimal goes through GetExcelValue(Decimal), which yields
                    ' invariant text so that no digits are lost to Double rounding.
                    If ValueParser.TryParse(ribbonValue, culture, DoubleValue, DecimalValue) Then
                        If DecimalValue = 0 Then
                            excelValue = DoubleValue
                        Else
                            excelValue = GetExcelValue(DecimalValue)
                        End If
                        Return True
                    Else
                        errorMessage = "Enter a double value"
                    End If
                Case DbExcelType.String
                    excelValue = ribbonValue
                    Return True
                Case DbExcelType.Integer
                    If ValueParser.TryParse(ribbonValue, culture, LongValue) Then
                        excelValue = LongValue
                        Return True
                    Else
                        errorMessage = "Enter an integer value"
                    End If
                Case DbExcelType.DateTime
                    If ValueParser.TryParse(ribbonValue, culture, DateValue) Then
                        excelValue = GetExcelValue(DateValue)
                        Return True
                    Else
                        errorMessage = "Enter a Date value"
                    End If
                Case DbExcelType.Date
                    ' A Date column only accepts values at midnight: if the parsed time of day is
                    ' not zero, DateValue.Date differs from DateValue and the text is rejected.
                    If ValueParser.TryParse(ribbonValue, culture, DateValue) AndAlso DateValue.Date = DateValue Then
                        ' Unlike the DateTime branch, the Date value is stored as is and not
                        ' turned into a serial.
                        excelValue = DateValue
                        Return True
                    Else
                        errorMessage = "Enter a date value"
                    End If
                Case DbExcelType.Time
                    If ValueParser.TryParse(ribbonValue, culture, TimeValue) Then
                        excelValue = GetExcelValue(TimeValue)
                        Return True
                    Else
                        errorMessage = "Enter a time value"
                    End If
                Case DbExcelType.DateTimeOffset
                    If ValueParser.TryParse(ribbonValue, culture, DateTimeOffsetValue) Then
                        excelValue = GetExcelValue(DateTimeOffsetValue)
                        Return True
                    Else
                        errorMessage = "Enter a Date or DateTimeOffset value"
                    End If
                Case DbExcelType.Boolean
                    If ValueParser.TryParse(ribbonValue, BooleanValue) Then
                        excelValue = BooleanValue
                        Return True
                    Else
                        errorMessage = "Enter a boolean value (0/1, Y/N, Yes/No, True/False)"
                    End If
                Case DbExcelType.Guid
                    If Guid.TryParse(ribbonValue, GuidValue) Then
                        excelValue = GetExcelValue(GuidValue)
                        Return True
                    Else
                        errorMessage = "Enter a GUID value"
                    End If
                Case DbExcelType.Object
                    ' The order decides the result when text fits several types. Date-time is
                    ' tried before number, offset after number, and boolean last, so text the
                    ' parser takes as both a date and a number becomes a date serial.
                    If ValueParser.TryParse(ribbonValue, culture, DateValue) Then
                        excelValue = GetExcelValue(DateValue)
                        Return True
                    ElseIf ValueParser.TryParse(ribbonValue, culture, DoubleValue, DecimalValue) Then
                        If DecimalValue = 0 Then
                            excelValue = DoubleValue
                        Else
                            excelValue = GetExcelValue(DecimalValue)
                        End If
                        Return True
                    ElseIf ValueParser.TryParse(ribbonValue, culture, DateTimeOffsetValue) Then
                        excelValue = GetExcelValue(DateTimeOffsetValue)
                        Return True
                    ElseIf ValueParser.TryParse(ribbonValue, BooleanValue) Then
                        excelValue = BooleanValue
                        Return True
                    Else
                        ' Nothing matched, so the original untrimmed text is kept and the call
                        ' still succeeds; an Object column never fails.
                        excelValue = s
                        Return True
                    End If
                ' Image and binary columns take the trimmed ribbon text unchanged; no conversion
                ' to bytes happens here.
                Case DbExcelType.Image, DbExcelType.Binary
                    excelValue = ribbonValue
                    Return True
                Case DbExcelType.Unknown
                    errorMessage = "Data type is unknown"
                Case DbExcelType.NotSupported
                    errorMessage = "Data type not supported"
            End Select
            ' The default message is set only when no branch wrote one. Because errorMessage is
            ' ByRef, a non-empty message passed in by the caller is kept as it is.
            If String.IsNullOrEmpty(errorMessage) Then
                errorMessage = "Invalid value"
            End If
            Return False
        End If
    End Function

#End Region

#Region "ExcelValueToRibbonValue"

    ''' <summary>
    ''' Passes Nothing as the culture, leaving the choice of culture to ValueParser.
    ''' </summary>
    Friend Shared Function ExcelInvariantValueToRibbonValue(value As Object, excelType As DbExcelType) As String
        Return ExcelValueToRibbonValue(value, excelType, Nothing)
    End Function

    ''' <summary>
    ''' Builds the text shown in a ribbon box for a cell value. String cell contents are re-parsed
    ''' for the column type and reformatted; other values are converted directly. Any branch that
    ''' cannot convert exits the Select and ends at value.ToString, so the method always returns
    ''' text and never signals failure.
    ''' </summary>
    Friend Shared Function ExcelValueToRibbonValue(value As Object, excelType As DbExcelType, culture As CultureInfo) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Dim StringValue = TryCast(value, String)
        If StringValue IsNot Nothing Then
            ' "Null" and "Not Null" are kept verbatim with an ordinal, case-sensitive match, so
            ' these filter markers are never fed to the type parsers.
            If String.IsNullOrWhiteSpace(StringValue) Then
                Return String.Empty
            ElseIf String.Equals(StringValue, "Null", StringComparison.Ordinal) Then
                Return StringValue
            ElseIf String.Equals(StringValue, "Not Null", StringComparison.Ordinal) Then
                Return StringValue
            Else
                Dim DateValue As Date
                Dim TimeValue As TimeSpan
                Dim DateTimeOffsetValue As DateTimeOffset
                Dim BooleanValue As Boolean
                Dim GuidValue As Guid
                Dim LongValue As Long
                Dim DoubleValue As Double
                Dim DecimalValue As Decimal
                Select Case excelType
                    Case DbExcelType.String
                        Return StringValue
                    Case DbExcelType.Integer
                        If ValueParser.TryParse(StringValue, culture, LongValue) Then
                            ' Integers parsed from text are formatted with the current culture,
                            ' while the non-string path below uses the invariant culture.
                            Return LongValue.ToString("G", CultureInfo.CurrentCulture)
                        Else
                            ' Falling out of the Select reaches the final value.ToString, so the
                            ' raw string is shown unchanged.
                            Exit Select
                        End If
                    Case DbExcelType.Double
                        If ValueParser.TryParse(StringValue, culture, DoubleValue, DecimalValue) Then
                            Return FormatRibbonValue(DoubleValue, DecimalValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.DateTime
                        If ValueParser.TryParse(StringValue, culture, DateValue) Then
                            Return FormatRibbonValue(DateValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.Date
                        If ValueParser.TryParse(StringValue, culture, DateValue) Then
                            Return FormatRibbonValue(DateValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.Time
                        If ValueParser.TryParse(StringValue, culture, TimeValue) Then
                            Return FormatRibbonValue(TimeValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.DateTimeOffset
                        If ValueParser.TryParse(StringValue, culture, DateTimeOffsetValue) Then
                            Return FormatRibbonValue(DateTimeOffsetValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.Boolean
                        If ValueParser.TryParse(StringValue, BooleanValue) Then
                            Return FormatRibbonValue(BooleanValue)
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.Guid
                        If ValueParser.TryParse(StringValue, GuidValue) Then
                            Return GuidValue.ToString
                        Else
                            Exit Select
                        End If
                    Case DbExcelType.Image, DbExcelType.Binary
                        Return StringValue
                    Case DbExcelType.Object
                        Return StringValue
                    Case Else
                        Return StringValue
                End Select
            End If
        Else
            ' The value is already typed, so each branch asks ValueParser to coerce it rather than
            ' parse text.
            Select Case excelType
                Case DbExcelType.String
                    Return value.ToString
                Case DbExcelType.Integer
                    Dim LongValue As Long
                    If ValueParser.TryParse(value, culture, LongValue) Then
                        Return LongValue.ToString("G", CultureInfo.InvariantCulture)
                    ElseIf TypeOf value Is Byte() Then
                        ' A byte array in an Integer column, which ValueParser did not accept, is
                        ' folded into one unsigned number and shown as invariant decimal digits.
                        Dim ULongValue As ULong = CULng(DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte())))
                        Return ULongValue.ToString("G", CultureInfo.InvariantCulture)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Double
                    Dim DoubleValue As Double
                    Dim DecimalValue As Decimal
                    If ValueParser.TryParse(value, culture, DoubleValue, DecimalValue) Then
                        Return FormatRibbonValue(DoubleValue, DecimalValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.DateTime
                    Dim DateValue As Date
                    If ValueParser.TryParse(value, culture, DateValue) Then
                        Return FormatRibbonValue(DateValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Date
                    Dim DateValue As Date
                    If ValueParser.TryParse(value, culture, DateValue) Then
                        Return FormatRibbonValue(DateValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Time
                    Dim TimeValue As TimeSpan
                    If ValueParser.TryParse(value, culture, TimeValue) Then
                        Return FormatRibbonValue(TimeValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim DateTimeOffsetValue As DateTimeOffset
                    If ValueParser.TryParse(value, culture, DateTimeOffsetValue) Then
                        Return FormatRibbonValue(DateTimeOffsetValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Boolean
                    Dim BooleanValue As Boolean
                    If ValueParser.TryParse(value, BooleanValue) Then
                        Return FormatRibbonValue(BooleanValue)
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Guid
                    If TypeOf value Is Guid Then
                        Dim GuidValue = CType(value, Guid)
                        Return GuidValue.ToString
                    Else
                        Exit Select
                    End If
                Case DbExcelType.Object
                    ' Typed Object values get the ribbon's own date, boolean, time and offset
                    ' formatting; numbers and everything else use their default ToString.
                    If TypeOf value Is Date Then
                        Return FormatRibbonValue(CDate(value))
                    ElseIf TypeOf value Is Boolean Then
                        Return FormatRibbonValue(CBool(value))
                    ElseIf TypeOf value Is TimeSpan Then
                        Return FormatRibbonValue(CType(value, TimeSpan))
                    ElseIf TypeOf value Is DateTimeOffset Then
                        Return FormatRibbonValue(CType(value, DateTimeOffset))
                    Else
                        Return value.ToString
                    End If
                Case Else
                    Return value.ToString
            End Select
        End If
        ' Shared exit for every branch that could not convert; the display text is then the
        ' value's own ToString.
        Return value.ToString
    End Function

    ''' <summary>
    ''' Invariant counterpart of TryParseExcelValue, passing Nothing as the culture.
    ''' </summary>
    Friend Shared Function TryParseExcelInvariantValue(value As Object, excelType As DbExcelType, ByRef result As Object) As Boolean
        Return TryParseExcelValue(value, excelType, Nothing, result)
    End Function

    ''' <summary>
    ''' Converts a value read from a cell into the .NET value for the column type. Nothing converts
    ''' to Nothing. Strings are parsed per type, and typed values are coerced. On failure, result
    ''' still gets a usable value (a byte array or the text) while the function returns False, so
    ''' callers must check the return value and not just result.
    ''' </summary>
    Friend Shared Function TryParseExcelValue(value As Object, excelType As DbExcelType, culture As CultureInfo, ByRef result As Object) As Boolean
        If value Is Nothing Then
            result = Nothing
            Return True
        End If
        Dim StringValue = TryCast(value, String)
        If StringValue IsNot Nothing Then
            ' Text-like column types accept any string unchanged, so only the typed branches below
            ' can fail for string input.
            Select Case excelType
                Case DbExcelType.String
                    result = StringValue
                    Return True
                Case DbExcelType.Integer
                    Dim LongValue As Long
                    If ValueParser.TryParse(StringValue, culture, LongValue) Then
                        result = LongValue
                        Return True
                    End If
                Case DbExcelType.Double
                    Dim DoubleValue As Double
                    Dim DecimalValue As Decimal
                    If ValueParser.TryParse(StringValue, culture, DoubleValue, DecimalValue) Then
                        ' Zero in DecimalValue means the parser settled on a Double. A non-zero
                        ' decimal is returned as Decimal itself, not turned into text as
                        ' GetExcelValue(Decimal) would do.
                        If DecimalValue = 0 Then
                            result = DoubleValue
                        Else
                            result = DecimalValue
                        End If
                        Return True
                    End If
                Case DbExcelType.DateTime
                    Dim DateValue As Date
                    If ValueParser.TryParse(StringValue, culture, DateValue) Then
                        result = DateValue
                        Return True
                    End If
                Case DbExcelType.Date
                    Dim DateValue As Date
                    If ValueParser.TryParse(StringValue, culture, DateValue) Then
                        result = DateValue
                        Return True
                    End If
                Case DbExcelType.Time
                    Dim TimeValue As TimeSpan
                    If ValueParser.TryParse(StringValue, culture, TimeValue) Then
                        result = TimeValue
                        Return True
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim DateTimeOffsetValue As DateTimeOffset
                    If ValueParser.TryParse(StringValue, culture, DateTimeOffsetValue) Then
                        result = DateTimeOffsetValue
                        Return True
                    End If
                Case DbExcelType.Boolean
                    Dim BooleanValue As Boolean
                    If ValueParser.TryParse(StringValue, BooleanValue) Then
                        result = BooleanValue
                        Return True
                    End If
                Case DbExcelType.Guid
                    Dim GuidValue As Guid
                    If ValueParser.TryParse(StringValue, GuidValue) Then
                        result = GuidValue
                        Return True
                    End If
                Case DbExcelType.Image, DbExcelType.Binary
                    result = StringValue
                    Return True
                Case DbExcelType.Object
                    result = StringValue
                    Return True
                Case Else
                    result = StringValue
                    Return True
            End Select
        Else
            Select Case excelType
                Case DbExcelType.String
                    ' A String column receiving a typed value converts it to text. Numbers use the
                    ' given culture with the invariant culture as default; dates always use the
                    ' invariant culture. Dispatch is on the CLR type name, so only the listed type
                    ' names get special formatting.
                    If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                    Select Case value.GetType().Name
                        Case "Double", "Single"
                            Dim DoubleValue As Double = CDbl(value)
                            result = DoubleValue.ToString("G", culture)
                        Case "Int32", "Int64", "Byte", "SByte", "Int16"
                            Dim LongValue As Long = CLng(value)
                            result = LongValue.ToString("G", culture)
                        Case "UInt64", "UInt16", "UInt32"
                            Dim ULongValue As ULong = CULng(value)
                            result = ULongValue.ToString("G", culture)
                        Case "Decimal"
                            Dim DecimalValue As Decimal = CDec(value)
                            result = DecimalValue.ToString("G", culture)
                        Case "DateTime"
                            Dim DateValue As Date = CDate(value)
                            ' The shortest exact date format is chosen. For example, ticks
                            ' 1,230,000 past a whole second give zero modulo TicksPerMillisecond
                            ' but non-zero modulo TicksPerSecond, so the three-digit format writes
                            ' ".123".
                            If DateValue.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
                                result = DateValue.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
                            ElseIf DateValue.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
                                result = DateValue.ToString(ExcelDateTimeFormat3, CultureInfo.InvariantCulture)
                            Else
                                result = DateValue.ToString(ExcelDateTimeFormat, CultureInfo.InvariantCulture)
                            End If
                        ' Byte arrays are passed through untouched even for a String column, so
                        ' result may not be a String here.
                        Case "Byte[]"
                            result = value
                        Case "BitArray"
                            ' A BitArray is written as a string of 0s and 1s in index order.
                            result = ToBitString(CType(value, BitArray))
                        Case Else
                            result = value.ToString
                    End Select
                    Return True
                Case DbExcelType.Integer
                    Dim LongValue As Long
                    If ValueParser.TryParse(value, culture, LongValue) Then
                        result = LongValue
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte()))
                        Return True
                    End If
                Case DbExcelType.Double
                    Dim DoubleValue As Double
                    Dim DecimalValue As Decimal
                    If ValueParser.TryParse(value, culture, DoubleValue, DecimalValue) Then
                        If DecimalValue = 0 Then
                            result = DoubleValue
                        Else
                            result = DecimalValue
                        End If
                        Return True
                    End If
                Case DbExcelType.DateTime
                    Dim DateValue As Date
                    If ValueParser.TryParse(value, culture, DateValue) Then
                        result = DateValue
                        Return True
                    ElseIf value.GetType.Name = "MySqlDateTime" Then 'The value is "Zero datetime"
                        result = "0000-00-00 00:00:00"
                        Return True
                    End If
                Case DbExcelType.Date
                    Dim DateValue As Date
                    If ValueParser.TryParse(value, culture, DateValue) Then
                        result = DateValue
                        Return True
                    ElseIf value.GetType.Name = "MySqlDateTime" Then 'The value is "Zero datetime"
                        result = "0000-00-00"
                        Return True
                    End If
                Case DbExcelType.Time
                    Dim TimeValue As TimeSpan
                    If ValueParser.TryParse(value, culture, TimeValue) Then
                        result = TimeValue
                        Return True
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim DateTimeOffsetValue As DateTimeOffset
                    If ValueParser.TryParse(value, culture, DateTimeOffsetValue) Then
                        result = DateTimeOffsetValue
                        Return True
                    End If
                Case DbExcelType.Boolean
                    Dim BooleanValue As Boolean
                    If ValueParser.TryParse(value, BooleanValue) Then
                        result = BooleanValue
                        Return True
                    End If
                Case DbExcelType.Guid
                    ' Guid columns accept a Guid or its raw bytes and pass either through
                    ' unchanged; string input is handled in the branch above.
                    If TypeOf value Is Guid Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = value
                        Return True
                    End If
                Case DbExcelType.Image, DbExcelType.Binary
                    If TypeOf value Is String Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Guid Then
                        result = CType(value, Guid).ToByteArray
                        Return True
                    Else
                        Exit Select
                    End If
                ' Object columns keep typed values exactly as read.
                Case DbExcelType.Object
                    result = value
                    Return True
                Case Else
                    result = value.ToString
                    Return True
            End Select
        End If
        ' Failure path: byte arrays stay binary, and everything else is reduced to its ToString so
        ' the caller still has something to display.
        If TypeOf value Is Byte() Then
            result = value
        Else
            result = value.ToString
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes one character per bit, index 0 first; bits {True, False, True} give "101". An empty
    ''' BitArray gives an empty string, because the array declared with upper bound -1 has no
    ''' elements.
    ''' </summary>
    Friend Shared Function ToBitString(bits As BitArray) As String
        Dim buf(bits.Count - 1) As Char
        For i As Integer = 0 To bits.Count - 1
            buf(i) = If(bits(i), "1"c, "0"c)
        Next
        Return New String(buf)
    End Function

#End Region

#Region "Ribbon Formatting"

    ''' <summary>
    ''' Shared formatter used by the Date, TimeSpan, DateTimeOffset and Decimal overloads below. It
    ''' must be assigned before any of them runs; only the Boolean overload works without it.
    ''' </summary>
    Friend Shared Property RibbonFormatter As FormatSettings
    Friend Shared Function FormatRibbonValue(ts As TimeSpan) As String
        Return RibbonFormatter.Format(ts)
    End Function

    Friend Shared Function FormatRibbonValue(dto As DateTimeOffset) As String
        Return RibbonFormatter.Format(dto)
    End Function

    Friend Shared Function FormatRibbonValue(dt As Date) As String
        Return RibbonFormatter.Format(dt)
    End Function

    ''' <summary>
    ''' Booleans always show as "Yes" or "No", regardless of culture.
    ''' </summary>
    Friend Shared Function FormatRibbonValue([bool] As Boolean) As String
        Return If([bool] = False, "No", "Yes")
    End Function

    ''' <summary>
    ''' G29 keeps every significant digit a Decimal can hold and drops trailing zeros, so 1.500D is
    ''' shown as "1.5" in the formatter's culture.
    ''' </summary>
    Friend Shared Function FormatRibbonValue(dec As Decimal) As String
        Return dec.ToString("G29", RibbonFormatter.Culture)
    End Function

    ''' <summary>
    ''' When the parser produced no decimal, the double is converted with CDec before formatting.
    ''' That conversion rounds to about fifteen significant digits, so 0.1 is shown as "0.1" rather
    ''' than its longer binary expansion.
    ''' </summary>
    Friend Shared Function FormatRibbonValue(d As Double, dec As Decimal) As String
        If dec = 0 Then
            Return FormatRibbonValue(CDec(d))
        Else
            Return FormatRibbonValue(dec)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Maps any value to what an Excel cell can hold, dispatching on the CLR type name. Small
    ''' integers become Integer, floating values Double, and dates and times serials or text through
    ''' the typed overloads. Integers outside the Int32 range, and decimals that a Double cannot
    ''' hold exactly, become invariant text so that no digits are lost.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As Object) As Object
        If value Is Nothing Then
            Return Nothing
        End If
        Select Case value.GetType.Name
            Case "String"
                Return value
            ' Narrow integer types all widen into Integer, which holds each of them without loss.
            Case "Int32", "SByte", "Byte", "Int16", "UInt16"
                Return CInt(value)
            Case "Double", "Single"
                Return CDbl(value)
            Case "DateTime"
                ' CDate and CType select the typed overloads below, so the Object overload and the
                ' typed overloads give the same result for the same value.
                Return GetExcelValue(CDate(value))
            Case "DateTimeOffset"
                Return GetExcelValue(CType(value, DateTimeOffset))
            Case "TimeSpan"
                Return GetExcelValue(CType(value, TimeSpan))
            Case "Boolean"
                Return value
            ' Only values inside the Int32 range stay numeric; 3,000,000,000 becomes the text
            ' "3000000000".
            Case "Int64"
                Dim LongValue As Long = CLng(value)
                If LongValue >= Integer.MinValue AndAlso LongValue <= Integer.MaxValue Then
                    Return CInt(LongValue)
                Else
                    Return LongValue.ToString("G", CultureInfo.InvariantCulture)
                End If
            ' Unsigned values above Integer.MaxValue, such as 4,294,967,295, become invariant text
            ' in the same way.
            Case "UInt64", "UInt32"
                Dim ULongValue As ULong = CULng(value)
                If ULongValue >= Integer.MinValue AndAlso ULongValue <= Integer.MaxValue Then
                    Return CInt(ULongValue)
                Else
                    Return ULongValue.ToString("G", CultureInfo.InvariantCulture)
                End If
            ' Round-trip test: the Double is used only if converting it back gives the same
            ' decimal. 0.5D passes and is returned as 0.5. 1234567890.123456789D comes back with
            ' fewer digits after the trip, so it goes to GetExcelValue(Decimal) and is returned as
            ' "1234567890.123456789".
            Case "Decimal"
                Dim DecimalValue As Decimal = CDec(value)
                Dim DoubleValue As Double = Convert.ToDouble(DecimalValue)
                If CDec(DoubleValue) = DecimalValue Then
                    Return DoubleValue
                Else
                    Return GetExcelValue(DecimalValue)
                End If
            Case "Guid"
                Return value.ToString
            Case Else
                Return value.ToString
        End Select
    End Function

    ''' <summary>
    ''' Non-negative spans of up to 365 days with whole milliseconds become a serial, by adding the
    ''' span to OADate0 and calling ToOADate. Negative spans, longer spans and spans with
    ''' sub-millisecond ticks are returned as "G" text instead, which keeps their sign and every
    ''' tick.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As TimeSpan) As Object
        If value < TimeSpan.Zero OrElse value.TotalDays > 365 OrElse value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
            Return value.ToString(ExcelTimeSpanFormat, CultureInfo.InvariantCulture)
        Else
            Dim OADate = OADate0.Add(value)
            Return OADate.ToOADate()
        End If
    End Function

    Friend Shared Function GetExcelValue(value As Date) As Object
        ' Date.MinValue stands for an empty date and becomes the Integer 0, not a Double.
        If value = [Date].MinValue Then
            Return 0
        ElseIf value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
            Return value.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
        ElseIf value.Year = 1 Then
            Dim OADate = OADate0.Add(value.Subtract([Date].MinValue))
            Return OADate.ToOADate()
        ElseIf value < OADate0 Then
            Return value.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
        Else
            Return value.ToOADate()
        End If
    End Function

    ''' <summary>
    ''' Offsets never become serials; they stay text with their offset. A value with half a second
    ''' gets ".5000000", and one with whole seconds gets no fraction.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As DateTimeOffset) As Object
        If value.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
            Return value.ToString(ExcelDateTimeOffsetFormat7, CultureInfo.InvariantCulture)
        Else
            Return value.ToString(ExcelDateTimeOffsetFormat, CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Guids always reach the cell as their default hyphenated text.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As Guid) As Object
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Used when a decimal does not fit a Double exactly; "G" with the invariant culture writes
    ''' every digit with a '.' separator.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As Decimal) As Object
        Return value.ToString("G", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Turns one filter cell into either an expression object or a single converted value. Empty
    ''' input gives Nothing. When DbExpression.TryParse succeeds, the operands inside the expression
    ''' are converted in place through ParseSqlValue with cell conversion on, and the same
    ''' expression object is returned.
    ''' </summary>
    Friend Shared Function SelectSqlValueToExcelValue(value As String, excelType As DbExcelType, sqlOnly As Boolean) As Object
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If
        Dim expression As DbExpression = Nothing
        If DbExpression.TryParse(value, expression, sqlOnly) Then
            ' IS NULL and IS NOT NULL have no operand to convert, so they are returned as parsed.
            Select Case expression.Kind
                Case DbExpressionType.IsNull, DbExpressionType.IsNotNull
                    Return expression
                Case DbExpressionType.Unary
                    expression.Value1 = ParseSqlValue(expression.SourceValue1, excelType, True)
                    Return expression
                Case DbExpressionType.Binary
                    expression.Value1 = ParseSqlValue(expression.SourceValue1, excelType, True)
                    expression.Value2 = ParseSqlValue(expression.SourceValue2, excelType, True)
                    Return expression
                Case DbExpressionType.Array
                    ' Outside sql-only mode, a list starting with '[' is read as ribbon array
                    ' syntax; every other list is read as a SQL array. Either helper fills
                    ' expression.Values.
                    If sqlOnly = False AndAlso expression.SourceExpression(0) = "["c Then
                        ArrayValueHelper.ParseRibbonArray(expression.SourceExpression, excelType, expression.Values)
                    Else
                        ArrayValueHelper.ParseSqlArray(expression.SourceExpression, excelType, expression.Values)
                    End If
                    Return expression
                Case Else
                    ' Any other kind of expression is discarded, and the whole text is parsed as
                    ' one literal instead.
                    Return ParseSqlValue(value, excelType, True)
            End Select
        Else
            Return ParseSqlValue(value, excelType, True)
        End If
    End Function

    ''' <summary>
    ''' Cell-oriented entry point: dates, times and large decimals come back in the form
    ''' GetExcelValue gives them.
    ''' </summary>
    Friend Shared Function SqlValueToExcelValue(value As String, excelType As DbExcelType) As Object
        Return ParseSqlValue(value, excelType, True)
    End Function

    ''' <summary>
    ''' Data-oriented entry point: the same parsing, but typed .NET values are returned without
    ''' GetExcelValue.
    ''' </summary>
    Friend Shared Function ParseSqlValue(value As String, excelType As DbExcelType) As Object
        Return ParseSqlValue(value, excelType, False)
    End Function

    ''' <summary>
    ''' Parses one SQL literal. It trims the text, turns every NULL form into Nothing, strips quote
    ''' or '#' delimiters, and then hands the remaining text to the quoted or non-quoted parser.
    ''' convertToExcelValue decides whether a parsed date, time, offset or decimal is passed through
    ''' GetExcelValue.
    ''' </summary>
    Private Shared Function ParseSqlValue(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        Else
            value = value.Trim
        End If
        ' Plain NULL is matched without regard to case. The CAST(NULL AS and NULL:: prefixes are
        ' matched case-sensitively, so a lower-case cast is not treated as NULL here.
        If value.Equals("NULL", StringComparison.OrdinalIgnoreCase) _
        OrElse value.StartsWith("CAST(NULL AS", StringComparison.Ordinal) _
        OrElse value.StartsWith("NULL::", StringComparison.Ordinal) Then
            Return Nothing
        End If
        Dim IsQuoteChar As Boolean = False
        ' Only the last character is inspected first; the opening delimiter is then checked for
        ' each case. Text such as "abc'" that does not start with a quote falls through as
        ' unquoted.
        Select Case value(value.Length - 1)
            Case "'"c
                If value.Length > 1 AndAlso value(0) = "'"c Then
                    ' The outer quotes are removed and doubled quotes are unescaped; "'O''Brien'"
                    ' becomes "O'Brien". The length check keeps a lone "'" from being stripped.
                    value = value.Substring(1, value.Length - 2).Replace("''", "'")
                    IsQuoteChar = True
                ElseIf value.Length > 2 AndAlso value.StartsWith("N'", StringComparison.Ordinal) Then
                    ' An N-prefixed literal loses the "N'" and the closing quote in the same way;
                    ' "N'abc'" becomes "abc".
                    value = value.Substring(2, value.Length - 3).Replace("''", "'")
                    IsQuoteChar = True
                End If
            ' A '#'-delimited literal is parsed at once with the SQL date-time formats and never
            ' reaches the type-specific parsers.
            Case "#"
                If value(0) = "#"c Then
                    Dim DateValue As Date
                    If Date.TryParseExact(value.Substring(1, value.Length - 2), SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, DateValue) Then
                        If convertToExcelValue Then
                            Return GetExcelValue(DateValue)
                        Else
                            Return DateValue
                        End If
                    Else
                        ' On a parse failure the text is returned with its '#' signs still in
                        ' place.
                        Return value
                    End If
                End If
        End Select
        ' Quoted text skips number parsing, so a quoted '123' stays text unless the column type is
        ' a date, time, offset or boolean.
        If Not IsQuoteChar Then
            Return ParseSqlValueNonQuoted(value, excelType, convertToExcelValue)
        Else
            Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
        End If
    End Function

    ''' <summary>
    ''' Parses an unquoted literal, usually a number. Numbers are returned as Double whatever the
    ''' column type, so a String column given 123 receives 123.0. Date and time types get a second
    ''' try through the quoted parser when number parsing fails.
    ''' </summary>
    Private Shared Function ParseSqlValueNonQuoted(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        ' Text longer than 29 characters is returned as is, without any parsing.
        If value.Length > 29 Then
            Return value
        End If
        ' Boolean columns are checked before the number path, so "1" becomes True instead of 1.0.
        If excelType = DbExcelType.Boolean Then
            Return ParseSqlBoolean(value)
        ElseIf value.Length > 1 AndAlso value(1) = "x"c Then
            Return value
        Else
            Dim DoubleResult As Double
            ' Short text is parsed as Double with NumberStyles.Number in the invariant culture.
            ' That style allows a sign, a '.' and thousands separators but no exponent, so "1,000"
            ' gives 1000.0 and "1E3" is not a number.
            If value.Length < 16 Then
                If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, DoubleResult) Then
                    Return DoubleResult
                ElseIf excelType = DbExcelType.Date OrElse excelType = DbExcelType.DateTime OrElse excelType = DbExcelType.Time Then
                    Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
                Else
                    Return value
                End If
            Else
                ' Texts of 16 to 29 characters are parsed as Decimal. The same round trip as in
                ' GetExcelValue decides whether a Double is exact enough, or whether the decimal
                ' (or its text, when converting) is kept.
                Dim DecimalResult As Decimal
                If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, DecimalResult) Then
                    DoubleResult = Convert.ToDouble(DecimalResult)
                    If CDec(DoubleResult) = DecimalResult Then
                        Return DoubleResult
                    Else
                        If convertToExcelValue Then
                            Return GetExcelValue(DecimalResult)
                        Else
                            Return DecimalResult
                        End If
                    End If
                ElseIf excelType = DbExcelType.DateTime OrElse excelType = DbExcelType.DateTimeOffset Then
                    Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
                Else
                    Return value
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Parses unquoted-from-SQL text against the exact SQL date, time and offset formats for the
    ''' column type. Boolean columns go to ParseSqlBoolean. A failed parse, or any other type such
    ''' as String, returns the text unchanged.
    ''' </summary>
    Private Shared Function ParseSqlValueQuoted(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        If excelType = DbExcelType.DateTimeOffset Then
            Dim DateTimeOffsetValue As DateTimeOffset
            If DateTimeOffset.TryParseExact(value, SqlDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, DateTimeOffsetValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(DateTimeOffsetValue)
                Else
                    Return DateTimeOffsetValue
                End If
            End If
        ElseIf excelType = DbExcelType.DateTime OrElse excelType = DbExcelType.Date Then
            Dim DateValue As Date
            If Date.TryParseExact(value, SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, DateValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(DateValue)
                Else
                    Return DateValue
                End If
            End If
        ElseIf excelType = DbExcelType.Time Then
            Dim TimeValue As TimeSpan
            If TimeSpan.TryParseExact(value, SqlTimeSpanFormats, CultureInfo.InvariantCulture, TimeValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(TimeValue)
                Else
                    Return TimeValue
                End If
            End If
        ElseIf excelType = DbExcelType.Boolean Then
            Return ParseSqlBoolean(value)
        ElseIf excelType = DbExcelType.Object Then
            Dim DateTimeOffsetValue As DateTimeOffset
            Dim DateValue As Date
            Dim TimeValue As TimeSpan
            If DateTimeOffset.TryParseExact(value, SqlDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, DateTimeOffsetValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(DateTimeOffsetValue)
                Else
                    Return DateTimeOffsetValue
                End If
            ElseIf Date.TryParseExact(value, SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, DateValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(DateValue)
                Else
                    Return DateValue
                End If
            ElseIf TimeSpan.TryParseExact(value, SqlTimeSpanFormats, CultureInfo.InvariantCulture, TimeValue) Then
                If convertToExcelValue Then
                    Return GetExcelValue(TimeValue)
                Else
                    Return TimeValue
                End If
            End If
        End If
        ' Nothing matched, so the text, already stripped of its quotes, is the result.
        Return value
    End Function

    ''' <summary>
    ''' Only the listed spellings count as True; every other text, including empty text and "0",
    ''' gives False. There is no failure result, so an unknown word reads as False.
    ''' </summary>
    Public Shared Function ParseSqlBoolean(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If
        Select Case value
            Case "1", "true", "TRUE", "True", "Y", "y", "YES", "yes", "Yes"
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "Equality Tests"

    ''' <summary>
    ''' Decides whether two cell-side values mean the same thing across types, for example a date
    ''' and its serial, a number and its text, or a boolean and 1 or 0. Only strings are swapped
    ''' into second position, so every other mixed pair must appear in both orders below. A culture
    ''' of Nothing means invariant for the number parses.
    ''' </summary>
    Friend Shared Function ExcelValueEquals(x As Object, y As Object, culture As CultureInfo) As Boolean
        If Object.Equals(x, y) Then Return True
        If y Is Nothing OrElse x Is Nothing Then Return False
        Dim xType As Type = x.GetType
        Dim yType As Type = y.GetType
        ' Same-type pairs that Object.Equals already rejected can only match as floating values
        ' within tolerance; every other same-type pair is unequal.
        If xType Is yType Then
            Select Case xType.Name
                Case "Double", "Single"
                    Return DoubleValueEquals(CDbl(x), CDbl(y))
                Case Else
                    Return False
            End Select
        Else
            ' After this swap a string is always y, so each branch below handles strings only as
            ' the second operand.
            If xType.Name = "String" Then
                Dim Temp = x
                x = y
                y = Temp
                Dim TempType As Type = xType
                xType = yType
                yType = TempType
            End If
        End If
        Select Case xType.Name
            ' Numeric x values compare with tolerance against numbers, and by serial against
            ' dates, times and offsets.
            Case "Double", "Single"
                Dim DoubleValue1 = CDbl(x)
                Select Case yType.Name
                    Case "Double", "Int32"
                        Return DoubleValueEquals(DoubleValue1, CDbl(y))
                    Case "DateTime"
                        ' Negative and too-large serials are rejected before FromOADate, which
                        ' would throw for them.
                        If DoubleValue1 < 0.0R OrElse _
                           DoubleValue1 > OADateMaxValue Then
                            Return False
                        Else
                            Dim DateValue3 As Date = Date.FromOADate(DoubleValue1)
                            Return DateTime.Compare(DateValue3, CDate(y)) = 0
                        End If
                    Case "String"
                        Dim StringValue = CStr(y)
                        If String.IsNullOrEmpty(StringValue) Then Return False
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        ' Long strings are compared as decimals, because a Double would drop
                        ' digits beyond about fifteen; CDec(x) is compared exactly against the
                        ' parsed value. Shorter strings use the double tolerance. Both parses
                        ' allow exponents, so "1.5E0" matches 1.5.
                        If StringValue.Length > 15 Then
                            Dim DecimalValue As Decimal
                            If Decimal.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, DecimalValue) Then
                                Return Decimal.Compare(CDec(x), DecimalValue) = 0
                            Else
                                GoTo EQ03
                            End If
                        Else
                            Dim DoubleValue3 As Double
                            If Double.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, DoubleValue3) Then
                                Return DoubleValueEquals(DoubleValue1, DoubleValue3)
                            Else
                                GoTo EQ03
                            End If
                        End If
' Number parsing failed, so the string may be a date: it is compared with FromOADate(x). This is
' tried only for a Double in serial range whose string contains a date or time separator; Single
' values never match a date.
EQ03:
                        If DoubleValue1 < 0.0R OrElse _
                           DoubleValue1 > OADateMaxValue Then
                            Return False
                        ElseIf xType.Name = "Single" Then
                            Return False
                        ElseIf StringValue.IndexOfAny(DateTimeChars) < 0 Then
                            Return False
                        Else
                            Dim DateValue2 As Date
                            If ValueParser.TryParse(StringValue, culture, DateValue2) Then
                                Dim DateValue3 As Date = Date.FromOADate(DoubleValue1)
                                Return DateTime.Compare(DateValue3, DateValue2) = 0
                            Else
                                Return False
                            End If
                        End If
                    ' Outside fifteen nines a tolerance match is not enough. The long must also
                    ' end in zeros at the double's precision: 1,000,000,000,000,000,000 formats
                    ' with "E19" as "1.0000000000000000000E+018" and passes, while
                    ' 1,234,567,890,123,456,789 gives "...67890E+018" and fails.
                    Case "Int64"
                        Dim dY = CDbl(y)
                        If Not DoubleValueEquals(DoubleValue1, dY) Then
                            Return False
                        ElseIf dY >= NegativeSaveLong AndAlso dY <= PositiveSaveLong Then
                            Return True
                        Else
                            Dim SaveLong = CLng(y)
                            Return SaveLong.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) >= 0
                        End If
                    Case "UInt64"
                        Dim dY = CDbl(y)
                        If Not DoubleValueEquals(DoubleValue1, dY) Then
                            Return False
                        ElseIf dY >= NegativeSaveLong AndAlso dY <= PositiveSaveLong Then
                            Return True
                        Else
                            Dim SaveULong = CULng(y)
                            Return SaveULong.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) >= 0
                        End If
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        ' True matches 1.0 and False matches 0.0, within tolerance.
                        Return If(CBool(y), DoubleValueEquals(DoubleValue1, 1.0R), DoubleValueEquals(DoubleValue1, 0.0R))
                    Case "Single", "Byte", "SByte", "Int16", "UInt16", "UInt32"
                        Return DoubleValueEquals(DoubleValue1, CDbl(y))
                    Case "TimeSpan"
                        If DoubleValue1 < 0.0R OrElse DoubleValue1 > OADateMaxValue Then
                            Return False
                        Else
                            Dim DateValue2 As Date = OADate0
                            ' The span is placed on OADate0, just as GetExcelValue(TimeSpan) does,
                            ' so a span and the serial written for it compare equal.
                            Return DateTime.Compare(DateValue2.Add(CType(y, TimeSpan)), Date.FromOADate(DoubleValue1)) = 0
                        End If
                    Case "DateTimeOffset"
                        If DoubleValue1 < 0.0R OrElse DoubleValue1 > OADateMaxValue Then
                            Return False
                        Else
                            ' FromOADate returns a date with unspecified kind, so the new
                            ' DateTimeOffset takes the local offset, and = then compares the two
                            ' instants.
                            Return CType(y, DateTimeOffset) = New DateTimeOffset(Date.FromOADate(DoubleValue1))
                        End If
                    Case Else
                        Return False
                End Select
            ' A DateTime x compares with a serial, with parsed text, or with another date by
            ' ticks; DateTime.Compare ignores Kind.
            Case "DateTime"
                Dim DateValue1 As Date = CDate(x)
                Select Case yType.Name
                    Case "Double"
                        Dim DoubleValue2 As Double = CDbl(y)
                        If DoubleValue2 < 0.0R OrElse DoubleValue2 > OADateMaxValue Then
                            Return False
                        Else
                            Return DateTime.Compare(DateValue1, Date.FromOADate(DoubleValue2)) = 0
                        End If
                    Case "String"
                        Dim DateValue2 As Date
                        If ValueParser.TryParse(CStr(y), culture, DateValue2) Then
                            Return DateTime.Compare(DateValue1, DateValue2) = 0
                        Else
                            Return False
                        End If
                    Case "DateTime"
                        Return DateTime.Compare(DateValue1, CDate(y)) = 0
                    Case Else
                        Return False
                End Select
            ' Small signed integers compare exactly with other integers and decimals, and with
            ' tolerance against floating values.
            Case "Int32", "Byte", "SByte", "Int16"
                Dim IntegerValue1 = CInt(x)
                Select Case yType.Name
                    Case "Int32", "Byte", "SByte", "Int16"
                        Return IntegerValue1 = CInt(y)
                    Case "Int64"
                        Return IntegerValue1 = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return IntegerValue1 = CULng(y)
                    Case "Double", "Single"
                        Return DoubleValueEquals(CDbl(x), CDbl(y))
                    Case "String"
                        Dim StringValue = CStr(y)
                        If String.IsNullOrEmpty(StringValue) Then Return False
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim IntegerValue2 As Integer
                        ' The text parse allows thousands separators and exponents, so 1000 equals
                        ' "1,000" and "1E3"; text with a fraction that does not fit an Integer
                        ' returns False.
                        If Integer.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, IntegerValue2) Then
                            Return IntegerValue1 = IntegerValue2
                        Else
                            Return False
                        End If
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), IntegerValue1 = 1, IntegerValue1 = 0)
                    Case Else
                        Return False
                End Select
            ' Int64 mirrors the Double/Int64 case above, checking the long's own range before the
            ' digit test.
            Case "Int64"
                Dim LongValue1 = CLng(x)
                Select Case yType.Name
                    Case "Double", "Single"
                        If Not DoubleValueEquals(CDbl(x), CDbl(y)) Then
                            Return False
                        ElseIf LongValue1 >= NegativeSaveLong AndAlso LongValue1 <= PositiveSaveLong Then
                            Return True
                        Else
                            Return LongValue1.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) >= 0
                        End If
                    Case "String"
                        Dim StringValue = CStr(y)
                        If String.IsNullOrEmpty(StringValue) Then Return False
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim LongValue2 As Long
                        If Long.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, LongValue2) Then
                            Return LongValue1 = LongValue2
                        Else
                            Return False
                        End If
                    Case "Int32", "Int64", "Byte", "SByte", "Int16"
                        Return LongValue1 = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return LongValue1 = CULng(y)
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), LongValue1 = 1L, LongValue1 = 0L)
                    Case Else
                        Return False
                End Select
            ' The unsigned group follows the same rules as Int64, including the fifteen-nines
            ' shortcut and the "E19" zero test for large values.
            Case "UInt64", "UInt32", "UInt16"
                Dim ULongValue As ULong = CULng(x)
                Select Case yType.Name
                    Case "Double", "Single"
                        If Not DoubleValueEquals(CDbl(x), CDbl(y)) Then
                            Return False
                        ElseIf ULongValue >= NegativeSaveLong AndAlso ULongValue <= PositiveSaveLong Then
                            Return True
                        Else
                            Return ULongValue.ToString("E19").IndexOf("00000E", StringComparison.Ordinal) >= 0
                        End If
                    Case "String"
                        Dim StringValue = CStr(y)
                        If String.IsNullOrEmpty(StringValue) Then Return False
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim ULongValue2 As ULong
                        If ULong.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, ULongValue2) Then
                            Return ULongValue = ULongValue2
                        Else
                            Return False
                        End If
                    Case "Int32", "Int64", "Byte", "SByte", "Int16"
                        Return ULongValue = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return ULongValue = CULng(y)
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), ULongValue = 1, ULongValue = 0)
                    Case Else
                        Return False
                End Select
            Case "Decimal"
                Dim DecimalValue1 = CDec(x)
                Select Case yType.Name
                    Case "Double", "Single"
                        ' Floating values are converted with CDec, which rounds to about fifteen
                        ' significant digits, and then compared exactly, with no tolerance.
                        Return DecimalValue1 = CDec(y)
                    Case "String"
                        Dim StringValue = CStr(y)
                        If String.IsNullOrEmpty(StringValue) Then Return False
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim DecimalValue2 As Decimal
                        If Decimal.TryParse(StringValue, NumberStyles.Number Or NumberStyles.AllowExponent, culture, DecimalValue2) Then
                            Return DecimalValue1 = DecimalValue2
                        Else
                            Return False
                        End If
                    Case "Int32", "Int64", "Byte", "SByte", "Int16", "UInt16", "UInt32", "UInt64"
                        Return DecimalValue1 = CDec(y)
                    Case "Decimal"
                        Return DecimalValue1 = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), DecimalValue1 = 1D, DecimalValue1 = 0D)
                    Case Else
                        Return False
                End Select
            ' A boolean x accepts numbers equal to 1 or 0 and the strings listed below; "Yes" and
            ' "No" are not accepted here, although the ribbon shows booleans that way.
            Case "Boolean"
                Dim BooleanValue1 = CBool(x)
                Select Case yType.Name
                    Case "Double", "Single"
                        Return If(BooleanValue1, DoubleValueEquals(CDbl(y), 1.0R), DoubleValueEquals(CDbl(y), 0.0R))
                    Case "String"
                        Dim StringValue As String = CStr(y)
                        If BooleanValue1 Then
                            ' Text matches "1"/"0" exactly, or "True"/"False" in any letter case.
                            Return StringValue = "1" OrElse String.Equals(StringValue, "True", StringComparison.OrdinalIgnoreCase)
                        Else
                            Return StringValue = "0" OrElse String.Equals(StringValue, "False", StringComparison.OrdinalIgnoreCase)
                        End If
                    Case "Int32", "Int16", "SByte", "Byte"
                        Return If(BooleanValue1, CInt(y) = 1, CInt(y) = 0)
                    Case "Int64"
                        Return If(BooleanValue1, CLng(y) = 1L, CLng(y) = 0L)
                    Case "UInt64", "UInt32", "UInt16"
                        Return If(BooleanValue1, CDec(CULng(y)) = 1D, CDec(CULng(y)) = 0D)
                    Case "Decimal"
                        Return If(BooleanValue1, CDec(y) = 1D, CDec(y) = 0D)
                    Case "Boolean"
                        Return BooleanValue1 = CBool(y)
                    Case Else
                        Return False
                End Select
            ' A span x compares with a serial placed on OADate0, with a DateTime on either of two
            ' bases, or with text parsed as a span.
            Case "TimeSpan"
                Dim TimeSpanValue1 As TimeSpan = CType(x, TimeSpan)
                Select Case yType.Name
                    Case "Double"
                        Dim DoubleValue2 As Double = CDbl(y)
                        If DoubleValue2 < 0.0R OrElse DoubleValue2 > OADateMaxValue Then
                            Return False
                        Else
                            Dim DateValue2 As Date = OADate0
                            Return DateTime.Compare(DateValue2.Add(TimeSpanValue1), Date.FromOADate(DoubleValue2)) = 0
                        End If
                    Case "DateTime"
                        Dim DateValue2 As Date = CDate(y)
                        Dim DateValue3 As Date = New DateTime
                        ' The DateTime is first matched as Date.MinValue plus the span, then as
                        ' OADate0 plus the span; these are the two ways GetExcelValue and cells
                        ' represent a time of day.
                        If DateTime.Compare(DateValue3.Add(TimeSpanValue1), DateValue2) = 0 Then Return True
                        DateValue3 = OADate0
                        Return DateTime.Compare(DateValue3.Add(TimeSpanValue1), DateValue2) = 0
                    Case "String"
                        Dim TimeSpanValue2 As TimeSpan
                        If ValueParser.TryParse(CStr(y), culture, TimeSpanValue2) Then
                            Return TimeSpanValue1 = TimeSpanValue2
                        Else
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            ' Offsets compare as instants: serials and DateTimes are first wrapped in a
            ' DateTimeOffset with the offset their Kind implies.
            Case "DateTimeOffset"
                Dim DateTimeOffsetValue1 As DateTimeOffset = CType(x, DateTimeOffset)
                Select Case yType.Name
                    Case "Double"
                        Dim DoubleValue2 As Double = CDbl(y)
                        If DoubleValue2 < 0.0R OrElse DoubleValue2 > OADateMaxValue Then
                            Return False
                        Else
                            Dim DateValue3 = Date.FromOADate(DoubleValue2)
                            Return DateTimeOffsetValue1 = New DateTimeOffset(DateValue3)
                        End If
                    Case "DateTime"
                        Return DateTimeOffsetValue1 = New DateTimeOffset(CDate(y))
                    Case "String"
                        Dim DateTimeOffsetValue2 As DateTimeOffset
                        If ValueParser.TryParse(CStr(y), culture, DateTimeOffsetValue2) Then
                            Return DateTimeOffsetValue1 = DateTimeOffsetValue2
                        Else
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            ' A Guid x matches another Guid or text that ValueParser reads as the same Guid.
            Case "Guid"
                Dim GuidValue1 As Guid = CType(x, Guid)
                Select Case yType.Name
                    Case "String"
                        Dim GuidValue2 As Guid
                        If ValueParser.TryParse(CStr(y), GuidValue2) Then
                            Return GuidValue1 = GuidValue2
                        Else
                            Return False
                        End If
                    Case "Guid"
                        Return GuidValue1 = CType(y, Guid)
                    Case Else
                        Return False
                End Select
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Two-stage tolerance test. It first checks the absolute difference, then, when neither value
    ''' is zero, the difference divided by dx. 1.0 against 1.0 + 1e-15 passes the first stage. 1e6
    ''' against 1e6 + 1e-9 fails it but passes the second (about 1e-15 relative), while 1e6 against
    ''' 1e6 + 1e-8 fails both.
    ''' </summary>
    Friend Shared Function DoubleValueEquals(dx As Double, dy As Double) As Boolean
        If dx = dy Then Return True
        Dim Test = dx - dy
        If Test > NegativeThreshold AndAlso Test < PositiveThreshold Then
            Return True
        ElseIf dx = 0 OrElse dy = 0 Then
            Return False
        Else
            ' Dividing by dx alone makes the test depend on argument order when the two values
            ' differ a lot, though both orders agree for values that are close.
            Test = Test / dx
            Return Test > NegativeThreshold AndAlso Test < PositiveThreshold
        End If

    End Function

#End Region

End Class
End Namespace
