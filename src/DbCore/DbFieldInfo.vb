Namespace DbCore.DefaultObjects

    ''' <summary>
    ''' The metadata of a table or view column, as the database loader reads it from the catalog,
    ''' handed to the query builders.
    ''' </summary>
    Friend Class DbFieldInfo
        Implements IDbFieldInfo

        Private _DataTypeProperties As DbDataTypeProperties

        Public Property OrdinalPosition As Integer Implements IDbQueryBuilderField.OrdinalPosition

        Public Property Name As String Implements IDbQueryBuilderField.Name

        ''' <summary>
        ''' Gets or sets the name the values are looked up by; Name when none is set, since the
        ''' query builders bind the values by it.
        ''' </summary>
        Public Property SourceName As String Implements IDbQueryBuilderField.SourceName
            Get
                Return If(_SourceName, Name)
            End Get
            Set(value As String)
                _SourceName = value
            End Set
        End Property

        Private _SourceName As String

        ''' <summary>
        ''' Gets or sets the server's type name, such as "nvarchar" or "integer".
        ''' </summary>
        Public Property DataType As String Implements IDbQueryBuilderField.DataType

        Public Property MaxLength As Long? Implements IDbQueryBuilderField.MaxLength

        Public Property Precision As Integer? Implements IDbQueryBuilderField.Precision

        Public Property Scale As Integer? Implements IDbQueryBuilderField.Scale

        Public Property IsPrimaryKey As Boolean Implements IDbQueryBuilderField.IsPrimaryKey

        Public Property IsUnique As Boolean Implements IDbQueryBuilderField.IsUnique

        Public Property IsNullable As Boolean Implements IDbQueryBuilderField.IsNullable

        Public Property IsIdentity As Boolean Implements IDbQueryBuilderField.IsIdentity

        Public Property IsComputed As Boolean Implements IDbQueryBuilderField.IsComputed

        ''' <summary>
        ''' Gets or sets the default as the catalog gives it, such as "((0))" or "nextval(...)".
        ''' </summary>
        Public Property ColumnDefault As String Implements IDbQueryBuilderField.ColumnDefault

        Public Property SkipSelect As Boolean Implements IDbQueryBuilderField.SkipSelect

        Public Property DoNotSave As Boolean Implements IDbQueryBuilderField.DoNotSave

        ''' <summary>
        ''' Gets or sets the connection whose server resolves DataType.
        ''' </summary>
        Friend Property Connection As DbObjectConnection

        ''' <summary>
        ''' Gets or sets the type properties. Until one is set, they are resolved on each read from
        ''' DataType, MaxLength, Precision, Scale and ColumnDefault through the data types of the
        ''' connection's server, so the initializer's order does not matter. Without a connection
        ''' or provider this is Nothing.
        ''' </summary>
        Public Property DataTypeProperties As DbDataTypeProperties Implements IDbQueryBuilderField.DataTypeProperties
            Get
                If _DataTypeProperties IsNot Nothing Then Return _DataTypeProperties
                Return DbDataTypes.GetDataTypeProperties(Connection?.Provider, DbDataTypes.IsExcelPlatform, DataType,
                                                         MaxLength, Precision, Scale, ColumnDefault)
            End Get
            Set(value As DbDataTypeProperties)
                _DataTypeProperties = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the spreadsheet category of the type, Unknown when no type properties resolve.
        ''' </summary>
        Friend ReadOnly Property ExcelDataType As DbExcelType
            Get
                Dim p As DbDataTypeProperties = DataTypeProperties
                Return If(p Is Nothing, DbExcelType.Unknown, p.ExcelType)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the direction the catalog gives a routine parameter, such as "IN", "OUT"
        ''' or "INOUT". Columns leave it Nothing.
        ''' </summary>
        Public Property ParameterMode As String Implements IDbFieldInfo.ParameterMode

        ''' <summary>
        ''' Only "OUT" counts: an INOUT parameter still takes a value in the call.
        ''' </summary>
        Public ReadOnly Property IsOutputParameter As Boolean Implements IDbQueryBuilderField.IsOutputParameter
            Get
                Return String.Equals(ParameterMode?.Trim, "OUT", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the name is one the query builders fill from the row context, such as
        ''' "rownum" or "json_values", rather than from the data.
        ''' </summary>
        Public ReadOnly Property IsContextParameter As Boolean Implements IDbQueryBuilderField.IsContextParameter
            Get
                Return QueryBuilders.DbQueryBuilderParameter.GetParameterContext(Name) <= QueryBuilders.ContextParameters.RowNum
            End Get
        End Property

        Public Property TranslatedName As String Implements IDbFieldInfo.TranslatedName

        Public Property TranslatedDescription As String Implements IDbFieldInfo.TranslatedDescription

        ''' <summary>
        ''' Sets the object that lists the values of the field.
        ''' </summary>
        Public Sub SetValueQueryObject(schema As String, name As String, code As String, typeName As String) Implements IDbFieldInfo.SetValueQueryObject
            _ValueQuerySchema = schema
            _ValueQueryName = name
            _ValueQueryCode = code
            _ValueQueryTypeName = typeName
        End Sub

        Public ReadOnly Property ValueQuerySchema As String Implements IDbFieldInfo.ValueQuerySchema

        Public ReadOnly Property ValueQueryName As String Implements IDbFieldInfo.ValueQueryName

        Public ReadOnly Property ValueQueryCode As String Implements IDbFieldInfo.ValueQueryCode

        Friend ReadOnly Property ValueQueryTypeName As String

        Public Property HasValueNames As Boolean Implements IDbFieldInfo.HasValueNames

        ''' <summary>
        ''' Gets the list given to SetValues, or Nothing.
        ''' </summary>
        Friend ReadOnly Property Values As IList(Of Tuple(Of Object, Object, Object))

        ''' <summary>
        ''' Keeps the given list of values; it is not copied.
        ''' </summary>
        Public Sub SetValues(values As IList(Of Tuple(Of Object, Object, Object))) Implements IDbFieldInfo.SetValues
            _Values = values
        End Sub

    End Class

End Namespace
