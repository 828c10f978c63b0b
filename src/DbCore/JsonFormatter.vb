' Formats values as JSON literal text. Strings are quoted and escaped, non-finite floats become
' null, and dates and times carry their own double quotes because the constructor embeds quote
' literals in the pattern fields inherited from RawFormatter. The base class's tick-based choice
' of 0, 3 or 7 fractional digits is reused unchanged; only the patterns and the members whose JSON
' form differs are replaced. A single shared instance is created on first use through Instance.
Imports System.Globalization
Imports System.Text
Imports System.Xml

Namespace DbCore
  Friend Class JsonFormatter
    Inherits RawFormatter

    Private Shared _Instance As JsonFormatter
    ''' <summary>
    ''' Shadows is needed because shared members can't be overridden, so code holding a
    ''' RawFormatter-typed reference and calling Instance still gets the base instance.
    ''' </summary>
    Friend Shared Shadows ReadOnly Property Instance As JsonFormatter
      Get
        If _Instance Is Nothing Then
          _Instance = New JsonFormatter
        End If
        Return _Instance
      End Get
    End Property

    ''' <summary>
    ''' Backslash, double quote and every control character below U+0020 are escaped.
    ''' </summary>
    Private Shared ReadOnly QuotedChars() As Char = Enumerable.Range(0, 32).Select(Function(i) ChrW(i)).Concat({"\"c, """"c}).ToArray
    ''' <summary>
    ''' Returns the bare literal null for Nothing and otherwise a double-quoted string. A value with
    ''' no escapable character is only wrapped in quotes. For example, a"b becomes a\"b and then
    ''' "a\"b".
    ''' </summary>
    Friend Shared Function JsonEncode(value As String) As String
      If value Is Nothing Then
        Return "null"
      End If
      Dim index = value.LastIndexOfAny(QuotedChars)
      If index < 0 Then
        Return """" & value & """"
      End If
      Dim builder As New StringBuilder(value)
      ' Escapes run right to left. The index always comes from the unmodified value, and every
      ' edit happens at or after that index, so builder positions before it still match the
      ' original string.
      Do While index >= 0
        Select Case builder.Chars(index)
          Case ControlChars.Cr
            builder.Chars(index) = "r"c
          Case ControlChars.Lf
            builder.Chars(index) = "n"c
          Case ControlChars.Tab
            builder.Chars(index) = "t"c
          Case ControlChars.FormFeed
            builder.Chars(index) = "f"c
          ' Backslash and quote keep their character and only receive the prefix backslash added
          ' below.
          Case "\"c, """"c
          Case Else
            Dim code = AscW(builder.Chars(index))
            builder.Remove(index, 1)
            builder.Insert(index, "u" & code.ToString("x4", CultureInfo.InvariantCulture))
        End Select
        ' Every branch, including the letter replacements above, gets its escaping backslash here;
        ' carriage return becomes r and then \r.
        builder.Insert(index, "\"c)
        ' Stopping at zero avoids a search that starts at -1, which lies outside the string's
        ' range.
        If index = 0 Then
          Exit Do
        End If
        index = value.LastIndexOfAny(QuotedChars, index - 1)
      Loop
      builder.Insert(0, """"c)
      builder.Append(""""c)
      Return builder.ToString
    End Function

    ''' <summary>
    ''' Each pattern is the base pattern with a '"' literal at both ends, so every formatted date or
    ''' time already comes out inside JSON quotes.
    ''' </summary>
    Friend Sub New()
      NullValue = "null"
      DateFormat = "'""'yyyy'-'MM'-'dd'""'"
      TimeFormat0 = "'""'hh':'mm':'ss'""'"
      TimeFormat3 = "'""'hh':'mm':'ss'.'fff'""'"
      TimeFormat7 = "'""'hh':'mm':'ss'.'fffffff'""'"
      DateTimeFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'"
      DateTimeFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'"
      DateTimeFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'"
      ' The UTC variants place a literal Z just before the closing quote.
      DateTimeZFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z''""'"
      DateTimeZFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z''""'"
      DateTimeZFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z''""'"
      ' zzz writes the signed hour and minute offset, such as +02:00, before the closing quote.
      DateTimeOffsetFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'"
      DateTimeOffsetFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'"
      DateTimeOffsetFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'"
      DateTimeStringFormat = """{0}"""
      DurationStringFormat = """{0}"""
    End Sub

    ''' <summary>
    ''' Quotes the text without escaping it. The result is valid JSON only if the value has no
    ''' quote, backslash or control character; FormatEncodedString is the escaping path.
    ''' </summary>
    Friend Overrides Function FormatSimpleString(value As String) As Object
      Return If(value Is Nothing, NullValue, """" & value & """")
    End Function

    Friend Overrides Function FormatEncodedString(value As String) As Object
      Return JsonEncode(value)
    End Function

    ''' <summary>
    ''' Uses invariant-culture text. NaN and both infinities have no JSON number form, so they
    ''' become null, and "-Infinity" is caught by EndsWith. Integral results get ".0" so they read
    ''' back as floats: 5 becomes 5.0, while 1E+20 already has an E and is left as it is.
    ''' </summary>
    Friend Overrides Function FormatFloat(value As Object) As Object
      If value Is Nothing Then
        Return NullValue
      End If
      Dim s = Convert.ToString(value, CultureInfo.InvariantCulture)
      If s = "NaN" OrElse s.EndsWith("Infinity") Then
        Return NullValue
      End If
      If s.IndexOfAny({"."c, "E"c}) < 0 Then
        Return s & ".0"
      End If
      Return s
    End Function

    ''' <summary>
    ''' A Guid is written in its default hyphenated form inside quotes.
    ''' </summary>
    Friend Overrides Function FormatGuid(value As Guid) As Object
      Return """" & value.ToString & """"
    End Function

    ''' <summary>
    ''' Writes an ISO 8601 duration in quotes; 90 minutes becomes "PT1H30M".
    ''' </summary>
    Friend Overrides Function FormatDuration(value As TimeSpan) As Object
      Return """" & XmlConvert.ToString(value) & """"
    End Function

    ''' <summary>
    ''' The value's own ToString text is quoted as it stands, without escaping.
    ''' </summary>
    Friend Overrides Function FormatBinary(value As Object) As Object
      Return If(value Is Nothing, NullValue, """" & value.ToString & """")
    End Function

  End Class
End Namespace
