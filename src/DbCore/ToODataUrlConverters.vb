' Emits OData URL literals; it replaces the formatter its base constructor assigned.
Namespace DbCore
  Friend Class ToODataUrlConverters
    Inherits ToRawUrlConverters

    Friend Sub New()
      Formatter = ODataUrlFormatter.Instance
      Null = "null"
    End Sub

  End Class
End Namespace
