' Describes SQL Server date, time, binary and special column types, mainly by choosing per-driver
' ODBC and OLE DB types. Time and datetime2 resolve through GetSubclass. A precision of exactly 0
' returns a shared zero-precision descriptor from DbTypeDescriptors.Instance, while any other
' precision keeps the AnsiString mappings. Geography, hierarchyid and timestamp get select casts,
' special-case flags or read-only marking.
Imports Galtario.Data.DbCore

Namespace DbCore.TypeDescriptors
Friend Class DbTypeDateSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Date)
    OdbcType = DbTypeEx.DateTime
  End Sub

End Class

Friend Class DbTypeTimeSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
    OdbcType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
    OleDbType = DbTypeEx.AnsiString
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' time(0) gets Time0SqlServer, whose OLE DB type is Time but whose ODBC type stays AnsiString;
    ' time(7) or no precision stays here.
    If precision Is Nothing OrElse precision <> 0 Then Return Me

    Return DbTypeDescriptors.Instance.Time0SqlServer
  End Function
End Class

Friend Class DbTypeTime0SqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
    OdbcType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
    OleDbType = DbTypeEx.Time
  End Sub

End Class

Friend Class DbTypeDateTimeSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    ' Plain datetime keeps DateTime for both drivers, unlike datetime2 with a nonzero precision.
    OdbcType = DbTypeEx.DateTime '.net reads as milliseconds irrespective of browse mode or precision
    OleDbType = DbTypeEx.DateTime
  End Sub

End Class

Friend Class DbTypeDateTime2SqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime2)
    OdbcType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
    OleDbType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' datetime2(0) becomes DateTime20SqlServer with DateTime driver types; any other or missing
    ' precision keeps AnsiString.
    If precision Is Nothing OrElse precision <> 0 Then Return Me

    Return DbTypeDescriptors.Instance.DateTime20SqlServer
  End Function
End Class

Friend Class DbTypeDateTime20SqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime2)
    OdbcType = DbTypeEx.DateTime '.net reads as milliseconds irrespective of browse mode
    OleDbType = DbTypeEx.DateTime
  End Sub

End Class

Friend Class DbTypeDateTimeOffsetSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTimeOffset)
    OdbcType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
    OleDbType = DbTypeEx.AnsiString 'odbc formats to milliseconds irrespective of precision
  End Sub

End Class

Friend Class DbTypeBinarySqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    ' Binary columns are not orderable here, matching the Oracle ROWID descriptor.
    Orderable = False
  End Sub

End Class

Friend Class DbTypeGeoSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ' Spatial values are read as text through STAsText and flagged with the Geo special case.
    SelectCastFormat = "{0}.STAsText()"
    SpecialCase = SpecialCases.Geo
  End Sub

End Class

Friend Class DbTypeTimestampSqlServer
  Inherits DbTypeDescriptor
  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    [ReadOnly] = True
  End Sub
End Class

Friend Class DbTypeSqlVariantSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Object)
  End Sub

End Class

Friend Class DbTypeHierarchyIdSqlServer
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ' hierarchyid is read as text through a varchar(255) cast and carries its own special case.
    SelectCastFormat = "CAST({0} AS varchar(255))"
    SpecialCase = SpecialCases.HierarchyId
  End Sub

End Class
End Namespace
