Namespace Converters.Parsers.XML

    ''' <summary>
    ''' The XML parse state over XML columns; all its fields come from ParserMetadataBase.
    ''' </summary>
    Friend Class ParserMetadata
        Inherits ParserMetadataBase(Of ColumnData)
    End Class

End Namespace
