Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' Holds one JSON column's state. Fields start as Nothing, zero or False, except
    ''' OutputColumnIndex (-1).
    ''' </summary>
    Friend Class ColumnData
        Inherits ColumnDataBase

        ''' <summary>
        ''' The column holds an array (or a named list read as one).
        ''' </summary>
        Friend IsArray As Boolean
        ''' <summary>
        ''' A value of this column starts a new output row.
        ''' </summary>
        Friend IsIncrement As Boolean
        ''' <summary>
        ''' The column is an object read as a list, its keys becoming values.
        ''' </summary>
        Friend IsNamedList As Boolean
        ''' <summary>
        ''' The column that was current when this one was first met.
        ''' </summary>
        Friend PrevColumn As ColumnData
        ''' <summary>
        ''' The output row an increment column rewinds to when its array starts.
        ''' </summary>
        Friend StartRow As Integer
    End Class

End Namespace
