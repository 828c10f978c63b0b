' Presents a two-dimensional Object array as an IDataSource, with the first row (or the first
' column when transposed) holding field names and the rest read one row at a time. The constructor
' picks one of four name and value accessor pairs from the orientation and the lower bound, and
' every read goes through those delegates. CurrentRow is the only changing state; it starts on the
' names row, so the first Read lands on the first data row.
Imports System.Data.Common

Namespace Converters.Output

Friend Class ArrayDataSource

    Implements IDataSource

    Private ReadOnly SourceData As Object(,)
    ''' <summary>
    ''' Lower bound of dimension 0. It is also used as the start of dimension 1 in transposed mode
    ''' and as the index of the names row or column, so both dimensions should share this bound.
    ''' </summary>
    Private ReadOnly Offset As Integer
    Private ReadOnly LastRow As Integer
    Private CurrentRow As Integer
    Private ReadOnly GetNameFunc As Func(Of Integer, String)
    Private ReadOnly GetValueFunc As Func(Of Integer, Integer, Object)

    Public Sub New(data As Object(,), transposed As Boolean)
        If data Is Nothing Then
            Throw New ArgumentNullException(NameOf(data))
        End If
        Me.SourceData = data
        Me.Offset = data.GetLowerBound(0)
        Me.CurrentRow = Me.Offset
        ' Example: a 1-based array (1 To 3, 1 To 2), not transposed, gives RowCount 3 and
        ' FieldCount 2, takes names from (1,1) and (1,2), and Read visits rows 2 and 3, so
        ' RowCount includes the names row.
        If transposed Then
            _RowCount = data.GetUpperBound(1) - data.GetLowerBound(1) + 1
            _FieldCount = data.GetUpperBound(0) - data.GetLowerBound(0) + 1
            Me.LastRow = data.GetUpperBound(1)
            If Me.Offset = 0 Then
                GetNameFunc = AddressOf GetNameT0
                GetValueFunc = AddressOf GetValueT0
            Else
                GetNameFunc = AddressOf GetNameT1
                GetValueFunc = AddressOf GetValueT1
            End If
        Else
            _RowCount = data.GetUpperBound(0) - data.GetLowerBound(0) + 1
            _FieldCount = data.GetUpperBound(1) - data.GetLowerBound(1) + 1
            Me.LastRow = data.GetUpperBound(0)
            ' With a non-zero lower bound, callers still pass 0-based field indexes, so the
            ' accessors ending in 1 add 1 to reach the array column.
            If Me.Offset = 0 Then
                GetNameFunc = AddressOf GetName0
                GetValueFunc = AddressOf GetValue0
            Else
                GetNameFunc = AddressOf GetName1
                GetValueFunc = AddressOf GetValue1
            End If
        End If
    End Sub

    Private ReadOnly _FieldCount As Integer

    Public ReadOnly Property FieldCount As Integer Implements IDataSource.FieldCount
        Get
            Return _FieldCount
        End Get
    End Property

    Private ReadOnly _RowCount As Integer

    Public ReadOnly Property RowCount As Integer Implements IDataSource.RowCount
        Get
            Return _RowCount
        End Get
    End Property

    Public Property HasHeaders As Boolean = True Implements IDataSource.HasHeaders

    ''' <summary>
    ''' CurrentRow stays at LastRow once reached, so repeated calls keep returning False; with only
    ''' a names row, the first call already returns False.
    ''' </summary>
    Public Function Read() As Boolean Implements IDataSource.Read
        If CurrentRow = LastRow Then
            Return False
        Else
            CurrentRow += 1
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only Nothing counts as null here; DBNull.Value elements are not reported as null.
    ''' </summary>
    Public Function IsDBNull(i As Integer) As Boolean Implements IDataSource.IsDBNull
        Return GetValue(i) Is Nothing
    End Function

    Public Function GetValue(i As Integer) As Object Implements IDataSource.GetValue
        Return GetValueFunc(CurrentRow, i)
    End Function

    Public Function GetName(i As Integer) As String Implements IDataSource.GetName
        Return GetNameFunc(i)
    End Function

    Public Function GetDataTypeName(i As Integer) As String Implements IDataSource.GetDataTypeName
        Return Nothing
    End Function

    Public Function GetFieldType(i As Integer) As Type Implements IDataSource.GetFieldType
        Return Nothing
    End Function

    ''' <summary>
    ''' Ignores CurrentRow; row is shifted by Offset, so row 0 is the names row and row 1 is the
    ''' first data row.
    ''' </summary>
    Public Function Value(row As Integer, col As Integer) As Object Implements IDataSource.Value
        Return GetValueFunc(row + Offset, col)
    End Function

    Public Function GetValue0(row As Integer, col As Integer) As Object
        Return SourceData(row, col)
    End Function

    Public Function GetValue1(row As Integer, col As Integer) As Object
        Return SourceData(row, col + 1)
    End Function

    Public Function GetValueT0(row As Integer, col As Integer) As Object
        Return SourceData(col, row)
    End Function

    Public Function GetValueT1(row As Integer, col As Integer) As Object
        Return SourceData(col + 1, row)
    End Function

    Private Function GetName0(i As Integer) As String
        Return CStr(SourceData(Offset, i))
    End Function

    Private Function GetName1(i As Integer) As String
        Return CStr(SourceData(Offset, i + 1))
    End Function

    Private Function GetNameT0(i As Integer) As String
        Return CStr(SourceData(i, Offset))
    End Function

    Private Function GetNameT1(i As Integer) As String
        Return CStr(SourceData(i + 1, Offset))
    End Function

End Class

End Namespace
