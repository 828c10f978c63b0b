Namespace QueryBuilders
''' <summary>
'''  Class that contains information about a table column. Used to pass column information
''' </summary>
Friend Class DbCreateTableFieldInfo
  Implements IDbCreateTableFieldInfo
  ''' <summary>
  ''' Type name
  ''' </summary>
  Public Property DataType As String Implements IDbCreateTableFieldInfo.DataType
  ''' <summary>
  ''' Column name
  ''' </summary>
  Public Property FieldName As String Implements IDbCreateTableFieldInfo.FieldName
  ''' <summary>
  ''' Is an identity column?
  ''' </summary>
  Public Property IsIdentity As Boolean Implements IDbCreateTableFieldInfo.IsIdentity
  ''' <summary>
  ''' Is a Primary Key?
  ''' </summary>
  Public Property IsPrimaryKey As Boolean Implements IDbCreateTableFieldInfo.IsPrimaryKey
  ''' <summary>
  ''' Is a RowGuid (SqlServer)
  ''' </summary>
  Public Property IsRowGuidCol As Boolean Implements IDbCreateTableFieldInfo.IsRowGuidCol
  ''' <summary>
  ''' .net Type
  ''' </summary>
  Public Property SystemType As Type

  ''' <summary>
  ''' String representation of the column
  ''' </summary>
  ''' <returns>Column name</returns>
  Public Overrides Function ToString() As String
    ' Returns only the column name, without type or flags. The result is Nothing when FieldName
    ' was never set.
    Return Me.FieldName
  End Function

End Class
End Namespace
