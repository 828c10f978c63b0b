' Turns the rows of a data source into delimited text: DoConvertDataReader settles the output
' columns and their formats, then AppendHeaders writes one header line and AppendData one line per
' row into a shared StringBuilder, which is then added to Result. String values pass through
' GetStringValue, which escapes quote characters or wraps values that contain the separator. Limit
' and Offset decide which rows are written.
Imports Galtario.Data.DbCore

Namespace Converters.Output

Friend Class DataReaderToCsvConverter
    Inherits DataReaderConverterBase

    Private _Separator As String = ";"

    Public Property Separator() As String
        Get
            Return Me._Separator
        End Get

        Set
            ' The word tab, in any casing, stands for the tab character, so "TAB" stores vbTab;
            ' any other value is stored as given.
            If [String].Equals(value, "tab", StringComparison.OrdinalIgnoreCase) Then
                Me._Separator = vbTab
            Else
                Me._Separator = value
            End If
        End Set
    End Property

    Public Property QuoteChar() As String = """"

    Public Property EscapeChar() As String = """"

    Public Property QuotedColumns As IList(Of String)


    Friend Sub New()

        Me.DefaultDateTimeFormat = "yyyy-MM-dd HH:mm:ss"
        Me.DefaultDateFormat = "yyyy-MM-dd"
        Me.DefaultTimeFormat = "HH:mm:ss"

    End Sub


    Private Protected Overrides Sub DoConvertDataReader(ByVal reader As IDataSource)

        Me.RowNumName = "_RowNum"
        Me.CalculateOutputColumns(reader)

        ' Listed columns, matched by source name without regard to case, are fixed to string
        ' format and marked as detected, so the per-row date detection in AppendData leaves them
        ' as strings.
        If Me.QuotedColumns IsNot Nothing AndAlso Me.QuotedColumns.Count > 0 Then

            Dim quotedColumnNames = New HashSet(Of String)(Me.QuotedColumns, StringComparer.OrdinalIgnoreCase)
            For Each col In Me.OutputColumns

                If quotedColumnNames.Contains(col.SourceColumnName) Then
                    col.FormatType = OutputFormatType.String
                    col.FormatDetected = True
                End If

            Next

        End If

        Me.CalculateOutputFormats(reader, Me.QuoteChar)

        Dim sb = New Text.StringBuilder()

        '  Output headers.
        Me.AppendHeaders(sb)

        '  Output the records.
        Me.AppendData(reader, sb)

        ' Result is extended rather than replaced, so successive conversions accumulate in it.
        Me.Result += sb.ToString()

    End Sub


    Private Sub AppendHeaders(sb As Text.StringBuilder)

        If Me.SkipHeaderOutput OrElse Me.OutputColumns.Count = 0 Then Return

        Dim str2x = Me.QuoteChar & Me.QuoteChar

        For i = 0 To Me.OutputColumns.Count - 1

            '  Double the quote characters in the header.
            Dim str = Me.OutputColumns(i).AliasColumnName
            ' Header names double each quote character, so with the default quote a"b becomes
            ' a""b; EscapeChar plays no part here.
            If Not [String].IsNullOrEmpty(Me.QuoteChar) Then
                str = str.Replace(Me.QuoteChar, str2x)
            End If

            '  Output the header.

            Dim s = String.Format(Me.OutputCulture, Me.OutputColumns(i).Format, str)
            sb.Append(s)

            '  ..and output the separator, even for the last column,
            '  because we haven’t yet added the CRLF.

            sb.Append(Me.Separator)

        Next i


        ' ...and then add the End Of Line CRLF.
        sb.Remove(sb.Length - If(Me.Separator, "").Length, If(Me.Separator, "").Length)
        sb.Append(Me.NewLine)

    End Sub


    Private Function AppendData(ByVal reader As IDataSource, sb As Text.StringBuilder) As Integer

        Dim isLastColumn As Boolean
        Dim value As Object
        Dim formattedText As String

        ' With Limit 10, rowLimit is 11: RowNumber reaches 11 on the eleventh row read, which
        ' exits before writing, so ten rows are written; a Limit of 0 or less sets no practical
        ' bound.
        Dim rowLimit = If(Me.Limit > 0, Me.Limit + 1, Integer.MaxValue - 1)
        Me.RowNumber = 0

        ' The first Offset rows are read and discarded; if the source has fewer rows, the main
        ' loop finds nothing to read.
        For j = 0 To Me.Offset - 1
            If Not reader.Read() Then Exit For
        Next

        While reader.Read()

            Me.RowNumber += 1
            If Me.RowNumber = rowLimit Then Exit While

            For i = 0 To Me.OutputColumns.Count - 1

                ' Unlike the headers, the separator goes before each column except the first, so
                ' no trailing separator has to be removed.
                If i > 0 Then sb.Append(Me.Separator)
                Dim col = Me.OutputColumns(i)

                value = Me.GetReaderValue(reader, col)

                If value IsNot Nothing Then

                    If Not col.FormatDetected Then
                        col.FormatDetected = True
                        If Me.DetectDatesInStrings Then
                            col.FormatType = DetectActualStringFormat(value, col.FormatType)
                        End If
                    End If

                    formattedText = Me.GetValue(value, col, isLastColumn)

                    sb.AppendFormat(Me.OutputCulture, col.Format, formattedText)

                ElseIf col.Format.Length > 3 Then
                    ' A null writes nothing unless the column format is longer than three
                    ' characters; a plain {0} format leaves an empty field.
                    sb.AppendFormat(Me.OutputCulture, col.Format, value)
                End If

            Next

            '  Output the End Of Line CRLF.
            sb.Append(Me.NewLine)

        End While

        Return Me.RowNumber

    End Function


    Private Protected Overrides Function GetStringValue(ByVal value As String) As String

        If Not [String].IsNullOrEmpty(Me.QuoteChar) Then

            ' Each quote character gets EscapeChar in front, so with both defaults a"b becomes
            ' a""b; only when the quote character is empty are values containing the separator
            ' wrapped in double quotes.
            value = value.Replace(Me.QuoteChar, Me.EscapeChar & Me.QuoteChar)

        ElseIf value.IndexOf(Me.Separator, StringComparison.Ordinal) >= 0 Then

            value = """" & value & """"

        End If

        Return value

    End Function


End Class

End Namespace
