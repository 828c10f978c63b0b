' Builds the text of one routine call from a server-specific execute format, the canonical object
' name and a list of parameters. The constructor wraps each field in a DbQueryBuilderParameter
' with a name format chosen for the call style. Query then looks up each parameter's value in a
' dictionary, renders it as a SQL literal and substitutes the name and joined argument list into
' the format. FormatExcelSqlCommandEnd is an independent helper that strips a trailing GO word and
' semicolon from command text.
Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace QueryBuilders
  Friend Class DbQueryBuilderCommandProcedure
    Implements IDbQueryBuilderCommand

    Private ReadOnly Server As DbServer
    Private ReadOnly ObjectName As String
    Private ReadOnly Parameters As New Generic.List(Of DbQueryBuilderParameter)
    Private ReadOnly ExecuteFormat As String
    Private ReadOnly IsOdbcFormat As Boolean

    Public Sub New(ByVal server As DbServer,
                   ByVal executeFormat As String,
                   ByVal schema As String,
                   ByVal name As String,
                   ByVal procedureType As String,
                   ByVal parameters As Generic.IEnumerable(Of IDbQueryBuilderField))

      If server Is Nothing Then Throw New ArgumentNullException("server")
      If executeFormat Is Nothing Then Throw New ArgumentNullException("executeFormat")
      If name Is Nothing Then Throw New ArgumentNullException("name")
      If procedureType Is Nothing Then Throw New ArgumentNullException("procedureType")
      If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

      Me.Server = server
      Me.ObjectName = server.GetCanonicObject(schema, name)
      Me.ExecuteFormat = executeFormat
      Dim ParameterNameFormat As String = server.ParameterNameFormat

      ' A format containing "{CALL" in any case marks ODBC escape syntax, where arguments are
      ' positional; parameter names are left out and output parameters are skipped in Query.
      Me.IsOdbcFormat = (executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0)

      If Me.IsOdbcFormat Then ParameterNameFormat = ""  ' {call usp_test("aaaa")}

      ' A SQL Server format that starts with SELECT also takes positional arguments, so names are
      ' dropped there too.
      If server.ServerType = Data.DbCore.DbServerType.SqlServer AndAlso executeFormat.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
        ParameterNameFormat = ""
      End If

      For Each p As DbCore.IDbQueryBuilderField In parameters
        Dim pq As New DbQueryBuilderParameter(server, ParameterNameFormat, p)
        Me.Parameters.Add(pq)
      Next

    End Sub

    Public Function Query(ByVal values As Generic.IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query
      If values Is Nothing Then Throw New ArgumentNullException("values")
      Dim executeParams As New System.Text.StringBuilder
      Dim value As Object = Nothing
      For i As Integer = 0 To Me.Parameters.Count - 1
        Dim p As DbQueryBuilderParameter = Me.Parameters(i)
        ' Outside ODBC format, only RefCursor output parameters are passed, as a ":name"
        ' placeholder; every other output parameter is left out of the list.
        If p.IsOutputParameter AndAlso Me.IsOdbcFormat Then Continue For
        If p.IsOutputParameter Then
          Select Case p.DataTypeProperties.DbType
            Case DbTypeEx.RefCursor
              value = ":" & p.Name
            Case Else
              Continue For
          End Select
        Else
          ' AndAlso binds tighter than OrElse, so NULL is used when neither the name nor a
          ' differing source name is found, or when the found value is Nothing; a hit on the name
          ' skips the source-name lookup. Snowflake gets a CAST so the NULL carries the
          ' parameter's declared type.
          If Not values.TryGetValue(p.Name, value) AndAlso
             p.SourceName <> p.Name AndAlso Not values.TryGetValue(p.SourceName, value) OrElse
             value Is Nothing Then
            Select Case Me.Server.ServerType
              Case DbServerType.Snowflake
                value = "CAST(NULL AS " & p.DataType & ")"
              Case Else
                value = "NULL"
            End Select
          Else
            ' A DateTime bound to a parameter named cellvalue or cell_value is formatted with the
            ' server's DateTime type properties instead of the parameter's own.
            If (String.Equals(p.Name, "cellvalue", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(p.Name, "cell_value", StringComparison.OrdinalIgnoreCase)) AndAlso TypeOf value Is DateTime Then
              value = DbSqlValueHelper.FormatSqlValue(value, Me.Server.DataTypes.GetDataTypeProperties(DbExcelType.DateTime), True)
            Else
              value = DbSqlValueHelper.FormatSqlValue(value, p.DataTypeProperties, True)
            End If
          End If
        End If

        If executeParams.Length > 0 Then executeParams.Append(", ")
        executeParams.Append(p.SqlName)
        ' A non-null ValueFormat is a composite format whose {0} receives the literal; invariant
        ' culture keeps the output independent of the user's locale.
        If p.ValueFormat Is Nothing Then
          executeParams.Append(value)
        Else
          executeParams.AppendFormat(CultureInfo.InvariantCulture, p.ValueFormat, value)
        End If
      Next

      ' The format receives {0} as the canonical object name and {1} as the comma-separated
      ' argument list.
      Return String.Format(CultureInfo.InvariantCulture, Me.ExecuteFormat, Me.ObjectName, executeParams.ToString)
    End Function

    ''' <summary>
    ''' Returns the command unchanged unless its last character is a space, semicolon, CR, LF or an
    ''' uppercase O.
    ''' </summary>
    Public Shared Function FormatExcelSqlCommandEnd(ByVal command As String) As String

      If String.IsNullOrEmpty(command) Then Return command
      Select Case command(command.Length - 1)
        Case " "c, ";"c, ControlChars.Cr, ControlChars.Lf, "O"c
        Case Else
          Return command
      End Select

      command = command.TrimEnd
      ' GO is removed only as a separate word: the text is exactly "GO", or the character before
      ' it is not a letter, digit or underscore, so a word such as CARGO is kept. For example,
      ' "SELECT 1;" followed by CRLF and "GO " trims to "SELECT 1;", then to "SELECT 1".
      If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso
         (command.Length = 2 OrElse Not (Char.IsLetterOrDigit(command(command.Length - 3)) OrElse command(command.Length - 3) = "_"c)) Then
        command = command.Substring(0, command.Length - 2).TrimEnd
      End If
      If command.EndsWith(";", StringComparison.Ordinal) Then
        command = command.Substring(0, command.Length - 1).TrimEnd
      End If
      Return command
    End Function

  End Class
End Namespace
