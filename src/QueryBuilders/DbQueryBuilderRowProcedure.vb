Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace QueryBuilders
    ''' <summary>
    ''' Builds one routine call per row. Each parameter takes its value from the row's cell, the
    ''' loaded row, a given value or the row context, as DbQueryBuilderParameter.Bind decides.
    ''' </summary>
    Friend Class DbQueryBuilderRowProcedure
        Implements IDbQueryBuilderRow

        Private ReadOnly Server As DbServer
        Private ReadOnly CommandName As String
        Private ReadOnly ExecuteFormat As String
        Private ReadOnly IsOdbcFormat As Boolean
        Private ReadOnly Parameters As New List(Of DbQueryBuilderParameter)
        Private ReadOnly RowNumberOffset As Integer

        ''' <summary>
        ''' Binds every routine parameter to its data column, loaded column or given value.
        ''' </summary>
        ''' <param name="server">The database server</param>
        ''' <param name="executeFormat">The call format: {0} receives the routine and {1} the parameter list</param>
        ''' <param name="commandName">The routine name, ready for the query</param>
        ''' <param name="parameters">The routine parameters</param>
        ''' <param name="fieldColumns">The data column index of each column name</param>
        ''' <param name="fieldColumnTypes">The type of each data column, or Nothing</param>
        ''' <param name="loadedFieldColumns">The loaded column index of each column name, or Nothing</param>
        ''' <param name="loadedFieldColumnTypes">The type of each loaded column, or Nothing</param>
        ''' <param name="values">The values of parameters that have no column, or Nothing</param>
        ''' <param name="jsonFields">The fields written into JSON value parameters, or Nothing</param>
        ''' <param name="hasHeaders">Whether the first data row holds the column names</param>
        ''' <param name="culture">The culture used to read the cell values</param>
        Public Sub New(ByVal server As DbServer,
                       ByVal executeFormat As String,
                       ByVal commandName As String,
                       ByVal parameters As IEnumerable(Of IDbQueryBuilderField),
                       ByVal fieldColumns As IDictionary(Of String, Integer),
                       ByVal fieldColumnTypes As IDictionary(Of Integer, DbExcelType),
                       ByVal loadedFieldColumns As IDictionary(Of String, Integer),
                       ByVal loadedFieldColumnTypes As IDictionary(Of Integer, DbExcelType),
                       ByVal values As IDictionary(Of String, Object),
                       ByVal jsonFields As IList(Of DbQueryBuilderParameter),
                       ByVal hasHeaders As Boolean,
                       ByVal culture As CultureInfo)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If executeFormat Is Nothing Then Throw New ArgumentNullException(NameOf(executeFormat))
            If commandName Is Nothing Then Throw New ArgumentNullException(NameOf(commandName))
            If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
            If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))

            Me.Server = server
            Me.CommandName = commandName
            ' Each call is ended as the row formats of the table builders are, so calls do not run
            ' together in the script.
            Me.ExecuteFormat = DbServer.FormatBatchCommand(executeFormat)
            Me.Culture = culture
            ' The same offset as DbQueryBuilderJsonCore, so row numbers start at zero either way.
            Me.RowNumberOffset = If(hasHeaders, -1, 0)

            ' As in DbQueryBuilderCommandProcedure, the ODBC {CALL form and SQL Server SELECT
            ' formats take positional arguments without names.
            Dim parameterNameFormat As String = server.ParameterNameFormat
            Me.IsOdbcFormat = (executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0)
            If Me.IsOdbcFormat Then parameterNameFormat = ""
            If server.ServerType = DbServerType.SqlServer AndAlso executeFormat.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                parameterNameFormat = ""
            End If

            For Each p As IDbQueryBuilderField In parameters
                Dim pq As New DbQueryBuilderParameter(server, parameterNameFormat, p)
                pq.JsonFields = jsonFields
                pq.Bind(fieldColumns, fieldColumnTypes, loadedFieldColumns, loadedFieldColumnTypes, values)
                Me.Parameters.Add(pq)
            Next
        End Sub

        Public Property InverseArray As Boolean Implements IDbQueryBuilderRow.InverseArray

        Public Property Culture As CultureInfo Implements IDbQueryBuilderRow.Culture

        ''' <summary>
        ''' Returns the call for one row. Output parameters are left out, except a RefCursor outside
        ''' the ODBC form, which is passed as ":" plus its name, as DbQueryBuilderCommandProcedure
        ''' does.
        ''' </summary>
        Public Function Query(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String Implements IDbQueryBuilderRow.Query
            Dim executeParams As New StringBuilder
            For Each p As DbQueryBuilderParameter In Me.Parameters
                Dim value As String
                If p.IsOutputParameter Then
                    If Me.IsOdbcFormat OrElse p.DataTypeProperties.DbType <> DbTypeEx.RefCursor Then Continue For
                    value = ":" & p.Name
                    If p.ValueFormat IsNot Nothing Then
                        value = String.Format(CultureInfo.InvariantCulture, p.ValueFormat, value)
                    End If
                Else
                    ' GetSqlValue applies the parameter's value format itself.
                    value = p.GetSqlValue(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset)
                    If Me.Server.ServerType = DbServerType.Snowflake AndAlso String.Equals(value, "NULL", StringComparison.Ordinal) Then
                        ' Snowflake resolves overloaded routines by argument type, so a NULL gets the
                        ' declared type.
                        value = "CAST(NULL AS " & p.DataType & ")"
                    End If
                End If
                If executeParams.Length > 0 Then executeParams.Append(", ")
                executeParams.Append(p.SqlName)
                executeParams.Append(value)
            Next
            ' {0} receives the routine name and {1} the parameter list joined by ", ".
            Return String.Format(CultureInfo.InvariantCulture, Me.ExecuteFormat, Me.CommandName, executeParams.ToString())
        End Function

    End Class
End Namespace
