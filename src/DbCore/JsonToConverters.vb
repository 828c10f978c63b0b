' Turns strings read from JSON back into typed values, reusing the XmlConvert-based parsing
' inherited from StringToConverters. It overrides DateTime conversion and adds shape-based type
' inference for untyped values. Text that doesn't parse is returned unchanged rather than raising
' an error.
Imports System.Globalization

Namespace DbCore
  Friend Class JsonToConverters
    Inherits StringToConverters

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Nothing maps to Null. A non-string value, or a string that TryParseJsonDate rejects, passes
    ''' through as it is.
    ''' </summary>
    Friend Overrides Function ToDateTime(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        Dim d As DateTime
        Dim s = TryCast(value, String)
        If s IsNot Nothing AndAlso ValueParser.TryParseJsonDate(s, d) Then
          Return d
        Else
          Return value
        End If
      End If
    End Function

    ''' <summary>
    ''' Infers a type from the shape of the text. A dot after the first character tries Double and
    ''' then a date, a hyphen after the first character tries a date, anything else tries Int32, and
    ''' Boolean is the last attempt. So "12.5" gives 12.5, "-7" gives Int32 -7, and "true" gives
    ''' True.
    ''' </summary>
    Friend Overrides Function ToObject(value As Object) As Object
      If value Is Nothing Then
        Return Null
      ElseIf TypeOf value IsNot String Then
        Return value
      End If

      Dim s = DirectCast(value, String)
      Dim d As Date
      ' The test is > 0, so ".5" skips this branch. It then fails the Int32 and Boolean parses and
      ' comes back as the original string.
      If s.IndexOf("."c) > 0 Then
        Dim v As Double
        ' These styles allow neither an exponent nor thousands separators, so "1.5E3" fails here
        ' and ends up returned as a string.
        If Double.TryParse(s, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, v) Then
          Return v
        End If
        ' This second attempt lets date-time text containing fractional seconds reach the date
        ' parser after the Double parse has failed.
        If s.IndexOf("-"c) > 0 AndAlso ValueParser.TryParseJsonDate(s, d) Then
          Return d
        End If
      ElseIf s.IndexOf("-"c) > 0 Then
        If ValueParser.TryParseJsonDate(s, d) Then
          Return d
        End If
      Else
        Dim i As Integer
        ' A number outside the Int32 range, such as "3000000000", fails here and is returned as a
        ' string.
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
          Return i
        End If
      End If
      Dim b As Boolean
      If Boolean.TryParse(s, b) Then
        Return b
      End If
      Return value
    End Function

  End Class
End Namespace
