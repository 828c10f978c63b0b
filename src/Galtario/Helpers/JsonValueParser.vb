' Guesses the type of a JSON value from its raw text and parses it. GetTypedValue takes a token as
' it appears in JSON, quoted or not, and GetTypedStringValue takes plain string content. Both try
' date-time-with-offset, date-time, date and time shapes, and GetTypedValue then tries numbers and
' booleans. Through the ByRef converter they also return the matching TryGet function, which has
' the GetValueFunction shape, so later text of the same kind can be parsed with it directly.
Imports Galtario.Data
Imports System.Globalization

Namespace Global.Galtario.Helpers

Friend NotInheritable Class JsonValueParser

    ''' <summary>
    ''' F digits are optional when parsing, so these two formats accept 10:00:00, 10:00:00.5 and
    ''' 10:00:00.1234567 alike.
    ''' </summary>
    Private Shared ReadOnly TimeStringParseFormats As String() = New String() {"hh':'mm':'ss", "hh':'mm':'ss'.'FFFFFFF"}
    ''' <summary>
    ''' Date and time are separated by T or a space, with an optional fraction and an optional
    ''' literal Z.
    ''' </summary>
    Private Shared ReadOnly StringDateTimeFormats As String() = New String() {"yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", "yyyy-MM-dd'T'HH:mm:ss'Z'", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF'Z'", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}
    Private Shared ReadOnly StringDateTimeOffsetFormats As String() = New String() {"yyyy-MM-dd'T'HH:mm:sszzz", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz", "yyyy-MM-dd HH:mm:ss zzz", "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", "yyyy-MM-dd HH:mm:sszzz", "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz"}
    ''' <summary>
    ''' 1970-01-01 with unspecified Kind, the base for Unix timestamps.
    ''' </summary>
    Private Shared ReadOnly EpochZero As DateTime = New DateTime(1970, 1, 1)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null or empty text gives Nothing and leaves converter as it was. A quoted token loses its
    ''' first and last characters, and is tested for date and time shapes only when '-' or ':'
    ''' appears after its first character. Unquoted text that fits no type, such as null or 1e5, is
    ''' returned as is, with converter unchanged.
    ''' </summary>
    Friend Shared Function GetTypedValue(s As String, ByRef converter As GetValueFunction) As Object
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        End If
        Dim value As Object = Nothing
        If s(0) = """"c Then
            ' A lone quote has no content, and Substring below would get a negative length.
            If s.Length = 1 Then
                Return Nothing
            End If
            s = s.Substring(1, s.Length - 2)
            Dim num As Integer = s.IndexOf("-"c)
            Dim num2 As Integer = s.IndexOf(":"c)
            ' The offset form is tried before the plain date-time. If neither parses, date and
            ' time alone are not tried, and text like a-b:c ends up as a string.
            If num > 0 AndAlso num2 > 0 Then
                If JsonValueParser.TryGetDateTimeOffset(s, value) Then
                    converter = AddressOf JsonValueParser.TryGetQuotedDateTimeOffset
                    Return value
                End If
                If JsonValueParser.TryGetDateTime(s, value) Then
                    converter = AddressOf JsonValueParser.TryGetQuotedDateTime
                    Return value
                End If
            ElseIf num > 0 AndAlso JsonValueParser.TryGetDate(s, value) Then
                converter = AddressOf JsonValueParser.TryGetQuotedDate
                Return value
            ElseIf num2 > 0 AndAlso JsonValueParser.TryGetTime(s, value) Then
                converter = AddressOf JsonValueParser.TryGetQuotedTime
                Return value
            End If
            ' Quoted converters receive the token with its quotes still on.
            value = JsonHelper.UnquoteValue(s)
            converter = AddressOf JsonValueParser.TryGetQuotedString
            Return value
        End If
        ' Integer is tried before Long and ULong, so the smallest fitting type wins: 3000000000
        ' becomes Long, and 18446744073709551615 becomes ULong.
        If s.IndexOf("."c) < 0 Then
            If JsonValueParser.TryGetInteger(s, value) Then
                converter = AddressOf JsonValueParser.TryGetInteger
                Return value
            End If
            If JsonValueParser.TryGetBoolean(s, value) Then
                converter = AddressOf JsonValueParser.TryGetBoolean
                Return value
            End If
            If JsonValueParser.TryGetLong(s, value) Then
                converter = AddressOf JsonValueParser.TryGetLong
                Return value
            End If
            If JsonValueParser.TryGetULong(s, value) Then
                converter = AddressOf JsonValueParser.TryGetULong
                Return value
            End If
        ElseIf JsonValueParser.TryGetDouble(s, value) Then
            converter = AddressOf JsonValueParser.TryGetDouble
            Return value
        End If
        Return s
    End Function

    ''' <summary>
    ''' Same detection as GetTypedValue for text already unquoted, with the unquoted converters.
    ''' Anything else stays a String, with TryGetString as converter.
    ''' </summary>
    Friend Shared Function GetTypedStringValue(s As String, ByRef converter As GetValueFunction) As Object
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        End If
        Dim value As Object = Nothing
        Dim num As Integer = s.IndexOf("-"c)
        Dim num2 As Integer = s.IndexOf(":"c)
        If num > 0 AndAlso num2 > 0 Then
            If JsonValueParser.TryGetDateTimeOffset(s, value) Then
                converter = AddressOf JsonValueParser.TryGetDateTimeOffset
                Return value
            End If
            If JsonValueParser.TryGetDateTime(s, value) Then
                converter = AddressOf JsonValueParser.TryGetDateTime
                Return value
            End If
        ElseIf num > 0 AndAlso JsonValueParser.TryGetDate(s, value) Then
            converter = AddressOf JsonValueParser.TryGetDate
            Return value
        ElseIf num2 > 0 AndAlso JsonValueParser.TryGetTime(s, value) Then
            converter = AddressOf JsonValueParser.TryGetTime
            Return value
        End If
        converter = AddressOf JsonValueParser.TryGetString
        Return s
    End Function

    ''' <summary>
    ''' s must hold at least the two quote characters; this always succeeds.
    ''' </summary>
    Friend Shared Function TryGetQuotedString(s As String, ByRef value As Object) As Boolean
        value = JsonHelper.UnquoteValue(s.Substring(1, s.Length - 2))
        Return True
    End Function

    Friend Shared Function TryGetString(s As String, ByRef value As Object) As Boolean
        value = s
        Return True
    End Function

    Friend Shared Function TryGetBoolean(s As String, ByRef value As Object) As Boolean
        Select Case s
            Case "true"
                value = True
                Return True
            Case "false"
                value = False
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Every TryGet function here sets value and returns True on success, and returns False with
    ''' value untouched on failure.
    ''' </summary>
    Friend Delegate Function GetValueFunction(ByVal json As String, ByRef value As Object) As Boolean

    ''' <summary>
    ''' Under 16 characters (17 with a leading minus), the text is tried as Double, which holds
    ''' about 15 to 17 significant digits. Longer text, or text Double rejects, goes to Decimal,
    ''' e.g. 0.12345678901234567 (19 characters) comes back as Decimal. Only the Double attempt
    ''' allows thousands separators.
    ''' </summary>
    Friend Shared Function TryGetDouble(s As String, ByRef value As Object) As Boolean
        If s.Length < 16 OrElse (s(0) = "-"c AndAlso s.Length < 17) Then
            Dim result As Double
            If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, result) Then
                value = result
                Return True
            End If
        End If
        Dim result2 As Decimal
        If Decimal.TryParse(s, NumberStyles.[Float], CultureInfo.InvariantCulture, result2) Then
            value = result2
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only a leading sign is allowed: no spaces, point, exponent or separators. TryGetLong and
    ''' TryGetULong keep the same rule.
    ''' </summary>
    Friend Shared Function TryGetInteger(s As String, ByRef value As Object) As Boolean
        Dim result As Integer
        If Integer.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    Friend Shared Function TryGetLong(s As String, ByRef value As Object) As Boolean
        Dim result As Long
        Dim b As Boolean = Long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, result)
        If b Then
            value = result
            Return True
        End If
        Return False
    End Function

    Friend Shared Function TryGetULong(s As String, ByRef value As Object) As Boolean
        Dim result As ULong
        If ULong.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each quoted minimum is the unquoted one plus two quotes: 8 for hh:mm:ss, 10 for a date, 19
    ''' for a date-time, 22 for an offset value.
    ''' </summary>
    Friend Shared Function TryGetQuotedTime(s As String, ByRef value As Object) As Boolean
        If s.Length < 10 Then
            Return False
        End If
        Return JsonValueParser.TryGetTime(s.Substring(1, s.Length - 2), value)
    End Function

    Friend Shared Function TryGetQuotedDate(s As String, ByRef value As Object) As Boolean
        If s.Length < 12 Then
            Return False
        End If
        Return JsonValueParser.TryGetDate(s.Substring(1, s.Length - 2), value)
    End Function

    Friend Shared Function TryGetQuotedDateTime(s As String, ByRef value As Object) As Boolean
        If s.Length < 21 Then
            Return False
        End If
        Return JsonValueParser.TryGetDateTime(s.Substring(1, s.Length - 2), value)
    End Function

    Friend Shared Function TryGetQuotedDateTimeOffset(s As String, ByRef value As Object) As Boolean
        If s.Length < 24 Then
            Return False
        End If
        Return JsonValueParser.TryGetDateTimeOffset(s.Substring(1, s.Length - 2), value)
    End Function

    ''' <summary>
    ''' hh spans 0 to 23 and no day part is allowed, so 25:00:00 and 1.02:00:00 fail.
    ''' </summary>
    Friend Shared Function TryGetTime(s As String, ByRef value As Object) As Boolean
        Dim result As TimeSpan
        If TimeSpan.TryParseExact(s, JsonValueParser.TimeStringParseFormats, CultureInfo.InvariantCulture, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts only the exact 10-character yyyy-MM-dd form, giving midnight; this is what
    ''' JsonValueFormatter writes for a midnight DateTime.
    ''' </summary>
    Friend Shared Function TryGetDate(s As String, ByRef value As Object) As Boolean
        Dim result As DateTime
        If s.Length = 10 AndAlso Date.TryParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Needs at least 19 characters, the length of yyyy-MM-ddTHH:mm:ss.
    ''' </summary>
    Friend Shared Function TryGetDateTime(s As String, ByRef value As Object) As Boolean
        Dim result As DateTime
        If s.Length > 18 AndAlso Date.TryParseExact(s, JsonValueParser.StringDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    Friend Shared Function TryGetDateTimeOffset(s As String, ByRef value As Object) As Boolean
        Dim result As DateTimeOffset
        If s.Length > 21 AndAlso DateTimeOffset.TryParseExact(s, JsonValueParser.StringDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            value = result
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads whole seconds since 1970-01-01 from a Long, an Integer or an integer String, e.g.
    ''' 86400 gives 1970-01-02 00:00, and negative values give earlier dates. Any other value, or a
    ''' String that doesn't parse, is returned unchanged.
    ''' </summary>
    Friend Shared Function GetDateFromUnixTimestamp(value As Object) As Object
        If TypeOf value Is Long Then
            Return EpochZero.AddSeconds(CLng(value))
        End If
        If TypeOf value Is Integer Then
            Return EpochZero.AddSeconds(CInt(value))
        End If
        If TypeOf value Is String Then
            Dim result As Long
            ' NumberStyles.Integer allows surrounding spaces and a leading sign.
            If Long.TryParse(CStr(value), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
                Return EpochZero.AddSeconds(result)
            End If
        End If
        Return value
    End Function

End Class

End Namespace
