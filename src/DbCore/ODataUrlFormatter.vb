' Formats values as OData URL literals. Strings go inside single quotes with embedded quotes
' doubled and then percent-encoded, and durations are single-quoted. Spatial and binary values get
' a type keyword prefix, and DateTime values use the Z-suffixed UTC patterns. The other date and
' time patterns come from RawFormatter unchanged, so they carry no quotes.
Imports System.Xml

Namespace DbCore
  Friend Class ODataUrlFormatter
    Inherits RawFormatter

    Private Shared _Instance As ODataUrlFormatter
    Friend Shared Shadows ReadOnly Property Instance As ODataUrlFormatter
      Get
        If _Instance Is Nothing Then
          _Instance = New ODataUrlFormatter
        End If
        Return _Instance
      End Get
    End Property

    Friend Sub New()
      NullValue = "null"
      DurationStringFormat = "'{0}'"
    End Sub

    Friend Overrides Function FormatEncodedString(value As String) As Object
      ' Quotes are doubled before percent-encoding, so the encoding works on the doubled text:
      ' O'Brien first becomes O''Brien.
      Return If(value Is Nothing, NullValue, "'" & Uri.EscapeDataString(value.Replace("'", "''")) & "'")
    End Function

    ''' <summary>
    ''' The Date's ticks are printed as they are with a Z suffix; no time-zone conversion happens
    ''' here.
    ''' </summary>
    Friend Overrides Function FormatDateTime(value As Date) As Object
      Return FormatDateTimeOffset(value)
    End Function

    Friend Overrides Function FormatDuration(value As TimeSpan) As Object
      Return "'" & XmlConvert.ToString(value) & "'"
    End Function

    ''' <summary>
    ''' The value's ToString text gets the same quote doubling and escaping as strings, inside
    ''' geometry'...'.
    ''' </summary>
    Friend Overrides Function FormatGeometry(value As Object) As Object
      Return If(value Is Nothing, NullValue, "geometry'" & Uri.EscapeDataString(value.ToString.Replace("'", "''")) & "'")
    End Function

    Friend Overrides Function FormatGeography(value As Object) As Object
      Return If(value Is Nothing, NullValue, "geography'" & Uri.EscapeDataString(value.ToString.Replace("'", "''")) & "'")
    End Function

    ''' <summary>
    ''' The binary text goes inside binary'...' without percent-encoding or quote doubling.
    ''' </summary>
    Friend Overrides Function FormatBinary(value As Object) As Object
      Return If(value Is Nothing, NullValue, "binary'" & value.ToString & "'")
    End Function

  End Class
End Namespace
