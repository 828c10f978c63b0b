' Formats values as plain, culture-invariant text with no quoting. Strings pass through, and dates
' and times use fixed patterns held in protected fields. Each date or time method picks one of
' three patterns from tick remainders: whole seconds, three fractional digits, or all seven.
' Subclasses change the output by reassigning these fields in their constructors and by overriding
' individual methods. FormatDate and the Date overload of FormatDateTimeOffset reach overrides
' through virtual dispatch.
Imports System.Globalization
Imports System.Xml

Namespace DbCore
  Friend Class RawFormatter
    Inherits ValueFormatter

    Private Shared _Instance As RawFormatter
    Friend Shared ReadOnly Property Instance As RawFormatter
      Get
        If _Instance Is Nothing Then
          _Instance = New RawFormatter
        End If
        Return _Instance
      End Get
    End Property

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' These are instance fields, so a subclass constructor can replace them before any formatting
    ''' happens. The separators are quoted literals, which keeps them fixed under any culture.
    ''' </summary>
    Protected DateFormat As String = "yyyy'-'MM'-'dd"
    ''' <summary>
    ''' When applied to a TimeSpan, hh is the hours component and days aren't printed, so 25 hours
    ''' formats as 01:00:00.
    ''' </summary>
    Protected TimeFormat0 As String = "hh':'mm':'ss"
    Protected TimeFormat3 As String = "hh':'mm':'ss'.'fff"
    Protected TimeFormat7 As String = "hh':'mm':'ss'.'fffffff"

    Protected DateTimeFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss"
    Protected DateTimeFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff"
    Protected DateTimeFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff"
    Protected DateTimeZFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z'"
    Protected DateTimeZFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'"
    Protected DateTimeZFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z'"

    Protected DateTimeOffsetFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'sszzz"
    Protected DateTimeOffsetFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz"
    Protected DateTimeOffsetFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz"

    Friend Overrides Function FormatSimpleString(value As String) As Object
      Return If(value Is Nothing, NullValue, value)
    End Function

    Friend Overrides Function FormatEncodedString(value As String) As Object
      Return If(value Is Nothing, NullValue, value)
    End Function

    Friend Overrides Function FormatGuid(value As Guid) As Object
      Return value.ToString
    End Function

    ''' <summary>
    ''' Writes the date-only form when the time part is exactly midnight. Otherwise it calls the
    ''' overridable FormatDateTime, so subclass variants such as the Z form apply.
    ''' </summary>
    Friend Overrides Function FormatDate(value As Date) As Object
      If Date.Equals(value.Date, value) Then
        Return value.ToString(DateFormat, CultureInfo.InvariantCulture)
      Else
        Return FormatDateTime(value)
      End If
    End Function

    Friend Overrides Function FormatDateTime(value As Date) As Object
      ' A nonzero remainder per second means a fractional part exists. If the remainder per
      ' millisecond is also nonzero, seven digits are needed. At 12:00:00.5 the per-second
      ' remainder is 5,000,000 and the per-millisecond remainder is 0, so the output is
      ' 12:00:00.500.
      Dim hasMilliSeconds = value.Ticks Mod TimeSpan.TicksPerSecond > 0
      If hasMilliSeconds AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
        Return value.ToString(DateTimeFormat7, CultureInfo.InvariantCulture)
      ElseIf hasMilliSeconds Then
        Return value.ToString(DateTimeFormat3, CultureInfo.InvariantCulture)
      End If
      Return value.ToString(DateTimeFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The Date's Kind is ignored and the value isn't converted; its clock time is printed with a
    ''' literal Z.
    ''' </summary>
    Friend Overrides Function FormatDateTimeOffset(value As Date) As Object
      Dim hasMilliSeconds = value.Ticks Mod TimeSpan.TicksPerSecond > 0
      If hasMilliSeconds AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
        Return value.ToString(DateTimeZFormat7, CultureInfo.InvariantCulture)
      ElseIf hasMilliSeconds Then
        Return value.ToString(DateTimeZFormat3, CultureInfo.InvariantCulture)
      End If
      Return value.ToString(DateTimeZFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' DateTimeOffset.Ticks counts the local clock time, and zzz then appends the offset, as in
    ''' +02:00.
    ''' </summary>
    Friend Overrides Function FormatDateTimeOffset(value As DateTimeOffset) As Object
      Dim hasMilliSeconds = value.Ticks Mod TimeSpan.TicksPerSecond > 0
      If hasMilliSeconds AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
        Return value.ToString(DateTimeOffsetFormat7, CultureInfo.InvariantCulture)
      ElseIf hasMilliSeconds Then
        Return value.ToString(DateTimeOffsetFormat3, CultureInfo.InvariantCulture)
      End If
      Return value.ToString(DateTimeOffsetFormat0, CultureInfo.InvariantCulture)
    End Function

    Friend Overrides Function FormatTime(value As TimeSpan) As Object
      ' For a negative TimeSpan both remainders are zero or negative, so the whole-second pattern
      ' is chosen.
      Dim hasMilliSeconds = value.Ticks Mod TimeSpan.TicksPerSecond > 0
      If hasMilliSeconds AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
        Return value.ToString(TimeFormat7, CultureInfo.InvariantCulture)
      ElseIf hasMilliSeconds Then
        Return value.ToString(TimeFormat3, CultureInfo.InvariantCulture)
      End If
      Return value.ToString(TimeFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' ISO 8601 duration text, such as PT1H30M for 90 minutes.
    ''' </summary>
    Friend Overrides Function FormatDuration(value As TimeSpan) As Object
      Return XmlConvert.ToString(value)
    End Function

  End Class
End Namespace
