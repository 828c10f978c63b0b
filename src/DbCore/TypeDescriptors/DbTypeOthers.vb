' Describes Db2 column types, mostly as plain base types with small client-side or ODBC
' adjustments. The datetime descriptor narrows to a shared three-digit variant for small scales.
' The BLOB descriptor adds string-based ODBC casts only when the inherited binary client type is
' String.
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DbTypes
Imports System

Namespace DbCore.TypeDescriptors
Friend Class DbTypeBooleanDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Byte)
    ClientType = DbTypeEx.Boolean
  End Sub

End Class

Friend Class DbTypeDecimalDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)
  End Sub

End Class


Friend Class DbTypeDecfloatDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)
  End Sub

End Class

Friend Class DbTypeDateTimeDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    OdbcType = DbTypeEx.String
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Scale 0 to 3 (or below zero) gives DateTime3Db2 with default ODBC handling; Nothing or 4 and
    ' above keeps the string ODBC mapping.
    If scale Is Nothing OrElse scale >= 4 Then Return Me

    Return DbTypeDescriptors.Instance.DateTime3Db2
  End Function
End Class

Friend Class DbTypeDateTime3Db2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
  End Sub

End Class

Friend Class DbTypeBlobDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = ClientBinaryType
    ' The ODBC VARCHAR/HEXTORAW round trip applies only when ClientBinaryType is String; otherwise
    ' construction stops with just the client type set.
    If ClientType <> DbTypeEx.String Then Exit Sub

    OdbcType = DbTypeEx.String
    OdbcSelectCastFormat = "VARCHAR({0})"
    OdbcUpdateCastFormat = "HEXTORAW({0})"
  End Sub

End Class

Friend Class DbTypeClobDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
  End Sub

End Class

Friend Class DbTypeDbclobDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
  End Sub

End Class

Friend Class DbTypeXmlDb2
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
  End Sub
End Class
End Namespace
