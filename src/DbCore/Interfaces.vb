Imports System.Collections.Generic
Imports Galtario.Data.DbCore

Namespace DbCore
    ''' <summary>
    ''' Represents a DbObject information
    ''' </summary>
    Friend Interface IDbObjectInfo
        ''' <summary>
        ''' Sets the fields Schema, Name, Code and TypeName
        ''' </summary>
        ''' <param name="schema">The schema name</param>
        ''' <param name="name">The simple name</param>
        ''' <param name="code">The type name that identifies the object, full or abbreviated</param>
        Sub SetQueryObject(schema As String, name As String, code As String, typeName As String)

        ''' <summary>
        ''' Gets the schema where the object was found
        ''' </summary>
        ReadOnly Property ObjectSchema As String

        ''' <summary>
        ''' Gets the name of the object
        ''' </summary>
        ReadOnly Property ObjectName As String

        ''' <summary>
        ''' Gets the code indicating the type of the object
        ''' </summary>
        ReadOnly Property ObjectCode As String

        ''' <summary>
        ''' No setter here, unlike RoutineName and SpecificName below.
        ''' </summary>
        ReadOnly Property TranslatedType As String

        Property RoutineName As String

        Property SpecificName As String

        ''' <summary>
        ''' Gets or sets the insert procedure for the object returned.
        ''' </summary>
        Property InsertProcedure As String

        ''' <summary>
        ''' Gets or sets the update procedure for the object returned.
        ''' </summary>
        Property UpdateProcedure As String

        ''' <summary>
        ''' Gets or sets the delete procedure for the object returned.
        ''' </summary>
        Property DeleteProcedure As String

        ''' <summary>
        ''' Gets or sets the translated name in the active language
        ''' </summary>
        Property TranslatedName As String

        ''' <summary>
        ''' Gets or sets the translated description in the active language
        ''' </summary>
        Property TranslatedDescription As String

        ''' <summary>
        ''' Gets or sets the translated comment in the active language
        ''' </summary>
        Property TranslatedComment As String

        ''' <summary>
        ''' Copies the values of another DbObjectInfo
        ''' </summary>
        ''' <param name="objectInfo">The object to copy from</param>
        Sub CopyFromObjectInfo(objectInfo As IDbObjectInfo)

        ''' <summary>
        ''' Gets the type of the object (table, view, routine or code)
        ''' </summary>
        ReadOnly Property ObjectType As DbObjectType

    End Interface


    ''' <summary>
    ''' Represents a field or parameter information for states
    ''' </summary>
    Friend Interface IDbFieldInfo
        Inherits IDbQueryBuilderField

        Property ParameterMode As String

        ''' <summary>
        ''' This is separate from the Name inherited from IDbQueryBuilderField, so the name used in
        ''' queries and the translated one can differ.
        ''' </summary>
        Property TranslatedName As String

        Property TranslatedDescription As String

        ' Value name

        ''' <summary>
        ''' Sets the fields ValueQuerySchema, ValueQueryName, ValueQueryCode and ValueQueryTypeName
        ''' </summary>
        ''' <param name="schema">The schema name</param>
        ''' <param name="name">The simple name</param>
        ''' <param name="code">The type name that identifies the object, full or abbreviated</param>
        Sub SetValueQueryObject(schema As String, name As String, code As String, typeName As String)

        ''' <summary>
        ''' These three are read-only and change only through SetValueQueryObject.
        ''' </summary>
        ReadOnly Property ValueQuerySchema As String

        ReadOnly Property ValueQueryName As String

        ReadOnly Property ValueQueryCode As String

        Property HasValueNames As Boolean

        Sub SetValues(values As IList(Of Tuple(Of Object, Object, Object)))

    End Interface


    ''' <summary>
    ''' Represents the information of a handler object
    ''' </summary>
    Friend Interface IDbHandlerInfo
        ''' <summary>
        ''' Gets or sets the schema of the object to handle
        ''' </summary>
        Property ObjectSchema As String

        ''' <summary>
        ''' Gets or sets the name of the object to handle
        ''' </summary>
        Property ObjectName As String

        ''' <summary>
        ''' Gets or sets the name of the property or the column to handle
        ''' </summary>
        Property ColumnName As String

        ''' <summary>
        ''' Gets or sets the name of the event
        ''' </summary>
        Property EventName As String

        ''' <summary>
        ''' Sets the fields HandlerSchema, HandlerName, HandlerCode, HandlerType
        ''' </summary>
        ''' <param name="schema">The schema name</param>
        ''' <param name="name">The simple name</param>
        ''' <param name="code">The type name that identifies the object, full or abbreviated</param>
        Sub SetHandlerQueryObject(schema As String, name As String, code As String, typeName As String)

        ''' <summary>
        ''' Gets the schema containing the handler object
        ''' </summary>
        ReadOnly Property HandlerSchema As String

        ''' <summary>
        ''' Gets the name of the handler object
        ''' </summary>
        ReadOnly Property HandlerName As String

        ''' <summary>
        ''' Gets the code indicating the type of handler
        ''' </summary>
        ReadOnly Property HandlerCode As String

        ''' <summary>
        ''' Gets the type of object that will be the handler of the action.
        ''' </summary>
        ReadOnly Property HandlerType As DbObjectType

        ''' <summary>
        ''' Gets or sets the target sheet used in some DbServer types to update their data structures
        ''' properly before storing the data.
        ''' </summary>
        Property TargetSheet As String

        ''' <summary>
        ''' Gets or sets the translated handler name in the active language
        ''' </summary>
        Property TranslatedHandlerName As String

        ''' <summary>
        ''' Gets or sets the translated handler description in the active language
        ''' </summary>
        Property TranslatedHandlerDescription As String

        ''' <summary>
        ''' Gets or sets the translated handler comment in the active language
        ''' </summary>
        Property TranslatedHandlerComment As String

        ''' <summary>
        ''' Gets or sets the menu order within its context
        ''' </summary>
        Property MenuOrder As String

        ''' <summary>
        ''' Gets or sets the parameters for editing the values
        ''' </summary>
        Property EditParameters As String

    End Interface


    ''' <summary>
    ''' Represents the result of a query list object
    ''' </summary>
    Friend Interface IDbQueryListInfo

        Property ObjectSchema As String

        Property ObjectName As String

        ''' <summary>
        ''' QueryObject has no setter, unlike ObjectSchema and ObjectName.
        ''' </summary>
        ReadOnly Property QueryObject As String

        Property TranslatedName As String

        Property Version As String

    End Interface


    ''' <summary>
    ''' Represents a factory to create the configuration objects
    ''' </summary>
    Friend Interface IDbObjectFactory

        Function CreateQueryListInfo() As IDbQueryListInfo

        Function CreateObjectInfo() As IDbObjectInfo

        ''' <summary>
        ''' Fields and parameters are both returned as IDbFieldInfo, so they share one set of
        ''' members.
        ''' </summary>
        Function CreateFieldInfo() As IDbFieldInfo

        Function CreateParameterInfo() As IDbFieldInfo

        Function CreateHandlerInfo() As IDbHandlerInfo

    End Interface


    ''' <summary>
    ''' Represents a field used by the query builders
    ''' </summary>
    Friend Interface IDbQueryBuilderField

        Property OrdinalPosition As Integer

        Property Name As String

        Property DataType As String

        ''' <summary>
        ''' MaxLength, Precision and Scale are nullable, so callers must handle Nothing before using
        ''' them as numbers.
        ''' </summary>
        Property MaxLength As Long?

        Property Precision As Integer?

        Property Scale As Integer?

        ''' <summary>
        ''' Read-only here; a field cannot be marked as a context or output parameter through this
        ''' interface.
        ''' </summary>
        ReadOnly Property IsContextParameter As Boolean

        ReadOnly Property IsOutputParameter As Boolean

        Property SkipSelect As Boolean

        Property DoNotSave As Boolean

        ''' <summary>
        ''' The members below are read-only here because the query builders only read them; a
        ''' class may still implement them with read/write properties.
        ''' </summary>
        ReadOnly Property DataTypeProperties As DbDataTypeProperties

        ReadOnly Property IsPrimaryKey As Boolean

        ReadOnly Property IsIdentity As Boolean

        ReadOnly Property IsNullable As Boolean

        ReadOnly Property IsComputed As Boolean

        ReadOnly Property IsUnique As Boolean

        ReadOnly Property ColumnDefault As String

        ''' <summary>
        ''' The name matched against the source columns and values. DbQueryBuilderParameter binds by
        ''' it, so it must not be Nothing: return Name when the source has no other name.
        ''' </summary>
        ReadOnly Property SourceName As String

    End Interface

