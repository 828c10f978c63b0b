' Loads a tabular task file, or standard input when no file name is given, and gives access to its
' cells by row and by column name or index. Load picks ParserCsv when ParserCsv.IsCSV accepts the
' text and ParserText otherwise, then maps each header of the parsed array to its column index.
' The array holds columns in its first dimension and rows in its second, with the headers in row
' 0, so every row accessor adds 1 to skip them.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Converters.Parsers

    Friend Class TaskFile

        Friend ReadOnly Property FileName As String
        Friend ReadOnly Property Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private Data(0, 0) As Object

        Friend ReadOnly Property RowCount() As Integer
            Get
                ' Excludes the header row; the one-cell starting array gives 0.
                Return Me.Data.GetLength(1) - 1
            End Get
        End Property

        Default Friend ReadOnly Property Value(row As Integer, columnName As String) As Object
            Get
                Dim column As Integer
                ' An unknown column name yields Nothing rather than an error.
                If Not Columns.TryGetValue(columnName, column) Then Return Nothing
                Return Me.Data(column, row + 1)
            End Get
        End Property

        Default Friend ReadOnly Property Value(row As Integer, col As Integer) As Object
            Get
                Return Me.Data(col, row + 1)
            End Get
        End Property

        Friend ReadOnly Property StringValue(row As Integer, col As Integer) As String
            Get
                Return CStr(Me.Data(col, row + 1))
            End Get
        End Property

        ''' <summary>
        ''' Nothing gives 0, and a Double or Integer is converted directly. Anything else is parsed
        ''' as an invariant integer, with 0 on failure, so " 12 " gives 12 but "1.5" gives 0.
        ''' </summary>
        Friend ReadOnly Property IntegerValue(row As Integer, col As Integer) As Integer
            Get
                If Me.Data(col, row + 1) Is Nothing Then
                    Return 0
                End If
                If TypeOf (Me.Data(col, row + 1)) Is Double OrElse TypeOf (Me.Data(col, row + 1)) Is Integer Then
                    Return CInt(Me.Data(col, row + 1))
                End If
                Dim parsedValue As Integer
                If Integer.TryParse(Me.Data(col, row + 1).ToString, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
                    Return parsedValue
                Else
                    Return 0
                End If

            End Get
        End Property

        Friend Sub New(fileName As String, inputEncoding As Encoding)
            Me.FileName = fileName
            Load(GetContent(fileName, inputEncoding))
        End Sub

        Friend Sub New(fileName As String, text As String)
            Me.FileName = fileName
            Load(text)
        End Sub

        Private Sub Load(text As String)
            ReDim Me.Data(0, 0)
            Me.Data(0, 0) = "No data"
            Dim parser As IParser
            If ParserCsv.IsCSV(text, Nothing) Then
                parser = New ParserCsv(Nothing)
            Else
                parser = New ParserText(Nothing)
            End If
            Dim message As String = Nothing
            parser.ParseText(text, Me.Data, message)
            For i As Integer = 0 To Me.Data.GetLength(0) - 1
                ' Header names are keyed without regard to case, so a repeated name maps to its
                ' later column.
                Me.Columns(CType(Me.Data(i, 0), String)) = i
            Next
        End Sub

        Friend Shared Function GetContent(fileName As String, inputEncoding As Encoding) As String
            If String.IsNullOrEmpty(fileName) Then
                Return Console.In.ReadToEnd()
            End If
            If Not File.Exists(fileName) Then
                Return Nothing
            End If
            Return File.ReadAllText(fileName, If(inputEncoding, Encoding.Default))
        End Function

    End Class

End Namespace
