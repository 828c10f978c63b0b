' Holds NuoDB descriptors whose values are handled apart from their declared type: time is fetched
' as text through a cast, and binary is skipped on select.
Imports Galtario.Data.DbCore

Namespace DbCore.TypeDescriptors
Friend Class DbTypeTimeNuoDB 'time with timestamp returns as string
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ClientType = DbTypeEx.Time
    SelectCastFormat = "CAST({0} AS STRING)"
  End Sub

End Class

Friend Class DbTypeBinaryNuoDB
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    SkipSelect = True
  End Sub
End Class
End Namespace