End Namespace


Namespace DbCore

    ''' <summary>
    ''' Represents a set of queries relative to a database server type
    ''' </summary>
    Friend Interface IDbServerQueries

        ''' <summary>
        ''' Gets the Sql statement to get all the field information for objects
        ''' </summary>
        ''' <remarks>The statement must have a single parameter with the object full name or its JSON representation.</remarks>
        Function GetFields() As String

        ''' <summary>
        ''' Gets a where clause with a parameter that gets the default objects, possibly in a hierarchical way.
        ''' </summary>
        Function GetObjectsWhereDefault() As String

        ''' <summary>
        ''' Gets the Sql statement to get all the fields information for a procedure/function call
        ''' </summary>
        Function GetParameters() As String

    End Interface

End Namespace


Namespace QueryBuilders
    Friend Enum ContextParameters
        No = 0

        ''' <summary>
        ''' A fixed value after the constant
        ''' </summary>
        FixedValue = -1

        ''' <summary>
        ''' A 1-based index for reading rows in consecutive requests
        ''' </summary>
        RowNum = -2

        ''' <summary>
        ''' The index of a row resulting from the changed
        ''' </summary>
        ChangedRowIndex = -3

        ''' <summary>
        ''' The columns collection of a JSON command
        ''' </summary>
        JsonColumns = -4

        ''' <summary>
        ''' The current row array of a JSON command
        ''' </summary>
        JsonRowArray = -5

        ''' <summary>
        ''' The current row object of a JSON command
        ''' </summary>
        JsonRowObject = -6

        ''' <summary>
        ''' The row/column arrays of all the arrays
        ''' </summary>
        JsonTableArrays = -7

        ''' <summary>
        ''' The object rows array, associated with the columns keys
        ''' </summary>
        JsonTableObjects = -8

        ''' <summary>
        ''' The object rows array, associated with the columns keys, always present
        ''' </summary>
        JsonTableFixedObjects = -9
    End Enum


    ''' <summary>
    ''' MakeCreate sets same-named members (FieldName, DataType, IsPrimaryKey, IsIdentity) on
    ''' DbCreateTableFieldInfo. There, DataType holds server SQL type text such as "int" or
    ''' "nvarchar(50)", not a .NET type name.
    ''' </summary>
    Friend Interface IDbCreateTableFieldInfo
        Property FieldName As String

        Property DataType As String

        Property IsPrimaryKey As Boolean

        Property IsIdentity As Boolean

        Property IsRowGuidCol As Boolean

    End Interface

End Namespace

Namespace QueryBuilders
    ''' <summary>
    ''' Represents a Sql query builder per row
    ''' </summary>
    Friend Interface IDbQueryBuilderRow

        ''' <summary>
        ''' Gets or sets whether the resulting row array is inversed.
        ''' </summary>
        Property InverseArray As Boolean

        ''' <summary>
        ''' Gets or sets the output culture.
        ''' </summary>
        Property Culture As System.Globalization.CultureInfo

        ''' <summary>
        ''' Generates a query composed by one or more Sql statements
        ''' </summary>
        ''' <param name="tableData">The array with all the data</param>
        ''' <param name="tableRow">The index of the first row of data (with values) of the data table</param>
        ''' <param name="loadedData">An array with the rows loaded in advance containing recently verified data</param>
        ''' <param name="loadedRow">The index of the first row of the additional loaded data array,
        ''' that can be passed Nothing if no data has been loaded</param>
        ''' <param name="row">The index of the current row</param>
        ''' <returns>The query composed by one or more Sql statements</returns>
        Function Query(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String

    End Interface

End Namespace

Namespace QueryBuilders
    ''' <summary>
    ''' Values arrive keyed by name, unlike IDbQueryBuilderRow.Query, which reads them from arrays
    ''' by row index.
    ''' </summary>
    Friend Interface IDbQueryBuilderCommand
        ''' <summary>
        ''' Creates a query command composed by one or more Sql statements
        ''' </summary>
        Function Query(values As IDictionary(Of String, Object)) As String

    End Interface
End Namespace
