Namespace Converters.Parsers

    ''' <summary>
    ''' The parse state that the XML and JSON parsers share, over their own column type. Metadata
    ''' starts as an empty dictionary; the other fields start at zero, False or Nothing.
    ''' </summary>
    Friend MustInherit Class ParserMetadataBase(Of TColumn As ColumnDataBase)
        ''' <summary>
        ''' The columns by full name, in the order they were first met.
        ''' </summary>
        Friend Metadata As New Dictionary(Of String, TColumn)
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer
        Friend RowCount As Integer
        Friend StartRow As Integer
        Friend AddRowNum As Boolean
        Friend NumOffset As Integer
        Friend FirstCol As Integer
    End Class

End Namespace
