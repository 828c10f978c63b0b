' Defines provider-neutral type descriptors. Each passes a base DbTypeEx to the DbTypeDescriptor
' constructor and then adjusts inherited settings such as the client type, orderability or select
' skipping.
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DbTypes

Namespace DbCore.TypeDescriptors
Friend Class DbTypeUnsupported
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Object)
    SkipSelect = True
  End Sub

End Class

Friend Class DbTypeDecimalInt64
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)
    ClientType = DbTypeEx.Int64
  End Sub

End Class

Friend Class DbTypeBinary
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = ClientBinaryType
  End Sub

End Class

Friend Class DbTypeBinary16
  Inherits DbTypeDescriptor

  Public Sub New()
    ' Shares DbTypeBinary's base type; only the client type differs, taken from the inherited
    ' ClientBinary16Type.
    MyBase.New(DbTypeEx.Binary)
    ClientType = ClientBinary16Type
  End Sub

End Class

Friend Class DbTypeJson
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    Orderable = False
  End Sub

End Class

Friend Class DbTypeXml
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Xml)
    ClientType = DbTypeEx.String
    NetDbType = DbTypeEx.String
    Orderable = False
  End Sub

End Class
End Namespace
