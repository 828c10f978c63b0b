' Adapts a DbDataReader to IDataSource by copying each row into an object buffer. Read advances
' the underlying reader and fills the buffer; GetValue and IsDBNull then index into that buffer,
' so they are only valid after a Read that returned True. Column names, type names and types come
' from the DbDataReaderWrapper. The field count is captured once at construction.
Imports System.Data.Common
Imports Galtario.Data.DbCore
Namespace Converters.Output
Friend Class DataReaderSource
    Implements IDataSource
    Private ReadOnly Reader As DbDataReaderWrapper
    ''' <summary>
    ''' Holds the current row. It is reallocated on every Read, so an array taken from an earlier
    ''' row is not overwritten.
    ''' </summary>
    Private Values As Object()
    Private _FieldCount As Integer
    Public Sub New(reader As DbDataReader)
        Me.Reader = New DbDataReaderWrapper(reader)
        Me._FieldCount = reader.FieldCount
        Me.HasHeaders = True
    End Sub
    Public ReadOnly Property FieldCount As Integer Implements IDataSource.FieldCount
        Get
            Return Me._FieldCount
        End Get
    End Property
    Public ReadOnly Property RowCount As Integer Implements IDataSource.RowCount
        Get
            ' Always -1, since the count is not known without consuming the reader.
            Return -1
        End Get
    End Property
    Private _HasHeaders As Boolean
    Public Property HasHeaders As Boolean Implements IDataSource.HasHeaders
        Get
            Return Me._HasHeaders
        End Get
        Set(ByVal value As Boolean)
            Me._HasHeaders = value
        End Set
    End Property
    Public Function Read() As Boolean Implements IDataSource.Read
        ' When the reader is exhausted, Values keeps the last row.
        If Not Me.Reader.Reader.Read Then Return False
        ReDim Me.Values(Me.FieldCount - 1)
        Me.Reader.GetValues(Me.Values)
        Return True
    End Function
    Public Function IsDBNull(i As Integer) As Boolean Implements IDataSource.IsDBNull
        ' A value counts as null both when it is Nothing and when it is DBNull.Value.
        Return Me.Values(i) Is Nothing OrElse System.DBNull.Value.Equals(Me.Values(i))
    End Function
    Public Function GetValue(i As Integer) As Object Implements IDataSource.GetValue
        Return Me.Values(i)
    End Function
    Public Function GetName(i As Integer) As String Implements IDataSource.GetName
        Return Me.Reader.ColumnNames(i)
    End Function
    Public Function GetDataTypeName(i As Integer) As String Implements IDataSource.GetDataTypeName
        Return Me.Reader.DataTypeNames(i)
    End Function
    Public Function GetFieldType(i As Integer) As Type Implements IDataSource.GetFieldType
        Return Me.Reader.DataTypes(i)
    End Function
    Public Function Value(row As Integer, col As Integer) As Object Implements IDataSource.Value
        Throw New NotImplementedException
    End Function
End Class
End Namespace
