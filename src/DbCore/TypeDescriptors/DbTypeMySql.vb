' Describes MySQL column types for the shared descriptor model, mostly by overriding the ODBC-side
' type or cast templates where the base type alone is not enough. The time and datetime
' descriptors route through GetSubclass. A precision of exactly 0 swaps in a shared zero-precision
' descriptor from DbTypeDescriptors.Instance that keeps default ODBC handling. Any other or
' missing precision keeps the string-based ODBC mapping.
Imports Galtario.Data.DbCore.DbTypes
Imports System

Namespace DbCore.TypeDescriptors
Friend Class DbTypeBitMySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.UInt64)
    OdbcType = DbTypeEx.String
    OdbcUpdateCastFormat = "CAST({0} AS UNSIGNED)"
  End Sub

End Class

Friend Class DbTypeTinyIntMySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.SByte)
    OdbcType = DbTypeEx.Int16
  End Sub

End Class

Friend Class DbTypeTimeMySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
    OdbcType = DbTypeEx.String 'odbc prints out some garbage along the lines of 1899-12-29t20:35:28.0000000z
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Nothing is treated like a nonzero precision: TIME(0) gets Time0MySql, while TIME(6) or an
    ' unreported precision stays on this descriptor.
    If precision Is Nothing OrElse precision <> 0 Then Return Me

    Return DbTypeDescriptors.Instance.Time0MySql
  End Function
End Class

Friend Class DbTypeTime0MySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
  End Sub

End Class

Friend Class DbTypeDateTimeMySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    OdbcType = DbTypeEx.String 'odbc formats to seconds irrespective of precision
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    If precision Is Nothing OrElse precision <> 0 Then Return Me

    Return DbTypeDescriptors.Instance.DateTime0MySql
  End Function
End Class

Friend Class DbTypeDateTime0MySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
  End Sub

End Class

Friend Class DbTypeGeoMySql
  Inherits DbTypeDescriptor

  Public Sub New(castFormat As String)
    MyBase.New(DbTypeEx.String)
    ' castFormat is stored unchanged as the update template, while selects always wrap the column
    ' in ST_AsText.
    UpdateCastFormat = castFormat
    SelectCastFormat = "ST_AsText({0})"
  End Sub

End Class

Friend Class DbTypeJsonMySql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
  End Sub

End Class

End Namespace
