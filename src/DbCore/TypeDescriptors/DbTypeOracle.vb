' Maps Oracle column types onto the descriptor model, with separate ODBC and OLE DB overrides
' wherever those drivers read values differently. Numeric and timestamp descriptors narrow
' themselves in GetSubclass, returning a standard or shared descriptor from
' DbTypeDescriptors.Instance when the reported precision or scale fits a smaller type. Ref cursor,
' XML and interval descriptors also record an OracleDbType value together with the matching
' property name.
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DbTypes
Imports Oracle.ManagedDataAccess.Client
Imports System.Data

Namespace DbCore.TypeDescriptors
Friend Class DbTypeFloatOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)
    OdbcSelectCastFormat = "TO_CHAR({0})"
    OleDbSelectCastFormat = "TO_NUMBER({0})"
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Precision below 63 maps to the standard Double, e.g. FLOAT(53); FLOAT(126) or an unreported
    ' precision keeps this Decimal descriptor.
    If precision IsNot Nothing AndAlso precision < 63 Then Return DbTypeDescriptors.Instance.Standard(DbType.Double)

    Return Me
  End Function
End Class

Friend Class DbTypeNumberOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)

    OdbcSelectCastFormat = "TO_CHAR({0})"
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Any reported length keeps the general Decimal descriptor before precision or scale are
    ' looked at.
    If maxLength IsNot Nothing Then Return Me

    ' With a positive scale, precision 18 or less becomes Double (e.g. NUMBER(10,2)), while
    ' NUMBER(20,2) or a missing precision stays Decimal.
    If scale IsNot Nothing AndAlso scale > 0 Then
      If precision Is Nothing OrElse precision >= 19 Then Return Me

      Return DbTypeDescriptors.Instance.Standard(DbType.Double)
    End If

    ' A scale of zero, Nothing or below zero reaches the integer ladder: NUMBER(4) gives Int16,
    ' NUMBER(9) Int32, NUMBER(18) BigintOracle, and NUMBER(19) or more stays Decimal.
    If precision Is Nothing Then Return Me

    If precision < 5 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int16)

    If precision < 10 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int32)

    If precision < 19 Then Return DbTypeDescriptors.Instance.BigintOracle

    Return Me
  End Function
End Class

Friend Class DbTypeBigintOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Int64)
    OdbcType = DbTypeEx.Decimal
  End Sub

End Class

Friend Class DbTypeDateOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Date)
    OdbcSelectCastFormat = "TO_CHAR({0})"
    OdbcType = DbTypeEx.DateTime
    OleDbType = DbTypeEx.DateTime
  End Sub

End Class

Friend Class DbTypeDateTimeOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    OdbcType = DbTypeEx.String 'odbc and Oledb formats to milliseconds irrespective of precision
    OleDbType = DbTypeEx.String
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' This descriptor uses scale rather than precision. Scale 0 gives DateTime0Oracle and scale 1
    ' to 3 gives DateTime3Oracle. Scale 4 or more, or Nothing, stays here with string-based ODBC
    ' and OLE DB reads.
    If scale Is Nothing Then Return Me

    If scale = 0 Then Return DbTypeDescriptors.Instance.DateTime0Oracle

    If scale < 4 Then Return DbTypeDescriptors.Instance.DateTime3Oracle

    Return Me
  End Function
End Class

Friend Class DbTypeDateTime0Oracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
  End Sub

End Class

Friend Class DbTypeDateTime3Oracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    ' Keeps the string OLE DB mapping but leaves the ODBC type at its default, unlike
    ' DbTypeDateTimeOracle.
    OleDbType = DbTypeEx.String
  End Sub

End Class

Friend Class DbTypeDateTimeOffsetOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTimeOffset)
    OdbcType = DbTypeEx.String 'odbc otherwise puts into .net incompatible format
    OleDbType = DbTypeEx.String 'odbc otherwise puts into .net incompatible format
    OdbcSelectCastFormat = "TO_CHAR({0})" 'dotnet does not implement enough of odbc 3.8 to handle TIMESTAMP_WITH_TIMEZONE(-155) here - either works
    OleDbSelectCastFormat = "TO_CHAR({0})" 'dotnet does not implement enough of OLE to handle VT_DATE_TIMEZONE(156) here - TO_CHAR gives us milliseconds
  End Sub

End Class

'Object
Friend Class DbTypeRefCursorOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Object)
    ' Object base type flagged as a ref cursor; OracleDbType.RefCursor is stored alongside the
    ' name of the matching provider property.
    IsRefCursor = True
    NativeDbTypePropertyName = "OracleDbType"
    NativeDbType = OracleDbType.RefCursor
  End Sub

End Class

'Binary
Friend Class DbTypeRowIdOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    [ReadOnly] = True
    Orderable = False
  End Sub

End Class

Friend Class DbTypeLongOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ClientType = DbTypeEx.String
    NetDbType = DbTypeEx.String
    Orderable = False
    IsSpecialCase = True
  End Sub

End Class

Friend Class DbTypeLongRawOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Binary)
    ClientType = DbTypeDescriptor.ClientBinaryType
    Orderable = False
    IsSpecialCase = True
  End Sub

End Class

Friend Class DbTypeXmlOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Xml)
    ClientType = DbTypeEx.String
    NetDbType = DbTypeEx.String
    Orderable = False
    IsSpecialCase = True
    NativeDbTypePropertyName = "OracleDbType"
    NativeDbType = OracleDbType.XmlType

    ' ODBC and OLE DB read the XML through getClobVal on the column, and the ODBC side is marked
    ' read-only.
    OdbcSelectCastFormat = "{0}.getClobVal()"
    OleDbSelectCastFormat = OdbcSelectCastFormat
    OdbcReadOnly = True
  End Sub

End Class

Friend Class DbTypeIntervalDSOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Duration)

    NativeDbTypePropertyName = "OracleDbType"
    NativeDbType = OracleDbType.IntervalDS
    ' Non-native drivers see the interval as a string; only ODBC gets a TO_CHAR select cast and is
    ' made read-only.
    OleDbType = DbTypeEx.String
    OdbcType = DbTypeEx.String
    OdbcSelectCastFormat = "TO_CHAR({0})"
    OdbcReadOnly = True
  End Sub

End Class

Friend Class DbTypeIntervalYMOracle
  Inherits DbTypeDescriptor

  Public Sub New()
    ' Unlike the day-to-second interval, the base type itself is String, and OLE DB gets no
    ' override.
    MyBase.New(DbTypeEx.String)

    NativeDbTypePropertyName = "OracleDbType"
    NativeDbType = OracleDbType.IntervalYM
    OdbcSelectCastFormat = "TO_CHAR({0})" 'dotnet reads intervals from oracle as strings according to nls settings, so declare them strings
    OdbcReadOnly = True
  End Sub

End Class
End Namespace
