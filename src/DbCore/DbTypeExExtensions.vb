Namespace DbCore
    ''' <summary>
    ''' Maps between DbTypeEx, System.Data.DbType and .NET types. DbTypeEx is ordered by name, so
    ''' its numeric values do not match DbType and every mapping goes through a Select Case.
    ''' </summary>
    Friend Module DbTypeExExtensions

        ''' <summary>
        ''' Gives the DbTypeEx of a .NET type: Nothing gives Untyped, Nullable(Of T) maps as T, an
        ''' enum maps as its underlying integer type, and a type with no mapping gives Unknown.
        ''' DBNull gives Object, never Untyped, because converters route Untyped back through
        ''' ToObject, which asks for the type again.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function GetDbTypeEx(netType As Type) As DbTypeEx
            If netType Is Nothing Then
                Return DbTypeEx.Untyped
            End If

            netType = If(Nullable.GetUnderlyingType(netType), netType)

            Select Case Type.GetTypeCode(netType)
                Case TypeCode.Boolean
                    Return DbTypeEx.Boolean
                Case TypeCode.Char
                    ' ADO.NET infers StringFixedLength for a Char.
                    Return DbTypeEx.StringFixedLength
                Case TypeCode.SByte
                    Return DbTypeEx.SByte
                Case TypeCode.Byte
                    Return DbTypeEx.Byte
                Case TypeCode.Int16
                    Return DbTypeEx.Int16
                Case TypeCode.UInt16
                    Return DbTypeEx.UInt16
                Case TypeCode.Int32
                    Return DbTypeEx.Int32
                Case TypeCode.UInt32
                    Return DbTypeEx.UInt32
                Case TypeCode.Int64
                    Return DbTypeEx.Int64
                Case TypeCode.UInt64
                    Return DbTypeEx.UInt64
                Case TypeCode.Single
                    Return DbTypeEx.Single
                Case TypeCode.Double
                    Return DbTypeEx.Double
                Case TypeCode.Decimal
                    Return DbTypeEx.Decimal
                Case TypeCode.DateTime
                    Return DbTypeEx.DateTime
                Case TypeCode.String
                    Return DbTypeEx.String
                Case TypeCode.DBNull
                    Return DbTypeEx.Object
                Case TypeCode.Empty
                    Return DbTypeEx.Untyped
            End Select

            If netType Is GetType(Object) Then
                Return DbTypeEx.Object
            ElseIf netType Is GetType(DateTimeOffset) Then
                Return DbTypeEx.DateTimeOffset
            ElseIf netType Is GetType(TimeSpan) Then
                ' ADO.NET infers Time for a TimeSpan.
                Return DbTypeEx.Time
            ElseIf netType Is GetType(Guid) Then
                Return DbTypeEx.Guid
            ElseIf netType Is GetType(Byte()) Then
                Return DbTypeEx.Binary
            ElseIf netType Is GetType(Char()) Then
                Return DbTypeEx.String
            ElseIf netType Is GetType(BitArray) Then
                Return DbTypeEx.BitArray
            ElseIf netType Is GetType(DateOnly) Then
                Return DbTypeEx.Date
            ElseIf netType Is GetType(TimeOnly) Then
                Return DbTypeEx.Time
            ElseIf GetType(Xml.XmlNode).IsAssignableFrom(netType) OrElse GetType(XNode).IsAssignableFrom(netType) Then
                Return DbTypeEx.Xml
            ElseIf GetType(IO.Stream).IsAssignableFrom(netType) Then
                Return DbTypeEx.Stream
            End If

            ' The spatial types of SQL Server are matched by name, so their assembly is not needed.
            Select Case netType.Name
                Case "SqlGeography"
                    Return DbTypeEx.Geography
                Case "SqlGeometry"
                    Return DbTypeEx.Geometry
            End Select

            Return DbTypeEx.Unknown
        End Function

        ''' <summary>
        ''' Every DbType has a DbTypeEx member of the same name. A value outside DbType gives
        ''' NotSupported, which still indexes the 51-entry descriptor and converter tables.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function GetDbTypeEx(value As DbType) As DbTypeEx
            Select Case value
                Case DbType.AnsiString
                    Return DbTypeEx.AnsiString
                Case DbType.AnsiStringFixedLength
                    Return DbTypeEx.AnsiStringFixedLength
                Case DbType.Binary
                    Return DbTypeEx.Binary
                Case DbType.Boolean
                    Return DbTypeEx.Boolean
                Case DbType.Byte
                    Return DbTypeEx.Byte
                Case DbType.Currency
                    Return DbTypeEx.Currency
                Case DbType.Date
                    Return DbTypeEx.Date
                Case DbType.DateTime
                    Return DbTypeEx.DateTime
                Case DbType.DateTime2
                    Return DbTypeEx.DateTime2
                Case DbType.DateTimeOffset
                    Return DbTypeEx.DateTimeOffset
                Case DbType.Decimal
                    Return DbTypeEx.Decimal
                Case DbType.Double
                    Return DbTypeEx.Double
                Case DbType.Guid
                    Return DbTypeEx.Guid
                Case DbType.Int16
                    Return DbTypeEx.Int16
                Case DbType.Int32
                    Return DbTypeEx.Int32
                Case DbType.Int64
                    Return DbTypeEx.Int64
                Case DbType.Object
                    Return DbTypeEx.Object
                Case DbType.SByte
                    Return DbTypeEx.SByte
                Case DbType.Single
                    Return DbTypeEx.Single
                Case DbType.String
                    Return DbTypeEx.String
                Case DbType.StringFixedLength
                    Return DbTypeEx.StringFixedLength
                Case DbType.Time
                    Return DbTypeEx.Time
                Case DbType.UInt16
                    Return DbTypeEx.UInt16
                Case DbType.UInt32
                    Return DbTypeEx.UInt32
                Case DbType.UInt64
                    Return DbTypeEx.UInt64
                Case DbType.VarNumeric
                    Return DbTypeEx.VarNumeric
                Case DbType.Xml
                    Return DbTypeEx.Xml
                Case Else
                    Return DbTypeEx.NotSupported
            End Select
        End Function

        ''' <summary>
        ''' The DbType a parameter of this type is bound with. Members with no DbType of their own
        ''' take the nearest one (Image and Stream as Binary, Json as String, Duration as Time);
        ''' the rest give Object, so the provider infers the type from the value.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function GetDbType(value As DbTypeEx) As DbType
            Select Case value
                Case DbTypeEx.AnsiString
                    Return DbType.AnsiString
                Case DbTypeEx.AnsiStringFixedLength
                    Return DbType.AnsiStringFixedLength
                Case DbTypeEx.Binary, DbTypeEx.Image, DbTypeEx.Stream
                    Return DbType.Binary
                Case DbTypeEx.Boolean
                    Return DbType.Boolean
                Case DbTypeEx.Byte
                    Return DbType.Byte
                Case DbTypeEx.Currency
                    Return DbType.Currency
                Case DbTypeEx.Date
                    Return DbType.Date
                Case DbTypeEx.DateTime
                    Return DbType.DateTime
                Case DbTypeEx.DateTime2
                    Return DbType.DateTime2
                Case DbTypeEx.DateTimeOffset
                    Return DbType.DateTimeOffset
                Case DbTypeEx.Decimal
                    Return DbType.Decimal
                Case DbTypeEx.Double
                    Return DbType.Double
                Case DbTypeEx.Guid
                    Return DbType.Guid
                Case DbTypeEx.Int16
                    Return DbType.Int16
                Case DbTypeEx.Int32
                    Return DbType.Int32
                Case DbTypeEx.Int64
                    Return DbType.Int64
                Case DbTypeEx.SByte
                    Return DbType.SByte
                Case DbTypeEx.Single
                    Return DbType.Single
                Case DbTypeEx.String, DbTypeEx.Json
                    Return DbType.String
                Case DbTypeEx.StringFixedLength
                    Return DbType.StringFixedLength
                Case DbTypeEx.Time, DbTypeEx.Duration
                    Return DbType.Time
                Case DbTypeEx.UInt16
                    Return DbType.UInt16
                Case DbTypeEx.UInt32
                    Return DbType.UInt32
                Case DbTypeEx.UInt64
                    Return DbType.UInt64
                Case DbTypeEx.VarNumeric
                    Return DbType.VarNumeric
                Case DbTypeEx.Xml
                    Return DbType.Xml
                Case Else
                    Return DbType.Object
            End Select
        End Function

        ''' <summary>
        ''' The .NET type a column of this type is loaded as. Text-like members (Json, Xml and the
        ''' spatial types, read as well-known text) give String; members with no value type of
        ''' their own give Object, never Nothing, because callers retype columns with the result.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function GetNetType(value As DbTypeEx) As Type
            Select Case value
                Case DbTypeEx.AnsiString, DbTypeEx.AnsiStringFixedLength, DbTypeEx.String, DbTypeEx.StringFixedLength,
                     DbTypeEx.Json, DbTypeEx.Xml,
                     DbTypeEx.Geography, DbTypeEx.GeographyCollection, DbTypeEx.GeographyLineString,
                     DbTypeEx.GeographyMultiLineString, DbTypeEx.GeographyMultiPoint, DbTypeEx.GeographyMultiPolygon,
                     DbTypeEx.GeographyPoint, DbTypeEx.GeographyPolygon,
                     DbTypeEx.Geometry, DbTypeEx.GeometryCollection, DbTypeEx.GeometryLineString,
                     DbTypeEx.GeometryMultiLineString, DbTypeEx.GeometryMultiPoint, DbTypeEx.GeometryMultiPolygon,
                     DbTypeEx.GeometryPoint, DbTypeEx.GeometryPolygon
                    Return GetType(String)
                Case DbTypeEx.Binary, DbTypeEx.Image, DbTypeEx.Stream
                    Return GetType(Byte())
                Case DbTypeEx.BitArray
                    Return GetType(BitArray)
                Case DbTypeEx.Boolean
                    Return GetType(Boolean)
                Case DbTypeEx.Byte
                    Return GetType(Byte)
                Case DbTypeEx.SByte
                    Return GetType(SByte)
                Case DbTypeEx.Currency, DbTypeEx.Decimal, DbTypeEx.VarNumeric
                    Return GetType(Decimal)
                Case DbTypeEx.Date, DbTypeEx.DateTime, DbTypeEx.DateTime2
                    Return GetType(DateTime)
                Case DbTypeEx.DateTimeOffset
                    Return GetType(DateTimeOffset)
                Case DbTypeEx.Double
                    Return GetType(Double)
                Case DbTypeEx.Single
                    Return GetType(Single)
                Case DbTypeEx.Time, DbTypeEx.Duration
                    Return GetType(TimeSpan)
                Case DbTypeEx.Guid
                    Return GetType(Guid)
                Case DbTypeEx.Int16
                    Return GetType(Int16)
                Case DbTypeEx.Int32
                    Return GetType(Int32)
                Case DbTypeEx.Int64
                    Return GetType(Int64)
                Case DbTypeEx.UInt16
                    Return GetType(UInt16)
                Case DbTypeEx.UInt32
                    Return GetType(UInt32)
                Case DbTypeEx.UInt64
                    Return GetType(UInt64)
                Case Else
                    Return GetType(Object)
            End Select
        End Function

    End Module
End Namespace
