Imports Galtario.Data.DbCore

Namespace DbCore.TypeDescriptors
Friend Class DbTypeBinarySQLite
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    Orderable = False
  End Sub

End Class

Friend Class DbTypeDecimalSQLite
  Inherits DbTypeDescriptor

  ''' <remarks>sqlite keeps decimals and integers separate which .net should honour, however everything else is fine</remarks>
  Public Sub New()
    ' ODBC reads decimals as strings, which keeps them apart from integers.
    MyBase.New(DbTypeEx.Decimal)
    OdbcType = DbTypeEx.String
  End Sub

End Class

Friend Class DbTypeGuidSQLite
  Inherits DbTypeDescriptor

  ''' <remarks>sqlite stores guids in canonical form with dashes and capital letters which .net should honour, but does not</remarks>
  Public Sub New()
    ' ODBC reads guids as strings, keeping their stored dashed form.
    MyBase.New(DbTypeEx.Guid)
    OdbcType = DbTypeEx.String
  End Sub

End Class

Friend Class DbTypeDateSQLite
  Inherits DbTypeDescriptor
  Public Sub New()
    MyBase.New(DbTypeEx.Date)
    ' Date and DateTime share the Date special case.
    SpecialCase = SpecialCases.Date
  End Sub
End Class

Friend Class DbTypeDateTimeSQLite
  Inherits DbTypeDescriptor
  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    SpecialCase = SpecialCases.Date
  End Sub
End Class
End Namespace
