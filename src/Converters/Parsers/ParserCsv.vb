' Reads delimited text (comma, doubled comma, semicolon or tab) into a two-dimensional Object
' array indexed as (column, row), with row 0 holding column names. The shared helpers guess the
' separator and whether text looks delimited at all. ReadData drives a CsvReader state stream
' (RowStart, ColumnEnd, RowEnd, FileEnd): it skips rows before FirstRow, takes the next row as
' names, then fills data rows. The nullable row-number and header flags are both inputs and
' outputs, because ReadData writes back what it detected. When header presence is unknown,
' FixNoHeaders may turn the name row into data after three rows.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Converters.Parsers


    Friend Class ParserCsv
        Implements IParser

        ''' <summary>
        ''' Nothing in these nullable flags means unknown; ReadData fills in defaults or detected
        ''' values, so their state after a call differs from before it.
        ''' </summary>
        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow

        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames

        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        ''' <summary>
        ''' When True, values are read through GetUnquotedValue, and columns holding quoted data are
        ''' recorded in QuotedColumns.
        ''' </summary>
        Friend Property Unquote As Boolean = True
        ''' <summary>
        ''' If this is empty when ReadData runs, it is guessed from the text and kept, so later
        ''' calls on the same instance reuse the guess.
        ''' </summary>
        Friend Property ColumnSeparator As String
        Private ReadOnly _QuotedColumns As New List(Of String)
        ''' <summary>
        ''' The same list instance is cleared and refilled by each ReadData call with the names of
        ''' columns that had a quoted data value.
        ''' </summary>
        Friend ReadOnly Property QuotedColumns As List(Of String)
            Get
                Return _QuotedColumns
            End Get
        End Property

        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ' Generic parameter values are applied first, then the CSV-only keys, with
            ' "InputSeparator" going into ColumnSeparator.
            ParserUtils.SetParserValues(parserParameters, Me)

            If parserParameters IsNot Nothing Then
                ParserUtils.SetParserValue(parserParameters, "InputSeparator", ColumnSeparator)
                ParserUtils.SetParserValue(parserParameters, "Unquote", Unquote)
            End If
        End Sub

        ''' <summary>
        ''' A non-null "InputSeparator" parameter is enough to accept any non-empty text; otherwise
        ''' the separator guess must find something.
        ''' </summary>
        Friend Shared Function IsCSV(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            If parserParameters IsNot Nothing Then
                Dim delimiter As Object = Nothing
                If parserParameters.TryGetValue("InputSeparator", delimiter) AndAlso delimiter IsNot Nothing Then
                    Return True
                End If
            End If

            Return (GetColumnSeparator(text) <> vbNullChar)

        End Function

        Friend Shared Function GetHasRowNum(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If
            ' Only the first 15 characters are checked, after trimming and removing double quotes,
            ' so a quoted "_RowNum" header also counts.
            Return text.Substring(0, If(text.Length > 15, 15, text.Length)).Trim().Replace("""", "").StartsWith("_RowNum", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Only the first line is examined. For example, "a,b;c;d" has one comma and two
        ''' semicolons, so ";" is returned.
        ''' </summary>
        Friend Shared Function GetColumnSeparator(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If

            Dim firstRow As String
            Dim position As Integer = text.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            If position < 0 Then
                firstRow = text
            Else
                firstRow = text.Substring(0, position)
            End If
            ' Deleting ",," removes two characters per pair, so equal counts mean every comma is
            ' doubled; "a,,b,,c" gives 4 and 4 and returns ",,".
            Dim cntComa2 As Integer = firstRow.Length - firstRow.Replace(",,", "").Length
            Dim cntComa As Integer = firstRow.Length - firstRow.Replace(",", "").Length
            Dim cntSemi As Integer = firstRow.Length - firstRow.Replace(";", "").Length
            Dim cntTab As Integer = firstRow.Length - firstRow.Replace(ControlChars.Tab, "").Length
            If cntComa2 > 0 AndAlso cntComa2 = cntComa AndAlso cntComa > cntTab AndAlso cntComa > cntSemi Then
                Return ",,"
            ElseIf cntSemi > cntComa AndAlso cntSemi > cntTab Then
                Return ";"
            ElseIf cntComa > cntSemi AndAlso cntComa > cntTab Then
                Return ","
            ElseIf cntTab > cntSemi AndAlso cntTab > cntComa Then
                Return ControlChars.Tab
            ElseIf cntSemi > 0 Then
                Return ";"
            ElseIf firstRow.Length > 2 AndAlso firstRow.StartsWith("""", StringComparison.Ordinal) AndAlso firstRow.EndsWith("""", StringComparison.Ordinal) Then
                Return ","
            End If

            ' vbNullChar is the "no separator" result tested by IsCSV and ParserHTML.IsHtml; empty
            ' text returns Nothing instead.
            Return vbNullChar
        End Function

        Friend Shared Function GetLineSeparator(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If

            ' CRLF is tried first because text containing it also contains CR and LF; the first
            ' match in this order wins, not the first in the text.
            Dim separators() As String = New String() {vbCrLf, vbCr, vbLf}
            For Each separator As String In separators
                If text.IndexOf(separator, StringComparison.Ordinal) >= 0 Then
                    Return separator
                End If
            Next

            Return Nothing
        End Function

        Friend Shared Function GetQuoteChar(ByVal text As String) As Char
            If String.IsNullOrEmpty(text) Then
            End If
            ' The double quote is returned whatever the text holds.
            Return """"c
        End Function

        Friend Overloads Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            Return "Not implemented"
        End Function


        Friend Overloads Sub ParseText(ByVal text As String, ByRef arr(,) As [Object], ByRef nextUrl As String) Implements IParser.ParseText
            ReadData(text, arr)
            ' CSV text has no paging, so nextUrl is always cleared.
            nextUrl = Nothing
        End Sub


        Friend Sub ReadData(ByVal text As String, ByRef arr(,) As [Object])
            If String.IsNullOrEmpty(text) Then
                ' Empty text, or text that ends while rows before FirstRow are skipped, leaves arr
                ' as Nothing.
                arr = Nothing
                Return
            End If

            If String.IsNullOrEmpty(ColumnSeparator) Then
                ColumnSeparator = GetColumnSeparator(text)
            End If
            Dim quoteChar As Char = GetQuoteChar(text)

            Dim reader As New CsvReader(text, ColumnSeparator, quoteChar)
            Dim state As CsvReaderState

            state = reader.ReadNext()
            If FirstRow IsNot Nothing Then
                ' FirstRow is 1-based: each pass reads to RowEnd and then once more to reach the
                ' next row, so FirstRow 3 skips two rows, while Nothing or 1 skips none.
                For y As Integer = 2 To FirstRow.Value Step 1
                    Do Until state = CsvReaderState.RowEnd OrElse state = CsvReaderState.FileEnd
                        state = reader.ReadNext()
                    Loop
                    If state = CsvReaderState.FileEnd Then
                        Exit For
                    End If
                    state = reader.ReadNext()
                Next
            End If
            If state = CsvReaderState.FileEnd Then
                arr = Nothing
                Return
            End If

            ' Find names in the first row
            Dim firstRowNames As New List(Of String)()
            ' Only ColumnEnd states carry a value here; other states are passed over until the row
            ' ends.
            Do Until state = CsvReaderState.RowEnd
                If state = CsvReaderState.ColumnEnd Then
                    Dim value As String = Nothing
                    If Unquote Then
                        reader.GetUnquotedValue(value)
                    Else
                        reader.GetValue(value)
                    End If
                    firstRowNames.Add(value)
                End If
                state = reader.ReadNext()
            Loop

            ' A first name of _RowNum means the file carries its own row numbers and forces the
            ' first row to be names; otherwise unset flags default to no row numbers and base 0.
            If String.Equals(firstRowNames(0), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                ' This file contains a _RowNum column.
                HasRowNum = True
                FirstRowHasNames = True
                If AddRowNum Is Nothing Then
                    AddRowNum = True
                End If
            Else
                If HasRowNum Is Nothing Then
                    HasRowNum = False
                End If
                If AddRowNum Is Nothing Then
                    AddRowNum = False
                End If
                If RowNumBase Is Nothing Then
                    RowNumBase = 0
                End If
            End If

            ' The column offset depends on the two flags. AddRowNum False with HasRowNum True
            ' gives -1, which drops the file's row-number column. AddRowNum True with HasRowNum
            ' False gives +1, which adds a new column 0. One extra row is kept when names are
            ' generated, because the first row then moves to row 1; rows skipped by FirstRow are
            ' left out.
            ReDim arr(firstRowNames.Count - 1 + If(AddRowNum = False, If(HasRowNum, -1, 0), If(HasRowNum = False, 1, 0)), CsvReader.GetRowCount(text, quoteChar) - If(FirstRow Is Nothing, 1, Math.Max(FirstRow.Value, 1)) + If(FirstRowHasNames = False, 1, 0))

            Dim containsQuotes(arr.GetUpperBound(0)) As Boolean
            ' Starting at 1 drops the file's own row-number name when that column is not kept.
            Dim firstIndex As Integer = If(HasRowNum AndAlso Not AddRowNum, 1, 0)
            Dim lastIndex As Integer = arr.GetUpperBound(0)
            Dim offset As Integer = If(AddRowNum = False, If(HasRowNum, -1, 0), If(HasRowNum = False, 1, 0))
            ' A generated number for row r becomes RowNumBase + r - 1, so base 1 gives row 1 the
            ' number 1, and the default base 0 gives it 0.
            Dim rowNumBaseOffset As Integer = If(RowNumBase Is Nothing, 0, CInt(RowNumBase)) - 1
            ' True when a new row-number column 0 is generated (AddRowNum without HasRowNum);
            ' column 0 then gets "_RowNum" and per-row numbers.
            Dim removeRowNum As Boolean = (AddRowNum.Value AndAlso Not HasRowNum.Value)
            Dim iRow As Integer = 0

            ' Only an explicit False generates names: row 0 gets F-names and the first file row
            ' becomes data row 1.
            If FirstRowHasNames IsNot Nothing AndAlso Not FirstRowHasNames.Value Then
                For i As Integer = firstIndex To firstRowNames.Count - 1
                    arr(i + offset, 0) = String.Format(Globalization.CultureInfo.InvariantCulture, "F{0}", i + 1)
                Next
                iRow += 1
                If removeRowNum Then
                    arr(0, iRow) = 1 + rowNumBaseOffset
                End If
            End If

            If removeRowNum Then
                arr(0, 0) = "_RowNum"
            End If
            For i As Integer = firstIndex To firstRowNames.Count - 1
                arr(i + offset, iRow) = firstRowNames(i)
            Next

            ' With header presence unknown, the check runs at the start of the row after row 3, so
            ' FixNoHeaders compares the name row with rows 1 to 3; -1 never matches.
            Dim firstCheckRow As Integer = If(FirstRowHasNames Is Nothing, 3, -1)
            ' Starting at offset - 1 puts the first value in column offset: -1 discards the file's
            ' row number, and 1 leaves column 0 for generated numbers.
            Dim iCol As Integer = offset - 1
            Do Until state = CsvReaderState.FileEnd
                ' Correct any problem created by invalid CSV file.
                If state = CsvReaderState.RowStart Then
                    If iRow = firstCheckRow Then
                        ' The names were moved down a row, so iRow steps past the inserted row,
                        ' and False also stops the default to True at the end.
                        If FixNoHeaders(arr, AddRowNum.Value, iRow) Then
                            iRow += 1
                            FirstRowHasNames = False
                        End If
                    End If
                    iRow += 1
                    iCol = offset - 1
                    If removeRowNum Then
                        arr(0, iRow) = iRow + rowNumBaseOffset
                    End If
                ElseIf state = CsvReaderState.ColumnEnd Then
                    iCol += 1
                    If iCol >= 0 Then
                        Dim value As String = Nothing
                        If Unquote Then
                            If reader.GetUnquotedValue(value) Then
                                ' The index is clamped so values from surplus fields mark the last
                                ' column.
                                containsQuotes(Math.Min(iCol, lastIndex)) = True
                            End If
                        Else
                            reader.GetValue(value)
                        End If
                        If iCol <= lastIndex Then
                            arr(iCol, iRow) = value
                        Else
                            ' Surplus fields join the last column with ColumnSeparator; a row
                            ' "a,b,c,d" under three names puts "c,d" in the last column.
                            arr(lastIndex, iRow) = CStr(arr(lastIndex, iRow)) & ColumnSeparator & value
                        End If
                    End If
                End If
                state = reader.ReadNext()
            Loop

            ' Values of the name row never set a flag, because only the data loop records quoting.
            QuotedColumns.Clear()
            For i As Integer = 0 To containsQuotes.GetUpperBound(0)
                If containsQuotes(i) Then
                    QuotedColumns.Add(CStr(arr(i, 0)))
                End If
            Next

            ' An unknown header that FixNoHeaders did not overturn is recorded as present.
            If FirstRowHasNames Is Nothing Then
                FirstRowHasNames = True
            End If
        End Sub

        ' Returns True if any change was applied
        Friend Shared Function FixNoHeaders(ByRef arr(,) As [Object], ByVal hasRowNum As Boolean, ByVal lastRow As Integer) As Boolean
            ' Columns are counted, not cells: Exit For stops at the first row matching the name,
            ' and two or more matching columns mark the first row as data.
            Dim cntEq As Integer = 0 ' Counts header equals to the column value.
            ' When hasRowNum is True, column 0 holds numbers and is left out of both the
            ' comparison and the shift.
            Dim i0 As Integer = If(hasRowNum, 1, 0)
            For i As Integer = i0 To arr.GetUpperBound(0)
                For j As Integer = 1 To lastRow
                    If Object.Equals(arr(i, 0), arr(i, j)) Then
                        cntEq += 1
                        Exit For
                    End If
                Next
            Next

            If cntEq < 2 Then
                Return False
            End If

            ' ReDim Preserve can resize only the last dimension; the new upper bound equals the
            ' old length, adding one row for the shift.
            ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1))
            For i As Integer = i0 To arr.GetUpperBound(0)
                ' Moving from lastRow upward avoids overwriting rows not yet copied; rows beyond
                ' lastRow are still empty.
                For j As Integer = lastRow To 0 Step -1
                    arr(i, j + 1) = arr(i, j)
                Next
                arr(i, 0) = String.Format(Globalization.CultureInfo.InvariantCulture, "F{0}", i + 1 - i0)
            Next
            If i0 = 1 Then
                ' Column 0 was not shifted, so the new last row gets one more than the previous
                ' row's number.
                arr(0, lastRow + 1) = CInt(arr(0, lastRow)) + 1
            End If
            Return True
        End Function

        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            nextUrl = Nothing
        End Sub
    End Class

End Namespace
