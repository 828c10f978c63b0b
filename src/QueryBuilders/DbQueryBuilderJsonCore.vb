' Produces the JSON fragments of an edit payload for one table. These are action preambles that
' open a rows array, one JSON row per sheet row for insert, update or delete, and a closing
' epilog. The constructor fixes the column lists once. Insert and update use the table fields, or,
' when JSON columns are given, the plain fields plus "cells." columns from the first JSON column
' group. Delete uses the loaded fields whose names appear in the common parameter set. Every row
' string passes through a server-specific escape function chosen at construction. The shared
' GetValue renders a single bound parameter, including a table_name and actions header object for
' column codes -9 to -7.
Imports Galtario.Data.DbCore
Imports System.Globalization
Imports System.Text

Namespace QueryBuilders
Friend Class DbQueryBuilderJsonCore
  Friend ReadOnly Server As DbServer
  Friend ReadOnly Culture As Globalization.CultureInfo
  ''' <summary>
  ''' InsertFields serves both insert and update rows. ValueFields stays Nothing unless JSON columns
  ''' were given, and that null check selects the flat or the cells-based row layout.
  ''' </summary>
  Private ReadOnly InsertFields As Generic.IList(Of DbQueryBuilderParameter)
  Private ReadOnly ValueFields As Generic.IList(Of Generic.IList(Of DbQueryBuilderParameter))
  Private ReadOnly DeleteFields As Generic.IList(Of DbQueryBuilderParameter)
  Private ReadOnly InsertActionName As String
  Friend ReadOnly InsertColumns As String
  Friend ReadOnly DeleteColumns As String
  Private ReadOnly RowNumberOffset As Integer
  Friend SerializeRowAsObject As Boolean
  Friend InverseArray As Boolean
  Private ReadOnly LineBreak As String
  Private ReadOnly RowEnd As String
  Private ConvertToOutputString As Func(Of String, String)

  Friend Sub New(ByVal server As DbServer,
                 ByVal tableFields As Generic.IList(Of DbQueryBuilderParameter), ByVal loadedFields As Generic.IList(Of DbQueryBuilderParameter), ByVal hasHeaders As Boolean,
                 ByVal jsonColumns As Generic.IDictionary(Of String, Generic.IList(Of DbQueryBuilderParameter)),
                 ByVal commonParameterNames As Generic.ISet(Of String),
                 ByVal insertActionName As String,
                 ByVal serializeRowAsObject As Boolean,
                 ByVal isSqlCode As Boolean,
                 ByVal culture As Globalization.CultureInfo)
    Me.Server = server
    Me.Culture = culture
    Me.InsertActionName = insertActionName
    Me.SerializeRowAsObject = serializeRowAsObject
    ' Passed to GetJsonValues as the row-number offset: -1 when the data has a header row, 0
    ' otherwise.
    Me.RowNumberOffset = If(hasHeaders, -1, 0)
    ' SQL databases get a line feed before the rows array and before each row separator; for other
    ' servers LineBreak is Nothing, so RowEnd is just a comma.
    Me.LineBreak = If(server.IsSqlDB, vbLf, Nothing)
    Me.RowEnd = Me.LineBreak & ","

    If jsonColumns Is Nothing OrElse jsonColumns.Count = 0 Then
      Me.InsertFields = tableFields
      Me.InsertColumns = DbQueryBuilderJsonHelper.GetJsonColumns(Me.InsertFields)
    Else
      Me.InsertFields = New Generic.List(Of DbQueryBuilderParameter)
      Me.ValueFields = New Generic.List(Of Generic.IList(Of DbQueryBuilderParameter))

      Me.GenerateDynamicCommands(tableFields, jsonColumns)

      ' cells format is column definition PLUS VALUES
      Dim jsonColumnsNames As String = DbQueryBuilderJsonHelper.GetJsonColumns(Me.InsertFields)
      Dim jsonColumnsValues As String = DbQueryBuilderJsonHelper.GetJsonColumns(Me.ValueFields(0))
      ' Joins two column arrays: the names array loses its closing bracket, and the first value
      ' group loses its opening bracket. Each comma followed by a quote in the value part gains a
      ' "cells." prefix. If GetJsonColumns returns ["id","name"] and ["date","qty"], the result is
      ' ["id","name","cells.date","cells.qty"]; only the first group's columns are listed.
      Me.InsertColumns = jsonColumnsNames.Substring(0, jsonColumnsNames.Length - 1) & ("," & jsonColumnsValues.Substring(1)).Replace(",""", ",""cells.")
    End If

    Me.DeleteFields = New Generic.List(Of DbQueryBuilderParameter)
    If loadedFields IsNot Nothing Then
      For Each p As DbQueryBuilderParameter In loadedFields
        ' commonParameterNames must be non-null whenever loadedFields is supplied.
        If commonParameterNames.Contains(p.Name) Then
          Me.DeleteFields.Add(p)
        End If
      Next
    End If
    Me.DeleteColumns = DbQueryBuilderJsonHelper.GetJsonColumns(Me.DeleteFields)

    Me.SetConvertFunction(server, isSqlCode)
  End Sub

  Private Sub GenerateDynamicCommands(ByVal tableFields As Generic.IList(Of DbQueryBuilderParameter), ByVal jsonColumns As Generic.IDictionary(Of String, Generic.IList(Of DbQueryBuilderParameter)))
    For Each p As DbQueryBuilderParameter In tableFields
      ' Fields that are themselves JSON column keys are left out of the plain columns; each JSON
      ' column's parameters are copied into their own group, in dictionary enumeration order.
      If Not jsonColumns.ContainsKey(p.Name) Then
        Me.InsertFields.Add(p)
      End If
    Next

    For Each kvp As Generic.KeyValuePair(Of String, Generic.IList(Of DbQueryBuilderParameter)) In jsonColumns
      Dim parameters As New Generic.List(Of DbQueryBuilderParameter)
      For Each p As DbQueryBuilderParameter In kvp.Value
        parameters.Add(p)
      Next
      Me.ValueFields.Add(parameters)
    Next
  End Sub

  Friend Function GetInsertPreamble() As String

    Return Me.GetActionPreamble(Me.InsertActionName, Me.InsertColumns)

  End Function

  Friend Function GetUpdatePreamble() As String

    Return Me.GetActionPreamble("update", Me.InsertColumns)

  End Function

  Friend Function GetDeletePreamble() As String

    Return Me.GetActionPreamble("delete", Me.DeleteColumns)

  End Function

  Friend Function GetRowEnd() As String

    Return Me.RowEnd

  End Function

  Friend Function GetActionPreamble(ByVal edit_action As String, columns As String) As String

    Dim sb As New System.Text.StringBuilder
    ' For "delete" with columns ["id"], the result is
    ' "delete":{"action":"delete","columns":["id"],"rows":[ with LineBreak before the bracket.
    ' GetActionEpilog's "]}" closes both the array and the object.
    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, """{0}"":{{""action"":""{0}""", edit_action)
    If Not String.IsNullOrEmpty(columns) Then
      sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, ",""columns"":{0}", columns)
    End If
    sb.Append(",""rows"":")
    sb.Append(Me.LineBreak)
    sb.Append("["c)
    Return sb.ToString()
  End Function

  Friend Shared Function GetActionEpilog() As String
    Return "]}"
  End Function

  Friend Sub SetConvertFunction(ByVal server As DbServer, ByVal isSqlCode As Boolean)

    Me.ConvertToOutputString = Me.GetConvertFunction(server, isSqlCode)

  End Sub

  Friend Function GetConvertFunction(ByVal server As DbServer, ByVal isSqlCode As Boolean) As Func(Of String, String)

    ' MySQL and non-code Snowflake double single quotes and backslashes. Snowflake SQL code
    ' doubles single quotes twice, so one quote becomes four, and a backslash becomes four. OData
    ' text is left unchanged, and every other server only doubles single quotes.
    Select Case server.ServerType
      Case DbServerType.MySQL
        Return AddressOf Me.ConvertToOutputMySqlString
      Case DbServerType.Snowflake
        If isSqlCode Then
          Return AddressOf Me.ConvertToOutputSnowflakeCodeString
        Else
          Return AddressOf Me.ConvertToOutputSnowflakeString
        End If
      Case DbServerType.OData
        Return AddressOf Me.ConvertToOutputJsonString
      Case Else
        Return AddressOf Me.ConvertToOutputSqlString
    End Select

  End Function

  <DebuggerStepThrough()>
  Private Function ConvertToOutputJsonString(ByVal value As String) As String

    Return value
  End Function

  <DebuggerStepThrough()>
  Private Function ConvertToOutputSqlString(ByVal value As String) As String

    value = value.Replace("'", "''")

    Return value
  End Function

  <DebuggerStepThrough()>
  Private Function ConvertToOutputMySqlString(ByVal value As String) As String

    value = value.Replace("'", "''")
    value = value.Replace("\", "\\")

    Return value
  End Function

  <DebuggerStepThrough()>
  Private Function ConvertToOutputSnowflakeString(ByVal value As String) As String

    value = value.Replace("'", "''")
    value = value.Replace("\", "\\")

    Return value
  End Function

  <DebuggerStepThrough()>
  Private Function ConvertToOutputSnowflakeCodeString(ByVal value As String) As String

    value = value.Replace("'", "''")
    value = value.Replace("\", "\\\\").Replace("'", "''")

    Return value
  End Function

  Public Function GetInsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) As String
    If tableData Is Nothing Then Throw New ArgumentNullException("tableData")

    Dim query As String
    ' A non-null ValueFields means JSON columns were configured, so the row carries a cells array
    ' built by GetQuery; otherwise a flat row is built from InsertFields.
    If Me.ValueFields IsNot Nothing Then
      query = Me.GetQuery(tableData, tableRow, Nothing, 0, row)
    Else
      query = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, Nothing, 0, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
    End If

    Return Me.ConvertToOutputString.Invoke(query)
  End Function

  Public Function GetUpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
    If tableData Is Nothing Then Throw New ArgumentNullException("tableData")

    Dim query As String
    If Me.ValueFields IsNot Nothing Then
      query = Me.GetQuery(tableData, tableRow, loadedData, loadedRow, row)
    Else
      query = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
    End If

    Return Me.ConvertToOutputString.Invoke(query)
  End Function

  Public Function GetDeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
    If loadedData Is Nothing Then Throw New ArgumentNullException("loadedData")

    ' Delete rows read only the loaded data, and they contain just the fields in DeleteFields.
    Dim query As String = DbQueryBuilderJsonHelper.GetJsonValues(loadedData, loadedRow, Nothing, 0, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.DeleteFields, Me.SerializeRowAsObject)

    Return Me.ConvertToOutputString.Invoke(query)
  End Function

  ''' <summary>
  ''' Builds the flat row from InsertFields, drops its final character, appends a cells array, then
  ''' restores that same character. If the flat row is {"id":1} and rows are objects, the result is
  ''' {"id":1,"cells":[...]}. A JSON column group is included only when its last parameter's sheet
  ''' value differs from the loaded value.
  ''' </summary>
  Friend Function GetQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
    Dim json As String = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
    Dim sb As New Text.StringBuilder
    sb.Append(json.Substring(0, json.Length - 1))
    sb.Append(","c)
    If Me.SerializeRowAsObject Then
      sb.Append("""cells"":")
    End If

    Dim c As Char = "["c
    Dim value As Object = Nothing
    For Each parameters As Generic.IList(Of DbQueryBuilderParameter) In Me.ValueFields
      Dim p As DbQueryBuilderParameter = parameters(parameters.Count - 1)

      ' Without loaded data, for example on insert, value is never assigned and stays Nothing, so
      ' a group is included only when its compared cell is not Nothing.
      If loadedData IsNot Nothing Then
        ' A LoadedColumn of zero or below is compared as Nothing.
        If p.LoadedColumn > 0 Then
          value = If(Me.InverseArray, loadedData(p.LoadedColumn, loadedRow), loadedData(loadedRow, p.LoadedColumn))
        Else
          value = Nothing
        End If
      End If

      ' InverseArray switches both arrays to (column, row) indexing.
      If Not Object.Equals(If(Me.InverseArray, tableData(p.TableColumn, tableRow), tableData(tableRow, p.TableColumn)), value) Then
        Dim query As String = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, parameters, Me.SerializeRowAsObject)
        sb.Append(c)
        sb.Append(query)
        c = ","c
      End If
    Next
    ' When no group changed, the opening bracket is still written, so the row ends with an empty
    ' [] array.
    If c = "["c Then
      sb.Append(c)
    End If
    sb.Append("]"c)
    sb.Append(json(json.Length - 1))

    Return sb.ToString()
  End Function

  Friend Shared Function GetValue(
      ByVal server As DbServer,
      ByVal isSqlCode As Boolean,
      ByVal p As DbQueryBuilderParameter,
      ByVal tableColumns As Generic.IDictionary(Of String, Integer),
      ByVal tableColumnTypes As Generic.IDictionary(Of Integer, DbExcelType),
      ByVal loadedColumns As Generic.IDictionary(Of String, Integer),
      ByVal loadedColumnTypes As Generic.IDictionary(Of Integer, DbExcelType),
      ByVal values As Generic.IDictionary(Of String, Object),
      ByRef rowAsObject As Boolean) As String

    ' Bind has to run first so TableColumn and the output delegate reflect the current column maps
    ' and values.
    p.Bind(tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values)

    Dim value As Object = Nothing
    ' Codes -9 to -7 build a header object from the JSON-encoded savetodb::table_name value, and
    ' codes -8 and -9 also set rowAsObject for the caller. Code -1 returns CommonSQLValue, and any
    ' other column uses the parameter's own output value.
    Select Case p.TableColumn
      Case -9 To -7
        rowAsObject = (p.TableColumn = -8 OrElse p.TableColumn = -9)
        ' A missing table name key leaves value Nothing, and it is passed to JsonEncode as a null
        ' string.
        If Not values.TryGetValue("savetodb::table_name", value) Then value = Nothing
        Dim table_name As String = DbQueryBuilderJsonHelper.JsonEncode(CStr(value))
        table_name = QuoteSpecialCharacter(server, table_name, isSqlCode)
        Dim output As String = "{""table_name"":" & table_name & ",""actions"":{===xxx===}}"
        value = p.GetOutputValue.Invoke(output, Nothing)
      Case -1
        value = p.CommonSQLValue
      Case Else
        value = p.GetOutputValue.Invoke(Nothing, Nothing)
    End Select

    Return CStr(value)
  End Function

  ''' <summary>
  ''' Applies the same backslash escaping as the row converters, plus quote doubling for Snowflake
  ''' code; every other server gets the value unchanged.
  ''' </summary>
  Private Shared Function QuoteSpecialCharacter(ByVal server As DbServer, ByVal value As String, ByVal isSqlCode As Boolean) As String

    Select Case server.ServerType
      Case DbServerType.MySQL
        value = value.Replace("\", "\\")
      Case DbServerType.Snowflake
        If isSqlCode Then
          value = value.Replace("\", "\\\\").Replace("'", "''")
        Else
          value = value.Replace("\", "\\")
        End If
    End Select

    Return value
  End Function

End Class
End Namespace
