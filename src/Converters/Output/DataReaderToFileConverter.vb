Imports Galtario.Data.DbCore
Imports System.IO
Imports System.Text

Namespace Converters.Output

''' <summary>
''' Converts a DbDataReader object to plain text files.
''' </summary>

Friend Class DataReaderToFileConverter
    Implements IDataReaderConverter


    Public Property ServerType As DbServerType Implements IDataReaderConverter.ServerType

    Friend Property Directory As String
    Friend Property FileNameField As String
    Friend Property FileExtension As String
    '  Specifies the character encoding to be used. 
    Friend Property OutputEncoding As Encoding

    Friend Property Limit As Integer

    Public Property Result As String Implements IDataReaderConverter.Result

    Public Property DetectDatesInStrings As Boolean Implements IDataReaderConverter.DetectDatesInStrings

    Public Property ColumnTypes As IDictionary(Of String, DbTypeEx) = New Dictionary(Of String, DbTypeEx)(4) Implements IDataReaderConverter.ColumnTypes


    Public Sub SetOutputColumns(columns As IList(Of String), aliases As IList(Of String)) Implements IDataReaderConverter.SetOutputColumns
    End Sub

    Public Sub AddValues(values As IList(Of KeyValuePair(Of String, Object))) Implements IDataReaderConverter.AddValues
    End Sub


    Public Sub ConvertDataReader(reader As System.Data.Common.DbDataReader) Implements IDataReaderConverter.ConvertDataReader

        If reader Is Nothing Then Exit Sub

        ' Every result set is handled in turn, starting with the first. Limit and the row count
        ' start again for each one.
        Do
            Me.ConvertDataReaderToText(New DataReaderSource(reader))
        Loop While reader.NextResult()

    End Sub

    Public Sub ConvertArray(data As Object(,), transposed As Boolean) Implements IDataReaderConverter.ConvertArray
        Me.ConvertDataReaderToText(New ArrayDataSource(data, transposed))
    End Sub


    Private Sub ConvertDataReaderToText(reader As IDataSource)

        '  Check that there are enough columns to make the export possible...
        If reader Is Nothing OrElse reader.FieldCount = 0 Then Exit Sub

        '  Exactly two columns are expected: the file name and the content.
        If reader.FieldCount <> 2 Then Exit Sub

        Dim fileNameOrdinal As Integer
        Dim contentOrdinal As Integer

        ' The file name column is found by name, ignoring case. The other column becomes the
        ' content. If neither name matches, the whole result set is skipped. If both match, column
        ' 0 is used for the name.
        If [String].Equals(reader.GetName(0), Me.FileNameField, StringComparison.OrdinalIgnoreCase) Then
            fileNameOrdinal = 0
            contentOrdinal = 1
        ElseIf [String].Equals(reader.GetName(1), Me.FileNameField, StringComparison.OrdinalIgnoreCase) Then
            fileNameOrdinal = 1
            contentOrdinal = 0
        Else
            Exit Sub
        End If

        Dim rowCount As Integer = 0
        Dim fileName As String
        Dim content As String

        Do While reader.Read()

            '  If the FileName column value is null, then do nothing…
            If reader.IsDBNull(fileNameOrdinal) Then Continue Do

            ' FileExtension is appended exactly as given, so it needs its own dot. A Nothing
            ' extension adds nothing.
            fileName = reader.GetValue(fileNameOrdinal).ToString() & Me.FileExtension

            If reader.IsDBNull(contentOrdinal) Then
                content = Nothing
            Else
                content = reader.GetValue(contentOrdinal).ToString()
            End If

            '  Save the record to the specified file, overwriting…
            fileName = Path.Combine(Me.Directory, fileName)
            ' Path.Combine returns the second part when it is rooted, and names may contain "..".
            ' Rows that resolve outside Directory are skipped and do not count toward Limit.
            If Not IsInsideDirectory(Me.Directory, fileName) Then Continue Do
            ' An existing file with the same name is overwritten. Without an output encoding the
            ' file is UTF-8 without a BOM, as the other converters write it.
            File.WriteAllText(fileName, content, If(Me.OutputEncoding, New UTF8Encoding(False)))
            rowCount += 1
            ' Limit counts files written, not rows read.
            If Me.Limit > 0 AndAlso rowCount >= Me.Limit Then Exit Do

        Loop

    End Sub


    Private Shared Function IsInsideDirectory(baseDirectory As String, filePath As String) As Boolean

        ' An empty Directory means the current working directory.
        Dim basePath = Path.GetFullPath(If([String].IsNullOrEmpty(baseDirectory), ".", baseDirectory))
        ' The trailing separator stops "out" from accepting a path like "output/x".
        If Not Path.EndsInDirectorySeparator(basePath) Then basePath &= Path.DirectorySeparatorChar
        Dim fullPath = Path.GetFullPath(filePath)
        ' Paths compare without case on Windows and exactly elsewhere.
        Dim comparison = If(OperatingSystem.IsWindows(), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        ' The directory itself does not count as inside.
        Return fullPath.Length > basePath.Length AndAlso fullPath.StartsWith(basePath, comparison)

    End Function


End Class

End Namespace
