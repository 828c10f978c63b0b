' Describes PostgreSQL column types, most with a ParameterSuffix holding a PostgreSQL :: cast and
' cast templates carrying a {0} placeholder. Timestamp, timestamptz and time descriptors narrow
' through GetSubclass to shared low-precision variants from DbTypeDescriptors.Instance that drop
' the string-based ODBC mapping. The bit types build a length-specific cast at run time. The JSON
' and geometric descriptors take the target type name from their caller.
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DbTypes
Imports System

Namespace DbCore.TypeDescriptors
Friend Class DbTypeCharPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.StringFixedLength)
    ParameterSuffix = "::varchar"
  End Sub

End Class

Friend Class DbTypeVarcharPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ParameterSuffix = "::varchar"
  End Sub

End Class

Friend Class DbTypeEnumPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ParameterSuffix = ""
    NativeDbTypePropertyName = "NpgsqlDbType"
    ' Enum values get an empty suffix, and the Npgsql type is set to Unknown together with the
    ' matching NpgsqlDbType property name.
    NativeDbType = NpgsqlTypes.NpgsqlDbType.Unknown
  End Sub

End Class

Friend Class DbTypeMoneyPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Decimal)
    ' ODBC reads money through a numeric(31,2) cast so it comes back as a plain number, while
    ' parameters are cast with ::money.
    OdbcSelectCastFormat = "CAST({0} AS numeric(31,2))"
    ParameterSuffix = "::money"
  End Sub

End Class

Friend Class DbTypeBitPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    UpdateCastFormat = "CAST({0} AS bit)"
    ParameterSuffix = "::varbit"
  End Sub

  Protected Overrides Function GetNetUpdateCastFormat(maxLength As Long?, scale As Integer?, precision As Integer?) As String

    ' Without a length the plain bit template is returned. With one, the doubled braces survive
    ' String.Format as {0}, so maxLength 8 yields CAST({0} AS bit(8)).
    If maxLength Is Nothing Then Return UpdateCastFormat

    Return String.Format(Globalization.CultureInfo.InvariantCulture, "CAST({{0}} AS bit({0}))", maxLength.Value)
  End Function
End Class

Friend Class DbTypeVarBitPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    UpdateCastFormat = "CAST({0} AS varbit)"
    ParameterSuffix = "::varbit"
  End Sub

  Protected Overrides Function GetNetUpdateCastFormat(maxLength As Long?, scale As Integer?, precision As Integer?) As String

    If maxLength Is Nothing Then Return UpdateCastFormat

    ' Same scheme as bit: maxLength 16 yields CAST({0} AS varbit(16)), and the invariant culture
    ' keeps the digits plain.
    Return String.Format(Globalization.CultureInfo.InvariantCulture, "CAST({{0}} AS varbit({0}))", maxLength.Value)
  End Function
End Class

Friend Class DbTypeTimeStampPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    OdbcType = DbTypeEx.String
    ParameterSuffix = "::timestamp"
    NativeDbTypePropertyName = "NpgsqlDbType"
    NativeDbType = NpgsqlTypes.NpgsqlDbType.Timestamp
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Precision 3 or less, including 0, resolves to TimeStamp3PgSql, which maps ODBC to DateTime;
    ' higher or unreported precision keeps the string ODBC mapping.
    If precision IsNot Nothing AndAlso precision <= 3 Then Return DbTypeDescriptors.Instance.TimeStamp3PgSql

    Return Me
  End Function
End Class

Friend Class DbTypeTimeStamp3PgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTime)
    OdbcType = DbTypeEx.DateTime
    ParameterSuffix = "::timestamp"
  End Sub

End Class

Friend Class DbTypeTimeStampTzPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTimeOffset)
    OdbcType = DbTypeEx.String
    ParameterSuffix = "::timestamptz"
    ' Both timestamptz descriptors carry the Timestamptz special case; only this default one maps
    ' ODBC to String.
    SpecialCase = SpecialCases.Timestamptz
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Same rule as timestamp: timestamptz(3) becomes TimeStampTz3PgSql, while timestamptz(6) or no
    ' precision stays here.
    If precision IsNot Nothing AndAlso precision <= 3 Then Return DbTypeDescriptors.Instance.TimeStampTz3PgSql

    Return Me
  End Function
End Class

Friend Class DbTypeTimeStampTz3PgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.DateTimeOffset)
    ParameterSuffix = "::timestamptz"
    SpecialCase = SpecialCases.Timestamptz
  End Sub

End Class

Friend Class DbTypeTimePgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
    OdbcType = DbTypeEx.String 'odbc otherwise prints out some garbage along the lines of 1899-12-29t20:35:28.0000000z
    OdbcSelectCastFormat = "CAST({0} AS varchar)"
    ParameterSuffix = "::time"
  End Sub

  Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor

    ' Only a precision of exactly 0 switches to Time0PgSql, which drops the varchar select cast
    ' and maps ODBC to Time.
    If precision Is Nothing OrElse precision <> 0 Then Return Me

    Return DbTypeDescriptors.Instance.Time0PgSql
  End Function
End Class

Friend Class DbTypeTime0PgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Time)
    OdbcType = DbTypeEx.Time 'odbc prints out some garbage otherwise
    ParameterSuffix = "::time"
  End Sub

End Class

Friend Class DbTypeTimeTzPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ParameterSuffix = "::timetz"
  End Sub

End Class

Friend Class DbTypeIntervalPgSql
  Inherits DbTypeDescriptor
  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ' Intervals are read as text through a varchar cast and go back through an interval cast.
    SelectCastFormat = "CAST({0} AS varchar)"
    UpdateCastFormat = "CAST({0} AS interval)"
  End Sub
End Class

Friend Class DbTypeJsonPgSql
  Inherits DbTypeDescriptor

  Public Sub New(dataType As String)
    MyBase.New(DbTypeEx.String)
    ' dataType is inserted verbatim, so "jsonb" gives CAST({0} AS jsonb); no select cast is set.
    UpdateCastFormat = "CAST({0} AS " & dataType & ")"
    Orderable = False
  End Sub

End Class

Friend Class DbTypeXmlPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Xml)
    ClientType = DbTypeEx.String
    NetDbType = DbTypeEx.String
    Orderable = False
    UpdateCastFormat = "CAST({0} AS xml)"
  End Sub

End Class

Friend Class DbTypeCursorPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.Object)
    IsRefCursor = True
    NativeDbType = NpgsqlTypes.NpgsqlDbType.Refcursor
    NativeDbTypePropertyName = "NpgsqlDbType"
  End Sub

End Class

Friend Class DbTypeCidrPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    ' cidr, inet and macaddr stay plain strings that only get an update cast.
    UpdateCastFormat = "CAST({0} AS cidr)"
  End Sub
End Class

Friend Class DbTypeInetPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    UpdateCastFormat = "CAST({0} AS inet)"
  End Sub

End Class

Friend Class DbTypeMacaddrPgSql
  Inherits DbTypeDescriptor

  Public Sub New()
    MyBase.New(DbTypeEx.String)
    UpdateCastFormat = "CAST({0} AS macaddr)"
  End Sub

End Class


Friend Class DbTypeGeoPgSql
  Inherits DbTypeDescriptor

  Public Sub New(dataType As String)
    MyBase.New(DbTypeEx.String)
    ' As with the JSON descriptor, the geometric type name comes from the caller and is placed
    ' inside the update cast as given.
    UpdateCastFormat = "CAST({0} AS " & dataType & ")"
  End Sub

End Class
End Namespace
