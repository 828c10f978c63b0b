' Text-to-value converters for XML, differing from the base only in DateTime reading.
Imports System.Xml

Namespace DbCore
  Friend Class XmlToConverters
    Inherits StringToConverters

    Public Sub New()
    End Sub

    Friend Overrides Function ToDateTime(value As Object) As Object
      If value Is Nothing Then
        Return Null
      Else
        ' XmlConvert parses the text and converts it to local time. Malformed text throws
        ' FormatException instead of being returned unchanged.
        Return XmlConvert.ToDateTime(CStr(value), XmlDateTimeSerializationMode.Local)
      End If
    End Function

  End Class
End Namespace
