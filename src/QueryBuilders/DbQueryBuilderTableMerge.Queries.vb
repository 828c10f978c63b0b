Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Partial Friend Class DbQueryBuilderTableMerge

    ''' <summary>
    ''' Built on the first delete, from the server's delete row format.
    ''' </summary>
    Private DeleteCommandFormat As String

    ''' <summary>
    ''' The preamble belongs to the script that runs first: the update script when it exists,
    ''' since Initialize clears the preamble of the insert script in that case.
    ''' </summary>
    Public Property QueryPreamble As String Implements IDbQueryBuilderTable.QueryPreamble
        Get
            If UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.QueryPreamble
            ElseIf InsertBuilder IsNot Nothing Then
                Return InsertBuilder.QueryPreamble
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.QueryPreamble = value
            ElseIf InsertBuilder IsNot Nothing Then
                InsertBuilder.QueryPreamble = value
            End If
        End Set
    End Property

    Public Property ScriptGroupTerminator As String Implements IDbQueryBuilderTable.ScriptGroupTerminator
        Get
            If InsertBuilder IsNot Nothing Then
                Return InsertBuilder.ScriptGroupTerminator
            ElseIf UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.ScriptGroupTerminator
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            ' Both scripts end up in one, so they share the terminator.
            If InsertBuilder IsNot Nothing Then
                InsertBuilder.ScriptGroupTerminator = value
            End If
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.ScriptGroupTerminator = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The private field Culture holds the value, so the interface member has its own name.
    ''' </summary>
    Private ReadOnly Property Culture1 As CultureInfo Implements IDbQueryBuilderTable.Culture
        Get
            Return Culture
        End Get
    End Property

    ''' <summary>
    ''' Returns the update half of the row's merge, the statement that changes an existing row.
    ''' Nothing is returned without an update script, that is when the table has no full key or
    ''' no column to update.
    ''' </summary>
    Public Function GetUpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
        Dim insertCommand As String = Nothing
        Dim updateCommand As String = Nothing
        GetQueries(tableData, tableRow, insertCommand, updateCommand)
        If UpdateBuilder Is Nothing Then Return Nothing
        Return updateCommand
    End Function

    ''' <summary>
    ''' Appends the update half of the row's merge to the update script. The merge finds the row by
    ''' the key values of tableData, so loadedData and loadedRow are not used.
    ''' </summary>
    Public Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
        If UpdateBuilder Is Nothing Then Return
        UpdateBuilder.AppendCommand(GetUpdateQuery(tableData, tableRow, row))
    End Sub

    ''' <summary>
    ''' Appends a delete of the row found by the merge key. It goes to the script that runs first,
    ''' so the delete precedes the inserts of the same run.
    ''' </summary>
    Public Sub DeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) Implements IDbQueryBuilderTable.DeleteQuery
        Dim builder As DbQueryBuilderTableBase = If(UpdateBuilder, InsertBuilder)
        builder.AppendCommand(GetDeleteQuery(loadedData, loadedRow, row))
    End Sub

    ''' <summary>
    ''' Builds the delete from the where fields, reading the values as the merge does: cells by
    ''' TableColumn, given values from CommonSQLValue and row numbers from the row index. Returns
    ''' Nothing when there is no common column or no where field, so no unfiltered delete is built.
    ''' </summary>
    Private Function GetDeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
        If loadedData Is Nothing Then Throw New ArgumentNullException(NameOf(loadedData))
        If String.IsNullOrEmpty(InsertCommandFormat) Then Return Nothing
        If DeleteCommandFormat Is Nothing Then
            DeleteCommandFormat = DbServer.FormatBatchCommand(Server.DeleteRowFormat)
            ' As in DbQueryBuilderTableSave, a key or identity column identifies one row, so the
            ' TOP(1) limit is dropped.
            For Each field As DbQueryBuilderField In Fields
                If field.IsPrimaryKey OrElse field.IsIdentity Then
                    DeleteCommandFormat = DeleteCommandFormat.Replace(" TOP(1)", "")
                    Exit For
                End If
            Next
        End If
        Dim sbWhere As New StringBuilder
        Dim value As String
        For Each field As DbQueryBuilderField In Fields
            If field.IsSkipField OrElse Not field.IsWhereField Then Continue For
            If field.TableColumn = -2 Then
                value = DbSqlValueHelper.FormatSqlValue(loadedRow - 1, field.DataTypeProperties, True)
            ElseIf field.TableColumn < 0 Then
                value = field.CommonSQLValue
            Else
                Dim cellData As Object = If(InverseArray, loadedData(field.TableColumn, loadedRow), loadedData(loadedRow, field.TableColumn))
                ' The stored text is not known for a long text marker, so the row cannot be
                ' matched.
                If DbQueryBuilderRowTable.IsLongTextValue(cellData) Then Return Nothing
                value = DbSqlValueHelper.FormatSqlValue(cellData, field.DataTypeProperties, field.IsNullable, Culture)
            End If
            If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
            sbWhere.Append(field.SqlName)
            If String.Equals(value, "NULL", StringComparison.Ordinal) Then
                sbWhere.Append(" IS NULL")
            Else
                sbWhere.Append(" = ")
                sbWhere.Append(value)
            End If
        Next
        If sbWhere.Length = 0 Then Return Nothing
        Return String.Format(CultureInfo.InvariantCulture, DeleteCommandFormat, QueryObject, sbWhere.ToString())
    End Function

End Class
End Namespace
