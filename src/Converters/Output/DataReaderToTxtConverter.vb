Imports Galtario.Data.DbCore
Imports System.Runtime.InteropServices

Namespace Converters.Output

Friend Class DataReaderToTxtConverter
    Inherits DataReaderConverterBase

    '  Set to True when the line end of a single value output was removed.

    Private IsRemovedLineEnd As Boolean


    Private Protected Overrides Sub DoConvertDataReader(ByVal reader As IDataSource)

        Me.CalculateOutputColumns(reader)
        Me.CalculateOutputFormats(reader, Nothing)

        '  For each column, store its width and alignment.
        Dim columnCount As Integer = Me.OutputColumns.Count
        ' Widths start at the header lengths and grow with each longer value. Every row must be
        ' read before any padding is known.
        Dim widths(columnCount - 1) As Integer
        Dim alignRights(columnCount - 1) As Boolean

        Dim rowNo As Integer = 0

        '  The array size is increased dynamically as we go through the records.
        Dim currentSize = 1000
        ' Row 0 holds the headers and data starts at row 1. When headers are skipped, row 0 stays
        ' empty and GetText does not print it.
        Dim arr(columnCount - 1, currentSize - 1) As String

        If Not Me.SkipHeaderOutput Then
            '  Output the column Headers to the array and calculate
            '  the widths of the columns.
            For col = 0 To columnCount - 1

                arr(col, rowNo) = Me.OutputColumns(col).AliasColumnName
                If Not [String].IsNullOrEmpty(Me.OutputColumns(col).AliasColumnName) Then
                    widths(col) = Me.OutputColumns(col).AliasColumnName.Length
                End If

            Next
        End If

        Dim rowLimit = If(Me.Limit > 0, Me.Limit + 1, Integer.MaxValue - 1)
        Me.RowNumber = 0

        For j = 0 To Me.Offset - 1
            If Not reader.Read() Then Exit For
        Next

        Dim value As Object

        While reader.Read()

            '  If the first entry in the first row is 'FAIL'!, then
            '  the statement failed...
            If Me.RowNumber = 0 AndAlso reader.FieldCount = 1 Then
                Dim s = TryCast(reader.GetValue(0), String)
                If IsFailResult(s) OrElse IsSkipResult(s) Then
                    Throw New ExternalException(s)
                End If
            End If

            Me.RowNumber += 1
            If Me.RowNumber = rowLimit Then Exit While

            rowNo += 1

            '   If the current size of the array has been reached, then
            '   increase the size of the array.
            If rowNo = currentSize Then

                ' ...by 1000 rows.
                currentSize += 1000
                ' ReDim Preserve can resize only the last dimension. That is why rows are the
                ' second index and columns the first.
                ReDim Preserve arr(columnCount - 1, currentSize - 1)

            End If

            '  Fill the row in the array.
            For i = 0 To Me.OutputColumns.Count - 1

                Dim col = Me.OutputColumns(i)

                value = Me.GetReaderValue(reader, col)

                ' A null value leaves the cell as Nothing, which prints as blank padding and does
                ' not change the width.
                If value IsNot Nothing Then
                    If Not col.FormatDetected Then
                        col.FormatDetected = True
                        If Me.DetectDatesInStrings Then
                            col.FormatType = DetectActualStringFormat(value, col.FormatType)
                        End If
                    End If

                    arr(i, rowNo) = Me.GetValue(value, col, alignRights(i))

                    If arr(i, rowNo).Length > widths(i) Then
                        '  This value is longer than the longest value so far, store
                        '  the new width.
                        widths(i) = arr(i, rowNo).Length
                    End If
                End If

            Next

        End While

        ' The count includes row 0.
        Me.Result += Me.GetText(arr, rowNo + 1, widths, alignRights)

    End Sub


    Private Function GetText(arr As Object(,), rowCount As Integer, widths() As Integer, alignRights() As Boolean) As String

        Dim colCount As Integer = arr.GetLength(0)
        ' With no columns, Nothing is returned and Result stays the same.
        If colCount = 0 Then Return Nothing

        Dim columnPrefix(colCount - 1) As String
        For col = 0 To colCount - 1

            If alignRights(col) Then
                ' A right-aligned column of width 7 gets "{0,7}", and a left-aligned one gets
                ' "{0,-7}". Columns are joined by a single space.
                columnPrefix(col) = "{0," & widths(col).ToString("G", OutputCulture) & "}"
            Else
                columnPrefix(col) = "{0,-" & widths(col).ToString("G", OutputCulture) & "}"
            End If

        Next
        ' A left-aligned last column is not padded, so lines have no trailing spaces.
        If Not alignRights(colCount - 1) Then columnPrefix(colCount - 1) = "{0}"


        Dim sb = New Text.StringBuilder()

        If Not Me.SkipHeaderOutput Then
            '  Add the column headers with padding...
            For j = 0 To colCount - 2
                ' Headers are always left-aligned. The last header is padded only when its column
                ' is right-aligned, so it lines up over the values.
                sb.AppendFormat(Me.OutputCulture, "{0,-" & widths(j).ToString("G", OutputCulture) & "}", arr(j, 0))
                sb.Append(" "c)
            Next

            If alignRights(colCount - 1) Then
                sb.AppendFormat(Me.OutputCulture, "{0,-" & widths(colCount - 1).ToString("G", OutputCulture) & "}", arr(colCount - 1, 0))
            Else
                sb.Append(arr(colCount - 1, 0))
            End If

            '  End of the row...
            sb.Append(Me.NewLine)
        End If

        '  Then add the rest of the rows...

        For i = 1 To rowCount - 1

            For j = 0 To colCount - 2
                sb.AppendFormat(Me.OutputCulture, columnPrefix(j), arr(j, i))
                sb.Append(" "c)
            Next
            sb.AppendFormat(Me.OutputCulture, columnPrefix(colCount - 1), arr(colCount - 1, i))

            '  End of the row...
            sb.Append(Me.NewLine)
        Next

        '  A single value without headers in a single task is output
        '  without the line end; the line end is added before the next output.
        If rowCount = 2 AndAlso colCount = 1 AndAlso Me.SkipHeaderOutput AndAlso
                [String].IsNullOrEmpty(Me.Result) AndAlso sb.Length > 1 _
                AndAlso Me.IsSingleTask Then

            ' A lone value with no header is the first text in Result for a single task. It is
            ' written without its line end. The flag makes the next call put that line end into
            ' Result before adding its own text.
            sb.Remove(sb.Length - NewLine.Length, NewLine.Length)
            Me.IsRemovedLineEnd = True

        ElseIf Me.IsRemovedLineEnd Then
            ' The line end held back by the previous call is restored here, before this output is
            ' appended.
            Me.Result += Me.NewLine
            Me.IsRemovedLineEnd = False

        End If

        Return sb.ToString()

    End Function


    Private Shared Function IsSkipResult(s As String) As Boolean
        '  $Thread.CurrentThread.CurrentCulture.CompareInfo.IndexOf() does not
        '  work properly with string arguments containing zero-char.
        Return Not [String].IsNullOrEmpty(s) AndAlso (
            s.StartsWith("skip", StringComparison.OrdinalIgnoreCase) OrElse
            s.EndsWith("skipped", StringComparison.OrdinalIgnoreCase))
    End Function


    ''' <summary>
    ''' Matching is ordinal and ignores case. For example, "Failure" and "Task failed" both match.
    ''' Null or empty text never matches.
    ''' </summary>
    Private Shared Function IsFailResult(s As String) As Boolean

        '  $Thread.CurrentThread.CurrentCulture.CompareInfo.IndexOf() does not
        '  work properly with string arguments containing zero-char.
        Return Not [String].IsNullOrEmpty(s) AndAlso (
            s.StartsWith("fail", StringComparison.OrdinalIgnoreCase) OrElse
            s.EndsWith("failed", StringComparison.OrdinalIgnoreCase))

    End Function


End Class

End Namespace
