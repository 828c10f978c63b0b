' Emits plain, unquoted text by routing each conversion to the shared RawFormatter.
Namespace DbCore
  Friend Class ToRawConverters
    Inherits ToStringConverters

    Friend Sub New()
      Formatter = RawFormatter.Instance
    End Sub

  End Class
End Namespace
