' Shared conversion helpers for raw values read from database data readers. Most take an Object
' and return the converted value when the input has the expected type or text form; otherwise they
' return the input unchanged, so a caller can apply one per column without checking types first.
' The helpers cover booleans, numbers, times of day, dates with and without offsets, GUIDs,
' unsigned integers packed in bytes, and binary data written as hex, Base64 or bit strings. Text
' is parsed with the invariant culture. The only shared state is the constants and two character
' lookup tables, which are filled while the type is initialized and are used by the hex writers.
Imports System.Data
Imports System.Globalization

Namespace DbCore

	Class DbDataReaderCommonFunctions

#Region "Constants"
		''' <summary>
		''' Prefix written before hex output by the default and SQL Server converters, and stripped
		''' when a hex string is parsed.
		''' </summary>
		Friend Const BinaryPrefixDefault As String = "0x"
		''' <summary>
		''' Prefix written by the PostgreSQL converter; the parser strips it the same way as "0x".
		''' </summary>
		Friend Const BinaryPrefixPostgreSQL As String = "\x"
		''' <summary>
		''' An empty prefix makes the hex writer take its prefix-free overload.
		''' </summary>
		Friend Const BinaryPrefixOracle As String = ""
#End Region

		''' <summary>
		''' Day zero of the OLE Automation date scale.
		''' </summary>
		Friend Shared OADate0 As New Date(1899, 12, 30)

		''' <summary>
		''' Maps a Date's Kind to the DataSet column mode. Both Unspecified and any other Kind map
		''' to UnspecifiedLocal.
		''' </summary>
		Friend Shared Function GetDateTimeMode(ByVal value As Date) As DataSetDateTime

			Select Case value.Kind
				Case DateTimeKind.Utc
					Return DataSetDateTime.Utc
				Case DateTimeKind.Local
					Return DataSetDateTime.Local
				Case DateTimeKind.Unspecified
					Return DataSetDateTime.UnspecifiedLocal
				Case Else
					Return DataSetDateTime.UnspecifiedLocal
			End Select

		End Function

    ''' <summary>
    ''' Null and DBNull become Nothing. A string longer than two characters loses one pair of
    ''' surrounding double quotes, e.g. "abc" in quotes becomes abc. A bare pair of quotes (length
    ''' 2) is returned unchanged.
    ''' </summary>
    Friend Shared Function ConvertToObject(ByVal value As Object) As Object

      If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

      Dim s As String = TryCast(value, String)
      If s IsNot Nothing AndAlso s.Length > 1 Then
        If s.Length > 2 _
          AndAlso s(0) = """"C AndAlso s(s.Length - 1) = """"C Then
          value = s.Substring(1, s.Length - 2)
        End If
      End If

      Return value

    End Function

    ''' <summary>
    ''' Null and DBNull become Nothing; anything else becomes its ToString() text.
    ''' </summary>
    Friend Shared Function ConvertToString(ByVal value As Object) As Object

      If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

      Return value.ToString()

    End Function

#Region "Boolean"
		''' <summary>
		''' Used by ConvertToDateTime. These are ISO round-trip layouts with a required offset, with
		''' and without up to seven fraction digits.
		''' </summary>
		Private Shared ReadOnly DateTimeOffsetStringFormats As String() = New String() {
				"yyyy'-'MM'-'dd'T'HH':'mm':'sszzz",
				"yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'FFFFFFFzzz"}

		''' <summary>
		''' Only the byte value 1 gives True; 0, 2 and every other byte give False.
		''' </summary>
		Friend Shared Function ConvertByteToBoolean(ByVal value As Object) As Object

			If TypeOf value Is Byte Then Return CByte(value) = 1

			Return value

		End Function

		''' <summary>
		''' Any string other than "true" (any case) or "1" gives False, e.g. "yes" or "t". Values
		''' that are not strings pass through.
		''' </summary>
		Friend Shared Function ConvertStringToBoolean(ByVal value As Object) As Object

			Dim s As String = TryCast(value, String)
      If s IsNot Nothing Then
        Return String.Equals("true", s, StringComparison.OrdinalIgnoreCase) OrElse String.Equals("1", s, StringComparison.Ordinal)
      End If

      Return value

		End Function
#End Region

#Region "Numbers"
    ''' <summary>
    ''' The trip through Decimal keeps only the Single's significant digits, so 0.1F becomes the
    ''' Double 0.1 and not 0.100000001490116.
    ''' </summary>
    Friend Shared Function ConvertSingle(ByVal value As Object) As Object

      If TypeOf value Is Single Then
        ' Преобразуем math.round(double(0.1), 1) в Decimal
        Return Convert.ToDouble(CDec(value))
      End If

      Return value

    End Function
#End Region

#Region "TimeSpan"
    ''' <summary>
    ''' Fallback layouts for ConvertToTimeSpan: the standard short and long TimeSpan formats, plus a
    ''' form with a leading '+' and a day count.
    ''' </summary>
    Private Shared ReadOnly TimeParseFormats As String() = New String() {
        "g", "G", "'+'dd' 'hh':'mm':'ss'.'FFFFFFF"}
    ''' <summary>
    ''' Time-of-day layouts for ConvertTimeStringToTimeSpan. The fraction is optional and has up to
    ''' seven digits.
    ''' </summary>
    Private Shared ReadOnly TimeStringParseFormats As String() = New String() {
        "hh':'mm':'ss",
        "hh':'mm':'ss'.'FFFFFFF"}

    Friend Shared Function ConvertTimeStringToTimeSpan(ByVal value As Object) As Object

      Dim s As String = TryCast(value, String)

      ' An 18-character string ending in "00" is cut to 16 characters, e.g. "12:34:56.123456700"
      ' becomes "12:34:56.1234567", which fits the seven-digit layout.
      If s IsNot Nothing _
        AndAlso s.Length = 18 _
        AndAlso s(17) = "0"c _
        AndAlso s(16) = "0"c Then

        ' В MySql часть '00000000` - это количество дней в интервале
        ' Обрежем их.
        s = s.Substring(0, 16)

      End If

      Dim ts As TimeSpan
      ' Null or non-matching input makes TryParseExact return False, so the original value is
      ' returned.
      If TimeSpan.TryParseExact(s, TimeStringParseFormats, CultureInfo.InvariantCulture, ts) Then
        Return ts
      Else
        Return value
      End If

    End Function

    ''' <summary>
    ''' Strings are tried in order: the general invariant TimeSpan parse, then the exact layouts,
    ''' then a full date-time whose time of day is taken. DateTimeOffset and Date values give their
    ''' time of day. Anything else, including a string no parser accepts, is returned unchanged.
    ''' </summary>
    Friend Shared Function ConvertToTimeSpan(ByVal value As Object) As Object

      Dim s As String = TryCast(value, String)
      If Not (s Is Nothing) Then
        Dim result As TimeSpan
        Dim offset As DateTimeOffset

        If TimeSpan.TryParse(s, CultureInfo.InvariantCulture, result) Then

          Return result

        ElseIf TimeSpan.TryParseExact(s, TimeParseFormats, CultureInfo.InvariantCulture, result) Then

          Return result

        ElseIf DateTimeOffset.TryParse(s, CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, offset) Then

          ' Гипотеза, не тестировалась
          Return offset.TimeOfDay

        End If

      ElseIf TypeOf value Is DateTimeOffset Then

        Return CType(value, DateTimeOffset).TimeOfDay

      ElseIf TypeOf value Is Date Then

        Return CType(value, Date).TimeOfDay

      End If

      Return value

    End Function

    Friend Shared Function ConvertDateTimeToTimeSpan(ByVal value As Object) As Object

      If TypeOf value Is Date Then Return CType(value, Date).TimeOfDay

      Return value

    End Function

    ''' <summary>
    ''' Reads the number as a fraction of a day. It is multiplied by 86400 and rounded to whole
    ''' seconds, then scaled to ticks, e.g. 0.25 gives 21600 s, which is 06:00:00.
    ''' </summary>
    Friend Shared Function ConvertDecimalToTimeSpan(ByVal value As Object) As Object

      ' Посколько тип decimal из SQLite это double, он не должен
      ' быть преобразован автоматически в TimeSpan.
      ' Оставляем автоматическое преобразование только для PostgreSQL


      If TypeOf value Is Decimal Then
        ' numeric / decimal --> time
        ' Посчитано по основанию что поле time(3) в PostgreSQL в nummeric(10,3)
        Return New TimeSpan(Convert.ToInt64(CDec(value) * 86400D) * TimeSpan.TicksPerSecond)

      ElseIf TypeOf value Is Double Then
        ' decimal --> timestamp

        Return New TimeSpan(CLng(CDbl(value) * 86400D) * TimeSpan.TicksPerSecond)

      End If


      Return value

    End Function

    ''' <summary>
    ''' Same arithmetic as ConvertDecimalToTimeSpan, but Double is checked first, e.g. 0.5 gives
    ''' 43200 s, which is 12:00:00.
    ''' </summary>
    Friend Shared Function ConvertDoubleToTimeSpan(ByVal value As Object) As Object

      ' Посколько тип decimal из SQLite это double, он не должен
      ' быть преобразован автоматически в TimeSpan.
      ' Оставляем автоматическое преобразование только для PostgreSQL

      If TypeOf value Is Double Then
        ' float --> timestamp
        Return New TimeSpan(CLng(CDbl(value) * 86400D) * TimeSpan.TicksPerSecond)

      ElseIf TypeOf value Is Decimal Then
        ' numeric / decimal --> time
        ' Посчитано по основанию что поле time(3) в PostgreSQL в nummeric(10,3)
        Return New TimeSpan(Convert.ToInt64(CDec(value) * 86400D) * TimeSpan.TicksPerSecond)

      End If

      Return value

    End Function
#End Region

#Region "Date and Time"
    ''' <summary>
    ''' Strings are tried first against the exact offset layouts. A match gives the clock time as
    ''' written, with the offset dropped and Kind Unspecified. Next comes the general invariant Date
    ''' parse. The MySQL zero date is checked last because both parsers reject it. Non-string values
    ''' pass through.
    ''' </summary>
    Friend Shared Function ConvertToDateTime(ByVal value As Object) As Object

      ' В SQLite read_text(aSqliteString) прочиитывает дату и время как строку UTF-8

      Dim s As String = TryCast(value, String)
      If s Is Nothing Then Return value

      Dim offset As DateTimeOffset
      If DateTimeOffset.TryParseExact(s, DateTimeOffsetStringFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, offset) Then
        Return offset.DateTime
      End If

      Dim dt As Date
      If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
        Return dt
      End If

      If s = "0000-00-00" Then Return Nothing ' Вырожденный случай для MySQL. Этим временем обозначается null

      Return value

    End Function

    ''' <summary>
    ''' Keeps the clock time and drops the offset; the result has Kind Unspecified.
    ''' </summary>
    Friend Shared Function ConvertDateTimeOffsetToDateTime(ByVal value As Object) As Object

      If TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).DateTime

      Return value

    End Function

    ''' <summary>
    ''' Picks the shortest fraction that loses no ticks. Whole seconds print no fraction. A fraction
    ''' that is a multiple of 10000 ticks (whole milliseconds) prints three digits, e.g. 10:00:00.5
    ''' at +03:00 gives "10:00:00.500+03:00". Any finer fraction prints all seven digits.
    ''' </summary>
    Friend Shared Function ConvertDateTimeOffsetToTimeTzString(ByVal value As Object) As Object

      If TypeOf value Is DateTimeOffset Then
        Dim o As DateTimeOffset = CType(value, DateTimeOffset)

        Dim hasTicks As Boolean = o.Ticks Mod TimeSpan.TicksPerSecond > 0
        Dim format As String
        If hasTicks AndAlso o.Ticks Mod 10000 > 0 Then
          format = "HH':'mm':'ss'.'fffffffzzz"
        ElseIf hasTicks Then
          format = "HH':'mm':'ss'.'fffzzz"
        Else
          format = "HH':'mm':'sszzz"
        End If
        Return o.ToString(format, CultureInfo.InvariantCulture)


      End If

      Return value

    End Function

    ''' <summary>
    ''' AssumeUniversal makes strings without an offset read as UTC. Strings with an offset keep it.
    ''' </summary>
    Friend Shared Function ConvertToDateTimeOffset(ByVal value As Object) As Object

      ' В SQLite read_text(aSqliteString) прочиитывает дату и время как строку UTF-8

      Dim s As String = TryCast(value, String)
      If s IsNot Nothing Then
        Dim offset As DateTimeOffset
        If DateTimeOffset.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, offset) Then
          Return offset
        End If

        Dim dt As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
          ' Fallback parse: the clock time is kept and marked UTC, so the offset is zero.
          Return New DateTimeOffset(Date.SpecifyKind(dt, DateTimeKind.Utc))
        End If
      ElseIf TypeOf value Is Date Then
        ' A Date value is taken as UTC whatever its Kind, and its clock time is not shifted.
        Return New DateTimeOffset(Date.SpecifyKind(CDate(value), DateTimeKind.Utc))
      End If

      Return value

    End Function

    ''' <summary>
    ''' Only a Local Date gets the local zone offset. Utc and Unspecified are both read as UTC with
    ''' offset zero.
    ''' </summary>
    Friend Shared Function ConvertDateTimeToDateTimeOffset(ByVal value As Object) As Object

      If TypeOf value Is Date Then
        Dim d As Date = CType(value, Date)
        If d.Kind = DateTimeKind.Local Then
          value = New DateTimeOffset(Date.SpecifyKind(d, DateTimeKind.Local))
        Else
          value = New DateTimeOffset(Date.SpecifyKind(d, DateTimeKind.Utc))
        End If
      End If

      Return value

    End Function

    ''' <summary>
    ''' The mirror of ConvertDateTimeToDateTimeOffset: only Utc stays UTC, and Unspecified is read
    ''' as local time.
    ''' </summary>
    Friend Shared Function ConvertLocalDateTimeToDateTimeOffset(ByVal value As Object) As Object

      If TypeOf value Is Date Then
        Dim d As Date = CType(value, Date)
        If d.Kind = DateTimeKind.Utc Then
          value = New DateTimeOffset(Date.SpecifyKind(d, DateTimeKind.Utc))
        Else
          value = New DateTimeOffset(Date.SpecifyKind(d, DateTimeKind.Local))
        End If
      End If

      Return value

    End Function

#End Region

#Region "String"
    ''' <summary>
    ''' Invariant parse that allows surrounding whitespace and a leading sign. Overflow or bad text
    ''' returns the original string.
    ''' </summary>
    Friend Shared Function ConvertStringToInt(ByVal value As Object) As Object
      Dim s As String = TryCast(value, String)
      If s IsNot Nothing Then
        Dim result As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
          Return result
        End If
      End If
      Return value
    End Function

    Friend Shared Function ConvertStringToLong(ByVal value As Object) As Object
      Dim s As String = TryCast(value, String)
      If Not (s Is Nothing) Then
        Dim result As Long
        If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
          Return result
        End If
      End If
      Return value
    End Function

    ''' <summary>
    ''' NumberStyles.Number also accepts a decimal point and thousands separators, e.g. "1,234.5".
    ''' </summary>
    Friend Shared Function ConvertStringToDecimal(ByVal value As Object) As Object
      Dim s As String = TryCast(value, String)
      If Not (s Is Nothing) Then
        Dim result As Decimal
        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, result) Then
          Return result
        End If
      End If
      Return value
    End Function

#End Region

#Region "Guid"
    ''' <summary>
    ''' If the standard GUID forms fail, the string is retried after rewriting by
    ''' ValueParser.ConvertBinaryStringToGuidString. A string neither attempt accepts is returned as
    ''' is.
    ''' </summary>
    Friend Shared Function ConvertStringToGuid(ByVal value As Object) As Object

      Dim s As String = TryCast(value, String)
      If s IsNot Nothing Then
        Dim result As Guid
        If Guid.TryParse(s, result) Then
          Return result
        ElseIf Guid.TryParse(ValueParser.ConvertBinaryStringToGuidString(s), result) Then
          Return result
        End If
      End If

      Return value

    End Function

    ''' <summary>
    ''' The Guid constructor takes exactly 16 bytes and throws ArgumentException for any other
    ''' length.
    ''' </summary>
    Friend Shared Function ConvertByteArrayToGuid(ByVal value As Object) As Object

      Dim bytes As Byte() = TryCast(value, Byte())
      If bytes IsNot Nothing Then Return New Guid(bytes)

      Return value

    End Function
#End Region

#Region "Other Types"
    Friend Shared Function ConvertBooleanToInt(ByVal value As Object) As Object

      ' Returns Integer 1 or 0, not a Boolean.
      If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)

      Return value

    End Function
#End Region

#Region "ULong"
    Friend Shared Function ConvertByteArrayToULong(ByVal value As Object) As Object

      Dim bytes As Byte() = TryCast(value, Byte())
      If bytes IsNot Nothing Then
        Return ConvertByteArrayToULong(bytes)
      End If

      Return value

    End Function

    ''' <summary>
    ''' The boxed result type depends on length: 1 byte returns a Byte, 2 a UInt16, 4 a UInt32, 8 a
    ''' UInt64. Other lengths up to 8 are padded and return a UInt64.
    ''' </summary>
    Friend Shared Function ConvertByteArrayToULong(ByVal value As Byte()) As Object

      If value Is Nothing Then
        Return Nothing

      ElseIf value.Length = 3 Then
        ' Это не ошибка, таки бывает в сырых данных, например
        ' `SELECT cast(cast(1 as uint8)as blob) as field_blob`
        ' выдаёт '\x00\x00\x00'
      ElseIf value.Length = 1 Then
        Return value(0)
      ElseIf value.Length = 2 Then
        Return BitConverter.ToUInt16(value, 0)
      ElseIf value.Length = 4 Then
        Return BitConverter.ToUInt32(value, 0)
      ElseIf value.Length = 8 Then
        Return BitConverter.ToUInt64(value, 0)
      End If

      ' Nine or more bytes cannot fit in a UInt64.
      If value.Length > 8 Then Return Nothing

      ' value.Length equals 0, 3 or 5 to 7

      Dim data As Byte() = New Byte(7) {}
      ' Shorter arrays fill the first positions of an 8-byte buffer, with zeros after them. An empty
      ' array gives 0 and longer than 8 gives Nothing. BitConverter reads in machine byte order.
      Array.Copy(value, 0, data, 0, value.Length)

      Return BitConverter.ToUInt64(data, 0)

    End Function

    Friend Shared Function ConvertToULong(ByVal value As Object) As Object

      ' Convert.ToUInt64 turns Nothing into 0. It throws on DBNull and on negative or too-large
      ' numbers, and parses strings with the current culture.
      Return Convert.ToUInt64(value)

    End Function
#End Region

#Region "Binary"
    ''' <summary>
    ''' Byte arrays become uppercase hex after the given prefix, with no suffix, e.g. {&amp;H0F,
    ''' &amp;HA0} with "\x" gives "\x0FA0". Other values pass through.
    ''' </summary>
    Friend Shared Function ConvertByteArrayToString(ByVal value As Object, ByVal prefix As String) As Object

      Dim bytes As Byte() = TryCast(value, Byte())
      If bytes IsNot Nothing Then Return ConvertByteArrayToHexString(bytes, prefix, vbNullString)

      Return value

    End Function

    ''' <summary>
    ''' Uses the "0x" prefix, so this gives the same output as the SQL Server variant.
    ''' </summary>
    Friend Shared Function ConvertByteArrayToString(ByVal value As Object) As Object

      Return ConvertByteArrayToString(value, DbDataReaderCommonFunctions.BinaryPrefixDefault)

    End Function

    Friend Shared Function ConvertByteArrayToStringSqlServer(ByVal value As Object) As Object

      Return ConvertByteArrayToString(value, DbDataReaderCommonFunctions.BinaryPrefixDefault)

    End Function

    Friend Shared Function ConvertByteArrayToStringPostgreSql(ByVal value As Object) As Object

      Return ConvertByteArrayToString(value, DbDataReaderCommonFunctions.BinaryPrefixPostgreSQL)

    End Function

    Friend Shared Function ConvertBitArrayToString(ByVal value As Object) As Object

      Dim bits As BitArray = TryCast(value, BitArray)
      If bits IsNot Nothing Then Return ToBitString(bits)

      Return value

    End Function

    ''' <summary>
    ''' Bit 0 becomes the first character, e.g. bits True, False, True give "101". An empty BitArray
    ''' gives an empty string.
    ''' </summary>
    Friend Shared Function ToBitString(ByVal bits As BitArray) As String

      Dim chars(bits.Count - 1) As Char

      For i As Integer = 0 To bits.Count - 1
        chars(i) = If(bits(i), "1"c, "0"c)
      Next

      Return New String(chars)

    End Function

		''' <summary>
		''' Rethrows a decode failure with the input string added to the message and the original
		''' exception kept as the inner one.
		''' </summary>
		Private Shared Function ConvertBase64StringToByteArray(
				ByVal hex As String) As Byte()

			Try
				Return Convert.FromBase64String(hex)
			Catch ex As FormatException
				Throw New FormatException(ex.Message & Environment.NewLine & hex, ex)
			End Try

		End Function

		''' <summary>
		''' Only strings are decoded. A decode error is thrown, not swallowed.
		''' </summary>
		Friend Shared Function ConvertStringToByteArray(ByVal value As Object) As Object

      If TypeOf value Is String Then
        Return ConvertStringToByteArray(CStr(value))
      End If

      Return value

    End Function

    Friend Shared Function ConvertStringToByteArray(
        ByVal hex As String
      ) As Byte()


      If hex Is Nothing Then
        Return Nothing
      End If

			Dim hexLength As Integer = hex.Length

			If hexLength = 0 Then
				Return Array.Empty(Of Byte)()
			End If

			' A trailing '=' marks Base64 padding, so the string skips hex decoding.
			If hex(hexLength - 1) = "="c Then

				' Сериализация, используемая SQLAlchemy
				Return ConvertBase64StringToByteArray(hex)

			End If

			Dim startIndex As Integer = 0

			If hex.StartsWith(BinaryPrefixDefault) _
				OrElse hex.StartsWith(BinaryPrefixPostgreSQL) Then

				' '0x0F' или '\x0F'
				startIndex = 2

			End If

			' Handles the SQL literal form X'0F' when no 0x/\x prefix matched. The digits start
			' after the opening quote, and hexLength drops the closing quote, e.g. "X'0FA0'" gives
			' start 2, length 6 and two bytes.
			If startIndex = 0 _
				AndAlso hexLength > 2 _
				AndAlso hex(1) = "'"c AndAlso hex(hexLength - 1) = "'"c _
				AndAlso (hex(0) = "X"c OrElse hex(0) = "x"c) Then

				' 'X'0F''
				startIndex = 2
				hexLength -= 1

			End If

			' Checks parity on the full length. Every accepted prefix takes exactly two
			' characters, so the digit count has the same parity.
			If hexLength Mod 2 = 1 Then
				Throw New Exception("The binary value cannot have an odd number of digits")
			End If

			Dim bytes As Byte() = New Byte(((hexLength - startIndex) >> 1) - 1) {}
			Dim byteIndex As Integer = 0

			For i As Integer = startIndex To hexLength - 1 Step 2

				Dim d0 As Integer = Asc(hex.Chars(i))
				Dim d1 As Integer = Asc(hex.Chars(i + 1))

				' Maps character codes to nibble values: '0'-'9' subtract 48, 'A'-'F' subtract 55,
				' 'a'-'f' subtract 87. Codes below '0', the symbols between '9' and 'A' (left
				' unshifted), and letters past F all fall outside 0-15 and fail the check.
				d0 -= If(d0 < 58, 48, If(d0 < 65, 0, If(d0 < 97, 55, 87)))
				d1 -= If(d1 < 58, 48, If(d1 < 65, 0, If(d1 < 97, 55, 87)))

				If d0 >= 0 AndAlso d0 <= &HF AndAlso d1 >= 0 AndAlso d1 <= &HF Then

					bytes(byteIndex) = CByte(d0 << 4 Or d1)
					byteIndex += 1

				Else

					' A prefix-free string whose length is a multiple of 4 may be a GUID or
					' unpadded Base64. For example, "AQID" fails on 'Q', is not a GUID, and
					' decodes as Base64 to {1, 2, 3}. A Base64 string made only of hex digits is
					' decoded as hex instead.
					If startIndex = 0 AndAlso hexLength Mod 4 = 0 Then
						Dim g As Guid
						If Guid.TryParse(hex, g) Then
							Return g.ToByteArray()
						End If
						Return ConvertBase64StringToByteArray(hex)
					End If

					' Reports whichever character of the pair failed, as an index into the whole
					' string, prefix included.
					Dim chIndex As Integer = If(d0 < 0 OrElse d0 > &HF, i, i + 1)

					Throw New FormatException(
						String.Format(
							CultureInfo.InvariantCulture,
							"Binary string '{0}' contains non-hex character '{1}' at position {2}",
							hex,
							hex(chIndex),
							chIndex
						)
					)
				End If

			Next

			Return bytes

    End Function

    ''' <summary>
    ''' _lookup1 and _lookup2 hold the high and low uppercase hex digit for each byte value. They
    ''' are declared before _lookupFilled because shared initializers run in order, and the arrays
    ''' must exist before FillLookupChars writes to them.
    ''' </summary>
    Private Shared ReadOnly _lookup1 As Char() = New Char(255) {}
    Private Shared ReadOnly _lookup2 As Char() = New Char(255) {}
    Private Shared ReadOnly _lookupFilled As Boolean = FillLookupChars()

    Private Shared Function FillLookupChars() As Boolean
      CreateLookupChars()
      Return True
    End Function

    Private Shared Sub CreateLookupChars()

      For i As Integer = 0 To 255
        Dim s As String = i.ToString("X2")
        _lookup1(i) = s(0)
        _lookup2(i) = s(1)
      Next

    End Sub

    Friend Shared Function ConvertByteArrayToHexString(ByVal bytes As Byte(),
        ByVal prefix As String, ByVal suffix As String) As String

      Return ConvertByteArrayToHexString(bytes, bytes.Length, prefix, suffix)

    End Function

    ''' <summary>
    ''' Writes only the first length bytes. The layout is the prefix, two characters per byte, then
    ''' the suffix, e.g. {&amp;HAB} with "0x" and "h" gives "0xABh". When length is 0 only the
    ''' prefix is returned. An empty prefix hands off to the prefix-free overload, which writes no
    ''' suffix.
    ''' </summary>
    Friend Shared Function ConvertByteArrayToHexString(ByVal bytes As Byte(),
        ByVal length As Integer, ByVal prefix As String, ByVal suffix As String) As String

      ' The tables are filled when the class is initialized. Afterwards entry 0 holds '0', so a
      ' null char there means they are not filled yet.
      If _lookup1(0) = ControlChars.NullChar Then CreateLookupChars()

      If length = 0 Then
        Return prefix
      ElseIf String.IsNullOrEmpty(prefix) Then
        Return ConvertByteArrayToHexString(bytes, length)
      End If

      Dim prefixLength As Integer = prefix.Length
      Dim suffixLength As Integer = If(suffix Is Nothing, 0, suffix.Length)
      Dim hexChars(2 * length + prefixLength + suffixLength - 1) As Char

      For i As Integer = 0 To prefixLength - 1
        hexChars(i) = prefix.Chars(i)
      Next

      For i As Integer = 0 To length - 1
        hexChars(2 * i + prefixLength) = _lookup1(bytes(i))
        hexChars(2 * i + 1 + prefixLength) = _lookup2(bytes(i))
      Next

      If suffix IsNot Nothing Then

        Dim start As Integer = prefixLength + length * 2

        For i As Integer = 0 To suffixLength - 1
          hexChars(start + i) = suffix.Chars(i)
        Next

      End If

      Return New String(hexChars)

    End Function

    Friend Shared Function ConvertByteArrayToHexString(ByVal bytes As Byte()) As String

      Return ConvertByteArrayToHexString(bytes, bytes.Length)

    End Function

    ''' <summary>
    ''' Writes the first length bytes as hex with no prefix or suffix, e.g. {&amp;H01, &amp;HFF}
    ''' gives "01FF".
    ''' </summary>
    Friend Shared Function ConvertByteArrayToHexString(ByVal bytes As Byte(), ByVal length As Integer) As String

      If _lookup1(0) = ControlChars.NullChar Then CreateLookupChars()

      If length = 0 Then Return String.Empty

      Dim hexChars(length * 2 - 1) As Char

      For i As Integer = 0 To length - 1
        hexChars(2 * i) = _lookup1(bytes(i))
        hexChars(2 * i + 1) = _lookup2(bytes(i))
      Next

      Return New String(hexChars)

    End Function

#End Region

  End Class

End Namespace
