' Like its base, but encoded strings are percent-escaped through RawUrlFormatter.
Namespace DbCore
  Friend Class ToRawUrlConverters
    Inherits ToRawConverters

    Friend Sub New()
      Formatter = RawUrlFormatter.Instance
    End Sub

  End Class
End Namespace
