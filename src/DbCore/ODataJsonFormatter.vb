Namespace DbCore
  ''' <summary>
  ''' JSON output where plain DateTime values are written in the Z form, like DateTimeOffset.
  ''' </summary>
  Friend Class ODataJsonFormatter
    Inherits JsonFormatter

    Private Shared _Instance As ODataJsonFormatter
    Friend Shared Shadows ReadOnly Property Instance As ODataJsonFormatter
      Get
        If _Instance Is Nothing Then
          _Instance = New ODataJsonFormatter
        End If
        Return _Instance
      End Get
    End Property

    Public Sub New()
    End Sub

    Friend Overrides Function FormatDateTime(value As Date) As Object
      Return FormatDateTimeOffset(value)
    End Function

  End Class
End Namespace
