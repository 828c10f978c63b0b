Namespace Converters.Parsers

    ''' <summary>
    ''' The state of one column that the XML and JSON parsers share. Fields start as Nothing, zero
    ''' or False, except OutputColumnIndex (-1).
    ''' </summary>
    Friend MustInherit Class ColumnDataBase
        ''' <summary>
        ''' The full dotted path of the column.
        ''' </summary>
        Friend ColumnName As String
        ''' <summary>
        ''' The name of the property this column refers to.
        ''' </summary>
        Friend PropertyName As String
        Friend IsKeptColumn As Boolean
        Friend ValueCount As Integer
        Friend LastValue As Object
        ''' <summary>
        ''' Nesting level of the parent object's properties under its first value parent; e.g. in
        ''' the sequence entities > owner > name, owner has ObjectLevel = 1.
        ''' </summary>
        Friend ObjectLevel As Integer
        ''' <summary>
        ''' Nesting level of parent arrays under its first value parent array; e.g. in the sequence
        ''' entities > owner > name > host [1+2] > url, it has ArrayLevel = 1.
        ''' </summary>
        Friend ArrayLevel As Integer
        Friend RowCount As Integer
        Friend OutputColumnName As String
        ''' <summary>
        ''' -1 lies outside every array index, so it cannot be mistaken for a real output column.
        ''' </summary>
        Friend OutputColumnIndex As Integer = -1
    End Class

End Namespace
