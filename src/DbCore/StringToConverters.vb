' Base for converters that turn text from a string-based format into typed .NET values. Integer
' types, Decimal and Boolean go through XmlConvert, which throws on bad or out-of-range text.
' Single, Double, Guid and the date and time members instead return the input unchanged when
' parsing fails. Nothing maps to the inherited Null in every member. ToDate delegates to
' ToDateTime, so a subclass override of ToDateTime covers dates as well.
Imports System.Globalization
Imports System.Xml

Namespace DbCore
  Friend MustInherit Class StringToConverters
    Inherits ValueConverters

    Protected Sub New()
    End Sub

    Friend Overrides Function ToBoolean(value As Object) As Object
      If value Is Nothing Then
        Return Null
      ElseIf TypeOf value Is Boolean Then
        Return value
      Else
        ' XmlConvert accepts "true", "false", "1" and "0"; any other text throws FormatException.
        Return XmlConvert.ToBoolean(CStr(value))
      End If
    End Function

    Friend Overrides Function ToByte(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        ' CStr turns a non-string input into text first, so Integer 5 is parsed as "5".
        ' Out-of-range text throws instead of falling back.
        Return XmlConvert.ToByte(CStr(value))
      End If
    End Function

    Friend Overrides Function ToSByte(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToSByte(CStr(value))
      End If
    End Function

    Friend Overrides Function ToInt16(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToInt16(CStr(value))
      End If
    End Function

    Friend Overrides Function ToInt32(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToInt32(CStr(value))
      End If
    End Function

    Friend Overrides Function ToInt64(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToInt64(CStr(value))
      End If
    End Function

    Friend Overrides Function ToUInt16(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToUInt16(CStr(value))
      End If
    End Function

    Friend Overrides Function ToUInt32(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToUInt32(CStr(value))
      End If
    End Function

    Friend Overrides Function ToUInt64(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Return XmlConvert.ToUInt64(CStr(value))
      End If
    End Function

    Friend Overrides Function ToDouble(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim d As Double
        ' The Float style allows a sign, a decimal point and an exponent, so "1.5E3" gives 1500.
        ' On failure the input is returned untouched.
        If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
          Return d
        Else
          Return value
        End If
      End If
    End Function

    Friend Overrides Function ToDecimal(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        ' XmlConvert's decimal parsing takes no exponent, so "1E3" throws here.
        Return XmlConvert.ToDecimal(CStr(value))
      End If
    End Function

    Friend Overrides Function ToSingle(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim d As Single
        If Single.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
          Return d
        Else
          Return value
        End If
      End If
    End Function

    Friend Overrides Function ToGuid(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Try
          ' Returns the Guid's default hyphenated text, not a Guid value.
          Return XmlConvert.ToGuid(CStr(value)).ToString
        Catch ex As FormatException
          Return value
        End Try
      End If
    End Function

    Friend Overrides Function ToDate(value As Object) As Object
      Return ToDateTime(value)
    End Function

    Friend Overrides Function ToDateTimeOffset(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim dto As DateTimeOffset
        Dim s = TryCast(value, String)
        ' A non-string input, or text ValueParser rejects, is returned as it is.
        If s IsNot Nothing AndAlso ValueParser.TryParse(s, Nothing, dto) Then
          Return dto
        Else
          Return value
        End If
      End If
    End Function

    Friend Overrides Function ToTimeOfDay(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim ts As TimeSpan
        Dim s = TryCast(value, String)
        If s IsNot Nothing AndAlso ValueParser.TryParse(s, Nothing, ts) Then
          Return ts
        Else
          Return value
        End If
      End If
    End Function

    ''' <summary>
    ''' Text starting with P is read as an ISO 8601 duration, so "PT1H30M" becomes 1:30:00. Other
    ''' text is tried with ValueParser. Empty or non-string input is returned unchanged.
    ''' </summary>
    Friend Overrides Function ToDuration(value As Object) As Object
      Dim ts As TimeSpan
      If value Is Nothing Then
        Return Null
      Else
        Dim s = TryCast(value, String)
        If Not String.IsNullOrEmpty(s) Then
          If s(0) = "P"c Then
            ' This step isn't wrapped in Try, so malformed text such as "PX" throws
            ' FormatException.
            ts = XmlConvert.ToTimeSpan(s)
            Return ts
          ElseIf ValueParser.TryParse(s, Nothing, ts) Then
            Return ts
          End If
        End If
        Return value
      End If
    End Function

  End Class
End Namespace
