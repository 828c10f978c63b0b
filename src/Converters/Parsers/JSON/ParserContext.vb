Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' The state of one pass of the JSON reader. The level arrays are allocated up front, so
    ''' ArrayObjectLevel(0) can be set right after New. Names is indexed by object level, the
    ''' other arrays by array level.
    ''' </summary>
    Friend Class ParserContext
        ''' <summary>
        ''' The deepest object or array nesting the reader can follow.
        ''' </summary>
        Friend Const MaxDepth As Integer = 1024

        Friend Metadata As ParserMetadata
        ''' <summary>
        ''' The output array; Nothing in the metadata pass.
        ''' </summary>
        Friend Arr As Object(,)
        ''' <summary>
        ''' The next-page links found; Nothing in the write pass.
        ''' </summary>
        Friend NextLinks As IList(Of String)
        Friend NextLink As New ParserJsonNextLink
        ''' <summary>
        ''' The current column.
        ''' </summary>
        Friend Column As ColumnData
        ''' <summary>
        ''' The property names of the enclosing objects, by object level.
        ''' </summary>
        Friend Names(MaxDepth) As String
        ''' <summary>
        ''' The object nesting level; -1 outside every object, so the properties of the top-level
        ''' object are at level 0 and the first name joins no path.
        ''' </summary>
        Friend ObjectLevel As Integer = -1
        Friend ArrayLevel As Integer
        Friend OutputColumnIndex As Integer
        Friend OutputRowIndex As Integer
        ''' <summary>
        ''' The running item index of each enclosing array, by array level.
        ''' </summary>
        Friend ArrayIndex(MaxDepth) As Integer
        ''' <summary>
        ''' The object level at which each enclosing array was entered, by array level.
        ''' </summary>
        Friend ArrayObjectLevel(MaxDepth) As Integer
        ''' <summary>
        ''' The column of each enclosing array, by array level.
        ''' </summary>
        Friend ArrayParentData(MaxDepth) As ColumnData
    End Class

End Namespace
