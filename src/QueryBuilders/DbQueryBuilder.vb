' Picks and builds the table-level query builder for a database object, or returns Nothing for
' object types it does not handle. Tables and views get a merge builder or a save builder.
' Routines and SQL code get a procedure table builder that wraps a single row builder. The
' Try/Finally hands the new builder to the caller only when every step succeeds; if a later step
' throws, the builder is disposed before the exception leaves.
Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Friend NotInheritable Class DbQueryBuilder
  ''' <summary>
  ''' Private constructor, so the class is reached only through its shared factory.
  ''' </summary>
  Private Sub New()

  End Sub

  Friend Shared Function GetQueryBuilder(ByVal provider As DbProvider,
                                         ByVal objectInfo As IDbObjectInfo,
                                         ByVal fields As Generic.IEnumerable(Of IDbQueryBuilderField),
                                         ByVal parameters As Generic.IEnumerable(Of IDbQueryBuilderField),
                                         ByVal commandValues As Generic.IDictionary(Of String, Object),
                                         ByVal fieldColumns As Generic.IDictionary(Of String, Integer),
                                         ByVal merge As Boolean, ByVal hasHeaders As Boolean, ByVal insertIdentity As Boolean,
                                         ByVal insertNulls As Boolean,
                                         ByVal groupSize As Integer,
                                         ByVal culture As Globalization.CultureInfo) As IDbQueryBuilderTable

    Dim builder As IDbQueryBuilderTable = Nothing
    Dim rowBuilder As IDbQueryBuilderRow
    Dim server As DbServer = provider.Server

    Try
      If objectInfo.ObjectType.IsTableOrView Then
        ' Both builders quote the name themselves, so a quoted name would be quoted twice.
        Dim tableName As String = server.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName)
        ' The merge builder takes schema and name separately, while the save builder receives the
        ' combined name from GetQueryObject.
        If merge Then
          builder = New DbQueryBuilderTableMerge(server, objectInfo.ObjectSchema, objectInfo.ObjectName, fields, fieldColumns, commandValues, insertIdentity, culture)
        Else
          builder = New DbQueryBuilderTableSave(server, tableName, fields, fieldColumns, Nothing, commandValues, insertIdentity, culture)
          ' InsertNulls exists only on the save builder, hence the cast; the merge builder never
          ' receives insertNulls.
          CType(builder, DbQueryBuilderTableSave).InsertNulls = insertNulls
        End If

      ElseIf objectInfo.ObjectType.IsRoutine Then
        ' The execute format is looked up by the routine's type name, so different routine types
        ' can use different call templates.
        Dim executeFormat As String = provider.ExecuteFormat(objectInfo.ObjectType.TypeName)
        Dim commandName As String = server.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName)

        rowBuilder = New DbQueryBuilderRowProcedure(server, executeFormat, commandName, parameters, fieldColumns, Nothing, Nothing, Nothing, commandValues, Nothing, hasHeaders, culture)
        builder = New DbQueryBuilderTableProcedures(server, Nothing, rowBuilder, Nothing, Nothing, culture)
      ElseIf objectInfo.ObjectType.IsCode Then
        rowBuilder = New DbQueryBuilderRowSqlCode(server, objectInfo.ObjectCode, fieldColumns, Nothing, Nothing, Nothing, commandValues, Nothing, hasHeaders, culture)
        builder = New DbQueryBuilderTableProcedures(server, Nothing, rowBuilder, Nothing, Nothing, culture)
      Else
        ' Returning here still runs the Finally block, but builder is Nothing, so nothing is
        ' disposed.
        Return Nothing
      End If

      ' Zero or a negative size leaves the builder's own default group size.
      If groupSize > 0 Then
        builder.GroupSize = groupSize
      End If
      Dim result As IDbQueryBuilderTable = builder
      ' Clearing the local before returning stops the Finally block from disposing the builder
      ' handed to the caller.
      builder = Nothing
      Return result

    Finally
      If builder IsNot Nothing Then
        builder.Dispose()
      End If
    End Try

  End Function

End Class
End Namespace
