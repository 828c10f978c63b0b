Namespace Converters.Parsers.XML

    ''' <summary>
    ''' Holds one column's state. Fields start as Nothing, zero or False, except Prefix
    ''' (String.Empty), OutputColumnIndex (-1) and DataType (Unknown).
    ''' </summary>
    Friend Class ColumnData
        Inherits ColumnDataBase

        Friend ParentName As String     '* Name of parent of this column; for a property name it is the parent property name and for a value it is the array name
        Friend ValueParentName As String '* Name of value parent; for possible values of an element, this is the property under which the array has defined the values; for other columns, it is the same as ParentName
        Friend IsValueParentColumn As Boolean
        Friend IsSkippedColumn As Boolean
        Friend FirstChildName As String
        Friend LastChildName As String
        Friend Prefix As String = String.Empty
        Friend IsAttribute As Boolean
        Friend DataType As ColumnDataType = ColumnDataType.Unknown
    End Class

End Namespace
