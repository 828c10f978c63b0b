' Base for converters that render values as text by forwarding each typed conversion to the
' Formatter field. Subclass constructors must assign that field before any call. Numeric
' conversions collapse into ToInteger and ToFloat, which first try to read a numeric string as a
' number so that "42" comes out as a number rather than as a quoted string. ToObject chooses a
' converter from the runtime type of the value.
Imports System.Globalization

Namespace DbCore
  Friend MustInherit Class ToStringConverters
    Inherits ValueConverters

    ''' <summary>
    ''' The base constructor leaves this unset, so the first conversion throws
    ''' NullReferenceException unless a subclass constructor assigns it.
    ''' </summary>
    Protected Formatter As ValueFormatter
    Protected Sub New()
    End Sub

    Friend Overrides Function ToObject(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim valueType = value.GetType
        Dim typeEx = valueType.GetDbTypeEx()
        ' Types with no specific database type are converted as strings.
        If typeEx = DbTypeEx.Object OrElse typeEx = DbTypeEx.Unknown Then
          typeEx = DbTypeEx.String
        End If
        Return GetConverter(typeEx)(value)
      End If
    End Function

    ''' <summary>
    ''' Non-string input goes straight to FormatInteger. A string is parsed with TryParseNumber, and
    ''' text that isn't a number is written as an encoded string, so "abc" comes out quoted under
    ''' JsonFormatter. Text containing a dot reaches FormatInteger as a Double or a Decimal.
    ''' </summary>
    Friend Overridable Function ToInteger(value As Object) As Object
      Dim s = TryCast(value, String)
      If s Is Nothing Then
        Return Formatter.FormatInteger(value)
      Else
        Dim n = TryParseNumber(s)
        If n IsNot Nothing Then
          Return Formatter.FormatInteger(n)
        Else
          Return Formatter.FormatEncodedString(s)
        End If
      End If
    End Function

    ''' <summary>
    ''' Works the same way as ToInteger, so "5" parses to Int32 5 and is written by JsonFormatter as
    ''' 5.0.
    ''' </summary>
    Friend Overridable Function ToFloat(value As Object) As Object
      Dim s = TryCast(value, String)
      If s Is Nothing Then
        Return Formatter.FormatFloat(value)
      Else
        Dim n = TryParseNumber(s)
        If n IsNot Nothing Then
          Return Formatter.FormatFloat(n)
        Else
          Return Formatter.FormatEncodedString(s)
        End If
      End If
    End Function

    ''' <summary>
    ''' Length limits choose the parse type. Dotted text shorter than 16 characters, or 17 with a
    ''' leading minus, tries Double; longer text goes to Decimal to keep digits beyond Double's
    ''' precision. Undotted text shorter than 11 characters, or 12 with a minus, tries Int32 and
    ''' then Long. So "2147483648" fails Int32 and becomes a Long. Anything beyond Long, or any
    ''' non-numeric text, gives Nothing.
    ''' </summary>
    Private Shared Function TryParseNumber(s As String) As Object
      If s Is Nothing Then
        Return Nothing
      End If

      Dim d1 As Decimal
      Dim d2 As Double
      ' The test is > 0, so ".5" skips this branch, fails both integer parses and is returned as
      ' Nothing.
      If s.IndexOf("."c) > 0 Then
        If s.Length < 16 OrElse (s(0) = "-"c AndAlso s.Length < 17) Then
          ' If Double parsing fails, the text still gets a chance as Decimal below.
          If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d2) Then
            Return d2
          End If
        End If
        If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d1) Then
          Return d1
        End If
        Return Nothing
      End If

      Dim r1 As Integer
      Dim r2 As Long
      ' An empty string passes the length test first, so s(0) is never read; both parses then
      ' fail.
      If s.Length < 11 OrElse (s(0) = "-"c AndAlso s.Length < 12) Then
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, r1) Then
          Return r1
        End If
      End If
      If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, r2) Then
        Return r2
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Every string goes through the escaping path, never FormatSimpleString.
    ''' </summary>
    Friend Overrides Function ToStringValue(value As Object) As Object
      Return Formatter.FormatEncodedString(value)
    End Function

    Friend Overrides Function ToBoolean(value As Object) As Object
      Return Formatter.FormatBoolean(value)
    End Function

    Friend Overrides Function ToGuid(value As Object) As Object
      Return Formatter.FormatGuid(value)
    End Function

    Friend Overrides Function ToDate(value As Object) As Object
      Return Formatter.FormatDate(value)
    End Function

    Friend Overrides Function ToDateTime(value As Object) As Object
      Return Formatter.FormatDateTime(value)
    End Function

    Friend Overrides Function ToDateTimeOffset(value As Object) As Object
      Return Formatter.FormatDateTimeOffset(value)
    End Function

    Friend Overrides Function ToTimeOfDay(value As Object) As Object
      Return Formatter.FormatTime(value)
    End Function

    Friend Overrides Function ToDuration(value As Object) As Object
      Return Formatter.FormatDuration(value)
    End Function

    Friend Overrides Function ToGeometry(value As Object) As Object
      Return Formatter.FormatGeometry(value)
    End Function

    Friend Overrides Function ToGeography(value As Object) As Object
      Return Formatter.FormatGeography(value)
    End Function

    ''' <summary>
    ''' Shadows, not Overrides, so a call made through a ValueConverters reference reaches the base
    ''' ToBinary, not this one.
    ''' </summary>
    Friend Shadows Function ToBinary(value As Object) As Object
      Return Formatter.FormatBinary(value)
    End Function

#Region "As ToStringConverters"
    ''' <summary>
    ''' Every integer width goes to ToInteger and every fractional type to ToFloat, so the formatter
    ''' sees only the category, not the exact width.
    ''' </summary>
    Friend Overrides Function ToByte(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToCurrency(value As Object) As Object
      Return ToFloat(value)
    End Function

    Friend Overrides Function ToDecimal(value As Object) As Object
      Return ToFloat(value)
    End Function

    Friend Overrides Function ToDouble(value As Object) As Object
      Return ToFloat(value)
    End Function

    Friend Overrides Function ToInt16(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToInt32(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToInt64(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToSByte(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToSingle(value As Object) As Object
      Return ToFloat(value)
    End Function

    Friend Overrides Function ToUInt16(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToUInt32(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToUInt64(value As Object) As Object
      Return ToInteger(value)
    End Function

    Friend Overrides Function ToVarNumeric(value As Object) As Object
      Return ToFloat(value)
    End Function
#End Region

  End Class
End Namespace
