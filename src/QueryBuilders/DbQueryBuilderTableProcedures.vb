' Builds table change scripts by handing each insert, update or delete to one of three row
' objects, each named after a procedure, and keeps their InverseArray setting in step. The base
' builder supplies everything else.
Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Friend Class DbQueryBuilderTableProcedures
    Inherits DbQueryBuilderTableBase

    Private ReadOnly InsertCommand As IDbQueryBuilderRow
    Private ReadOnly UpdateCommand As IDbQueryBuilderRow
    Private ReadOnly DeleteCommand As IDbQueryBuilderRow

    Public Sub New(ByVal server As DbServer, ByVal queryObject As String, ByVal insertProcedure As IDbQueryBuilderRow, ByVal updateProcedure As IDbQueryBuilderRow, ByVal deleteProcedure As IDbQueryBuilderRow, ByVal culture As CultureInfo)
        MyBase.New(server, queryObject, culture)
        GetQuerySupported = True
        InsertCommand = insertProcedure
        UpdateCommand = updateProcedure
        DeleteCommand = deleteProcedure
    End Sub

    Public Overrides Property InverseArray As Boolean
        Get
            ' The getter returns the first present command's setting, checking insert, then
            ' update, then delete, and yields False when none exists. The setter updates every
            ' present command.
            If InsertCommand IsNot Nothing Then
                Return InsertCommand.InverseArray
            ElseIf UpdateCommand IsNot Nothing Then
                Return UpdateCommand.InverseArray
            ElseIf DeleteCommand IsNot Nothing Then
                Return DeleteCommand.InverseArray
            End If
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
            If InsertCommand IsNot Nothing Then
                InsertCommand.InverseArray = value
            End If
            If UpdateCommand IsNot Nothing Then
                UpdateCommand.InverseArray = value
            End If
            If DeleteCommand IsNot Nothing Then
                DeleteCommand.InverseArray = value
            End If
        End Set
    End Property

    Public Overrides Function GetInsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) As String
        ' Inserts pass no loaded data, only the table row.
        Return InsertCommand.Query(tableData, tableRow, Nothing, Nothing, row)
    End Function

    Public Overrides Function GetUpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
        ' Updates pass both the table row and the loaded row, so the command can compare them.
        Return UpdateCommand.Query(tableData, tableRow, loadedData, loadedRow, row)
    End Function

    Public Overrides Function GetDeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
        ' For deletes, the loaded data and its row take the place of the table data, with no
        ' second data set.
        Return DeleteCommand.Query(loadedData, loadedRow, Nothing, Nothing, row)
    End Function

End Class
End Namespace
