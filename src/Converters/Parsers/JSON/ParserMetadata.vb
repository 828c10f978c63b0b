Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' The JSON parse state over JSON columns. RootColumns starts empty; the other JSON fields
    ''' start at False.
    ''' </summary>
    Friend Class ParserMetadata
        Inherits ParserMetadataBase(Of ColumnData)

        ''' <summary>
        ''' Objects are read as they are: none is read as a named list and no special formats apply.
        ''' </summary>
        Friend AsIs As Boolean
        ''' <summary>
        ''' The text is wrapped in the dummy column "F1" (a top-level array or named list).
        ''' </summary>
        Friend IsTopLevelArray As Boolean
        ''' <summary>
        ''' The names of the columns the output rows are read under.
        ''' </summary>
        Friend RootColumns As New HashSet(Of String)
    End Class

End Namespace
