' Holds the settings for writing converted output and tracks which columns the current output file
' already has. RequiredColumns is split on OutputSeparator into a list that CheckRequiredColumns
' matches against the header row of a data array. SetOutputColumnsFromFile fills
' CurrentOutputColumns from the first line of an existing output file through GetCsvHeaders. It
' also remembers the file name, so a second call for the same file keeps the cached columns
' instead of reading the file again.
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Converters.Output

    Friend Class OutputParameters

        Public Property OutputDataFormat As OutputDataFormat
        Public Property InputEncoding As Encoding
        Public Property OutputEncoding As Encoding
        Public Property OutputCultureInfo As CultureInfo
        Public Property DateTimeFormat As String
        Public Property DateFormat As String
        Public Property TimeFormat As String
        Public Property OutputSeparator As String
        Public Property QuoteChar As String
        Public Property EscapeChar As String
        Public Property Add As String
        Public Property Append As Boolean
        Public Property AddRowNum As Boolean
        Public Property NoHeaders As Boolean
        Public Property NoRound As Boolean
        Public Property Limit As Integer
        Public Property Offset As Integer
        Public Property Title As String
        Public Property PlaceHolder As String
        Public Property Template As String
        Public Property NoTemplate As Boolean
        Public Property XmlRoot As String
        Public Property XmlRow As String
        Public Property HasRowNumber As Boolean
        Public Property IsSingleTask As Boolean
        Friend QuotedColumns As IList(Of String)
        Private ReadOnly RequiredColumnList As List(Of String)
        Private _RequiredColumns As String
        Private CurrentFileName As String
        Friend ReadOnly CurrentOutputColumns As List(Of String)

        Public Sub New()
            RequiredColumnList = New List(Of String)()
            CurrentOutputColumns = New List(Of String)()
        End Sub

        ''' <summary>
        ''' The split happens only when this property is set, using the OutputSeparator of that
        ''' moment, so OutputSeparator must be assigned first; changing the separator later does not
        ''' split the list again. Empty parts are dropped, so with separator "," the value "A,,B"
        ''' gives the list A, B.
        ''' </summary>
        Public Property RequiredColumns As String
            Get
                Return _RequiredColumns
            End Get
            Set(value As String)
                _RequiredColumns = value
                RequiredColumnList.Clear()
                If Not String.IsNullOrEmpty(value) Then
                    RequiredColumnList.AddRange(value.Split({OutputSeparator}, StringSplitOptions.RemoveEmptyEntries))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Expects the array to hold columns in its first dimension, with each header at index 0 of
        ''' the second. Returns True when no columns are required, or when every required name
        ''' appears among the headers, compared without regard to case; for example, required
        ''' "id,Name" passes against headers ID, NAME, Extra.
        ''' </summary>
        Friend Function CheckRequiredColumns(arr(,) As Object) As Boolean
            If RequiredColumnList.Count > 0 Then
                Dim arrColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To arr.GetLength(0) - 1
                    arrColumns.Add(CStr(arr(i, 0)))
                Next
                For Each columnName As String In RequiredColumnList
                    If Not arrColumns.Contains(columnName) Then
                        Return False
                    End If
                Next
            End If
            Return True
        End Function

        Friend Sub SetOutputColumnsFromFile(fileName As String, fileEncoding As Encoding, separator As String, quoteChar As String, escapeChar As String)
            ' A missing or zero-length file clears the columns but keeps its name, so the file this
            ' run then writes under that name is not read back: Convert records the columns of its
            ' first write instead.
            If Not File.Exists(fileName) OrElse New FileInfo(fileName).Length <= 0 Then
                CurrentOutputColumns.Clear()
            ElseIf Not String.Equals(fileName, CurrentFileName, StringComparison.OrdinalIgnoreCase) Then
                ' The name is compared without regard to case, so a repeat call for the same file
                ' keeps the columns already read.
                GetCsvHeaders(fileName, fileEncoding, separator, quoteChar, escapeChar, CurrentOutputColumns)
            End If
            CurrentFileName = fileName
        End Sub

        ''' <summary>
        ''' Reads only the first line of the file and splits it on the separator, dropping empty
        ''' names. It strips one surrounding pair of quote characters from each name and turns
        ''' escape-plus-quote into a quote; with separator ";" and both quote and escape a double
        ''' quote, the line "A";"B""x" gives A and B"x. Any read error ends the work quietly,
        ''' leaving the headers gathered so far.
        ''' </summary>
        Private Shared Sub GetCsvHeaders(fileName As String, fileEncoding As Encoding, separator As String, quoteChar As String,
                                         escapeChar As String, columns As IList(Of String))
            If String.IsNullOrEmpty(quoteChar) Then
                quoteChar = """"
            End If
            columns.Clear()
            Dim objReader As StreamReader = Nothing
            Try
                If fileEncoding Is Nothing Then
                    objReader = New StreamReader(fileName)
                Else
                    objReader = New StreamReader(fileName, fileEncoding)
                End If
                Dim strHeaders As String = objReader.ReadLine()
                If Not String.IsNullOrEmpty(strHeaders) Then
                    Dim arrColumns As String() = strHeaders.Split({separator}, StringSplitOptions.RemoveEmptyEntries)
                    For Each strColumn As String In arrColumns
                        If Not String.IsNullOrEmpty(quoteChar) Then
                            If strColumn.Length > 1 AndAlso strColumn.StartsWith(quoteChar, StringComparison.Ordinal) AndAlso strColumn.EndsWith(quoteChar, StringComparison.Ordinal) Then
                                strColumn = strColumn.Substring(1, strColumn.Length - 2)
                            End If
                            strColumn = strColumn.Replace(escapeChar & quoteChar, quoteChar)
                        End If
                        columns.Add(strColumn)
                    Next
                End If
            Catch ex As Exception
            Finally
                If objReader IsNot Nothing Then objReader.Close()
            End Try
        End Sub

    End Class

End Namespace
