' Emits values as JSON text through the shared JsonFormatter, with null written as null.
Namespace DbCore
  Friend Class ToJsonConverters
    Inherits ToStringConverters

    Friend Sub New()
      Null = "null"
      Formatter = JsonFormatter.Instance
    End Sub

  End Class
End Namespace
