' Wraps a fixed SQL text as a query-builder command. The constructor normalizes how the statement
' ends. Query expands value references in the text through SqlParser, using the server's parameter
' regex and formatting each value as a SQL literal of the server's Object data type.
' FormatExcelSqlCommandEnd does the reverse of the ending normalization.
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace QueryBuilders

   Friend NotInheritable Class DbQueryBuilderCommandSqlCode : Implements IDbQueryBuilderCommand

      Private ReadOnly Server As DbServer
      Private ReadOnly CommandText As String

      Public Sub New(server As DbServer, commandText As String)
         If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
         If commandText Is Nothing Then Throw New ArgumentNullException(NameOf(commandText))
         Me.Server = server
         Me.CommandText = FormatSqlLineEnd(commandText)
      End Sub

      ''' <summary>
      ''' Null or empty input is returned unchanged. Otherwise the text gets ";" unless it already
      ''' ends with ";" or a standalone GO, and then always CRLF; for example "UPDATE t SET a = 1  "
      ''' becomes "UPDATE t SET a = 1;" plus CRLF.
      ''' </summary>
      Public Shared Function FormatSqlLineEnd(command As String) As String
         If String.IsNullOrEmpty(command) Then Return command
         command = command.TrimEnd()
         If command.EndsWith(";", StringComparison.Ordinal) Then
            Return command & vbCrLf
         End If
         If EndsWithGo(command) Then
            Return command & vbCrLf
         End If
         Return command & ";" & vbCrLf
      End Function

      ''' <summary>
      ''' Strips a trailing standalone GO and then a trailing ";", so "x;" followed by a newline and
      ''' "GO" becomes "x".
      ''' </summary>
      Public Shared Function FormatExcelSqlCommandEnd(command As String) As String
         If String.IsNullOrEmpty(command) Then Return command
         command = command.TrimEnd()
         If EndsWithGo(command) Then
            command = command.Substring(0, command.Length - 2).TrimEnd()
         End If
         If command.EndsWith(";", StringComparison.Ordinal) Then
            command = command.Substring(0, command.Length - 1).TrimEnd()
         End If
         Return command
      End Function

      ''' <summary>
      ''' GO counts only as a separate word: the whole text, or preceded by whitespace or ";", so
      ''' "CARGO" is not a batch separator.
      ''' </summary>
      Private Shared Function EndsWithGo(command As String) As Boolean
         If Not command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) Then Return False
         If command.Length = 2 Then Return True
         Dim prev As Char = command(command.Length - 3)
         Return Char.IsWhiteSpace(prev) OrElse prev = ";"c
      End Function

      Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query
         If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
         Return ExpandDbCodeQuery(Me.Server, Me.CommandText, values)
      End Function

      Public Shared Function ExpandDbCodeQuery(server As DbServer, commandText As String, values As IDictionary(Of String, Object)) As String

         ' Every value is formatted with the Object type properties, whatever column it lands in,
         ' and the True argument lets values be written as NULL.
         Dim objProp As DbDataTypeProperties = server.DataTypes.GetDataTypeProperties(DbExcelType.Object)
         Return SqlParser.ExpandDbCodeQuery(commandText, values, Function(value As Object) DbSqlValueHelper.FormatSqlValue(value, objProp, True), server.SqlParameterRegex)

      End Function

   End Class

End Namespace
