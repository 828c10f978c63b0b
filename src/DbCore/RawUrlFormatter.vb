' Raw formatting for URL use: encoded strings are percent-escaped, while simple strings and all
' other values come out exactly as RawFormatter writes them.
Namespace DbCore
  Friend Class RawUrlFormatter
    Inherits RawFormatter

    Public Sub New()
    End Sub

    Private Shared _Instance As RawUrlFormatter
    Friend Shared Shadows ReadOnly Property Instance As RawUrlFormatter
      Get
        If _Instance Is Nothing Then
          _Instance = New RawUrlFormatter
        End If
        Return _Instance
      End Get
    End Property

    Friend Overrides Function FormatEncodedString(value As String) As Object
      ' A space becomes %20, so "a b" is written as a%20b.
      Return If(value Is Nothing, NullValue, Uri.EscapeDataString(value))
    End Function

  End Class
End Namespace
