' Builds row-by-row insert, update and delete SQL for saving a table. The constructor prepares the
' three command formats from the server and resolves the field list once. Each Get method then
' passes them with the fields to the DbQueryBuilderRowTable helpers.
Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Friend Class DbQueryBuilderTableSave
    Inherits DbQueryBuilderTableBase

    Private ReadOnly InsertCommandFormat As String
    Private ReadOnly UpdateCommandFormat As String
    Private ReadOnly DeleteCommandFormat As String
    Private ReadOnly Fields As New List(Of DbQueryBuilderField)
    ''' <summary>
    ''' Passed through to every insert and update build.
    ''' </summary>
    Public Property InsertNulls As Boolean
    ''' <summary>
    ''' True when loaded column positions were given; GetDeleteQuery passes the inverse of this
    ''' flag.
    ''' </summary>
    Private ReadOnly HasLoadedData As Boolean

    Public Sub New(ByVal server As DbServer, ByVal queryObject As String, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal culture As CultureInfo)
        MyBase.New(server, server.GetCanonicObject(queryObject), culture)
        If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
        If tableFields Is Nothing Then Throw New ArgumentNullException(NameOf(tableFields))
        If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))
        GetQuerySupported = True
        InsertCommandFormat = DbServer.FormatBatchCommand(server.InsertRowFormat)
        UpdateCommandFormat = DbServer.FormatBatchCommand(server.UpdateRowFormat)
        DeleteCommandFormat = DbServer.FormatBatchCommand(server.DeleteRowFormat)

        HasLoadedData = (loadedFieldColumns IsNot Nothing)
        ' Loaded column positions are passed as given and may be Nothing.
        DbQueryBuilderRowTable.InitializeFields(server, tableFields, fieldColumns, loadedFieldColumns, values, insertIdentity, Fields)

        ' The first identity field decides whether identity values are inserted.
        If insertIdentity Then
            For Each field As DbQueryBuilderField In Fields
                If field.IsIdentity Then
                    HasInsertIdentity = field.IsInsertField
                    Exit For
                End If
            Next
        End If

        For Each field As DbQueryBuilderField In Fields
            ' Any primary key or identity field strips " TOP(1)" from the update and delete
            ' formats, once. A key is taken to match a single row, so the limit is dropped.
            If field.IsPrimaryKey OrElse field.IsIdentity Then
                UpdateCommandFormat = UpdateCommandFormat.Replace(" TOP(1)", "")
                DeleteCommandFormat = DeleteCommandFormat.Replace(" TOP(1)", "")
                Exit For
            End If
        Next
    End Sub

    Public Overrides Function GetInsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) As String
        Return DbQueryBuilderRowTable.BuildInsertQuery(tableData, tableRow, InverseArray, Culture, QueryObject, Fields, InsertCommandFormat, InsertNulls)
    End Function

    Public Overrides Function GetUpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
        If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
        ' Both the insert and update formats are passed, together with the loaded row to compare
        ' against.
        Return DbQueryBuilderRowTable.BuildUpdateQuery(tableData, tableRow, loadedData, loadedRow, InverseArray, Culture, QueryObject, Fields, InsertCommandFormat, UpdateCommandFormat, InsertNulls)
    End Function

    Public Overrides Function GetDeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String
        If loadedData Is Nothing Then Throw New ArgumentNullException(NameOf(loadedData))
        ' Not HasLoadedData is passed, so the delete build knows whether loaded columns were
        ' mapped.
        Return DbQueryBuilderRowTable.BuildDeleteQuery(loadedData, loadedRow, Not HasLoadedData, InverseArray, Culture, QueryObject, Fields, DeleteCommandFormat)
    End Function

End Class
End Namespace
