Namespace QueryBuilders

    Partial Friend Class DbQueryBuilderTableBase

#Region " Row query functions "

        ''' <summary>
        ''' Returns the insert query of a row. A plain builder holds no row template, so it returns
        ''' Nothing and InsertQuery appends nothing; DbQueryBuilderTableSave and
        ''' DbQueryBuilderTableProcedures build the query.
        ''' </summary>
        ''' <param name="tableData">The array with all the data</param>
        ''' <param name="tableRow">The index of the row in tableData</param>
        ''' <param name="row">The index of the current row</param>
        ''' <returns>The query, or Nothing when there is nothing to insert</returns>
        Public Overridable Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String _
                Implements IDbQueryBuilderTable.GetInsertQuery
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the update query of a row. A plain builder holds no row template, so it returns
        ''' Nothing; subclasses build the query.
        ''' </summary>
        ''' <param name="tableData">The array with all the data</param>
        ''' <param name="tableRow">The index of the row in tableData</param>
        ''' <param name="loadedData">The rows loaded in advance, or Nothing</param>
        ''' <param name="loadedRow">The index of the row in loadedData</param>
        ''' <param name="row">The index of the current row</param>
        ''' <returns>The query, or Nothing when there is nothing to update</returns>
        Public Overridable Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the delete query of a row. A plain builder holds no row template, so it returns
        ''' Nothing; subclasses build the query.
        ''' </summary>
        ''' <param name="loadedData">The array holding the row to delete</param>
        ''' <param name="loadedRow">The index of the row in loadedData</param>
        ''' <param name="row">The index of the current row</param>
        ''' <returns>The query, or Nothing when there is nothing to delete</returns>
        Public Overridable Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
