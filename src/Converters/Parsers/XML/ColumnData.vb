Namespace Converters.Parsers.XML

    ''' <summary>
    ''' Holds one column's state. Fields start as Nothing, zero or False, except Prefix
    ''' (String.Empty), OutputColumnIndex (-1) and DataType (Unknown).
    ''' </summary>
    Friend Class ColumnData
        Friend ColumnName As String
        Friend PropertyName As String   '* Name of property this column refers to
        Friend ParentName As String     '* Name of parent of this column; for a property name it is the parent property name and for a value it is the array name
        Friend ValueParentName As String '* Name of value parent; for possible values of an element, this is the property under which the array has defined the values; for other columns, it is the same as ParentName
        Friend IsValueParentColumn As Boolean
        Friend IsSkippedColumn As Boolean
        Friend IsKeptColumn As Boolean
        Friend ValueCount As Integer
        Friend LastValue As Object
        Friend FirstChildName As String
        Friend LastChildName As String
        Friend Prefix As String = String.Empty
        Friend IsAttribute As Boolean
        Friend ObjectLevel As Integer       '* Nesting level of the parent object's properties under its first value parent parent; e.g.,
        '* in the sequence entities > owner > name, owner has ObjectLevel = 1
        Friend ArrayLevel As Integer        '* Nesting level parent arrays under its first value parent array; e.g.
        '* in the sequence entities > owner > name > host [1+2] > url, it has ArrayLevel = 1
        Friend RowCount As Integer
        Friend OutputColumnName As String
        ''' <summary>
        ''' -1 lies outside every array index, so it cannot be mistaken for a real output column.
        ''' </summary>
        Friend OutputColumnIndex As Integer = -1
        Friend DataType As ColumnDataType = ColumnDataType.Unknown
    End Class

End Namespace
