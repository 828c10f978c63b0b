Namespace Converters.Parsers.XML

    ''' <summary>
    ''' Metadata starts as an empty dictionary; the other fields start at zero, False or Nothing.
    ''' </summary>
    Friend Class ParserMetadata
        Friend Metadata As New Dictionary(Of String, ColumnData)
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer
        Friend RowCount As Integer
        Friend StartRow As Integer
        Friend AddRowNum As Boolean
        Friend NumOffset As Integer
        Friend FirstCol As Integer
    End Class

End Namespace
