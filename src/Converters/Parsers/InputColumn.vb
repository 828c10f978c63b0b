' Describes one input column: its name, its index in the data array, and the data type, culture
' and date format used to read it.
Imports System.Globalization

Namespace Converters.Parsers

    Friend Class InputColumn

        Public Property ColumnName As String
        Public Property DataIndex As Integer
        Public Property DataType() As DataType
        Public Property Culture() As CultureInfo
        Public Property DateFormat() As Tuple(Of CultureInfo, String)

        Public Overrides Function ToString() As String
            Return ColumnName
        End Function

    End Class

End Namespace
