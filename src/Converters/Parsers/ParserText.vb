' Reads fixed-width text into a two-dimensional Object array indexed as (column, row), with row 0
' holding the names. Columns are split at character positions that hold a space in every line.
' ReadData splits the text into non-empty lines, GetColumns finds the column bounds, and FillArray
' cuts every line at those bounds, detecting or defaulting the row-number and header flags as it
' goes. When no header setting was given, FixNoHeaders decides after three rows whether the first
' line held names or data. No paging is done: the next URL is always Nothing.
Option Strict On
Imports System.Globalization
Imports System.Linq

Namespace Converters.Parsers

    ''' <summary>
    ''' Start and Length are character positions within each line; GetColumns sets them and
    ''' FillArray cuts every line with them.
    ''' </summary>
    Friend Class TextColumn

        Public Property Name As String
        Public Property Start As Integer
        Public Property Length As Integer

    End Class

    Friend Class ParserText
        Implements IParser

        ''' <summary>
        ''' An unset nullable flag means not given. FillArray gives a value to those still unset,
        ''' except that a first column named _RowNum or # forces HasRowNum and FirstRowHasNames to
        ''' True.
        ''' </summary>
        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        ''' <summary>
        ''' ParserUtils.SetParserValues sets FirstRow to 1, then takes any values found in the
        ''' dictionary.
        ''' </summary>
        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
        End Sub

        ''' <summary>
        ''' Any non-empty text is accepted; its content is not inspected.
        ''' </summary>
        Friend Shared Function IsText(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Return True
        End Function

        Friend Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            Return "Not implemented"
        End Function

        ''' <summary>
        ''' ReadData sets this on each ParseText call, so it describes the columns of the last text
        ''' parsed.
        ''' </summary>
        Friend Property Columns As IList(Of TextColumn)

        Friend Sub ParseText(
            ByVal text As String,
            ByRef arr As Object(,),
            ByRef nextUrl As String
        ) Implements IParser.ParseText
            ReadData(text, arr, Columns)
            nextUrl = Nothing
        End Sub

        Friend Shared Function GetColumns(ByVal text As String) As IList(Of TextColumn)
            ' Splits on each character of Environment.NewLine and drops empty entries, so blank
            ' lines are skipped and a CR LF pair gives one break.
            Return GetColumns(text.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        End Function

        Friend Shared Function GetColumns(ByVal lines As String()) As IList(Of TextColumn)
            If lines Is Nothing OrElse lines.Length = 0 Then Return {}
            ' Candidate separators are the space positions of the first line; each later line
            ' removes those where it has another character.
            Dim cols As New HashSet(Of Integer)
            Dim line As String = lines(0)
            Dim lenFirst As Integer = line.Length - 1
            '* Assume that no value spans over the first line
            For ix As Integer = 0 To lenFirst
                If CStr(line.Chars(ix)) = " " Then cols.Add(ix)
            Next

            For row As Integer = 1 To lines.Length - 1
                line = lines(row)
                For Each c As Integer In cols.ToArray
                    ' A line that ends at or before c does not remove c; the check of this line
                    ' stops here.
                    If line.Length <= c Then
                        Exit For
                    End If
                    If CStr(line.Chars(c)) <> " " Then
                        cols.Remove(c)
                    End If
                Next
            Next
            Dim result As New List(Of TextColumn)
            Dim startCol As Integer = 0
            Dim ics As New List(Of Integer)(cols.ToArray)
            ics.Sort()
            For ix As Integer = ics.Count - 1 To 0 Step -1
                If ics(ix) > lines(0).Length Then
                    ics.RemoveAt(ix)
                End If
            Next
            ' The first line's length closes the last column.
            ics.Add(lines(0).Length)
            For Each ec As Integer In ics
                ' A run of spaces gives several adjacent ends, and only one past startCol opens a
                ' column, so the run acts as one separator. For example, header "Name  Age" with
                ' spaces kept at 4 and 5 gives Name (start 0, length 4) and Age (start 5, length
                ' 4).
                If ec > startCol Then
                    Dim colName As String = lines(0).Substring(startCol, ec - startCol).Trim
                    Dim col As New TextColumn With {.Name = colName, .Start = startCol, .Length = ec - startCol}
                    result.Add(col)
                    startCol = ec + 1
                End If
            Next
            ' Working backwards, a column with a blank header is merged into the one on its left,
            ' its length plus the separator added. The first column is never merged.
            For ix As Integer = result.Count - 1 To 1 Step -1
                Dim col As TextColumn = result(ix)
                If String.IsNullOrEmpty(col.Name) Then
                    result(ix - 1).Length += col.Length + 1
                    result.RemoveAt(ix)
                End If
            Next
            GetColumns = result
        End Function

        Friend Sub FillArray(
            ByVal lines As String(),
            ByVal columns As IList(Of TextColumn),
            ByRef arr As Object(,)
        )
            ' Empty lines or columns leave arr as it was passed.
            If lines Is Nothing OrElse lines.Length = 0 Then Exit Sub
            If columns Is Nothing OrElse columns.Count = 0 Then Exit Sub
            ' A first column named _RowNum (any case) or # means the text carries its own row
            ' numbers, which also implies a header line.
            If String.Equals(columns(0).Name, "_RowNum", StringComparison.OrdinalIgnoreCase) _
                                OrElse String.Equals(columns(0).Name, "#", StringComparison.Ordinal) Then
                HasRowNum = True
                FirstRowHasNames = True
                If Not AddRowNum.HasValue Then AddRowNum = True
            Else
                If Not HasRowNum.HasValue Then HasRowNum = False
                If Not AddRowNum.HasValue Then AddRowNum = False
                If Not RowNumBase.HasValue Then RowNumBase = 0
            End If

            '* Resize arr
            Dim lenRows As Integer = lines.Length
            ' The column count shifts by the same amount as columnOffset: plus one for an added
            ' row-number column, minus one when the text's own row-number column is dropped. One
            ' extra row is made only when FirstRowHasNames is explicitly False, to hold the F
            ' names.
            ReDim arr(columns.Count - 1 + If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0)),
                        lenRows - 1 + If(If(FirstRowHasNames, True), 0, 1))
            Dim startCol As Integer = If(HasRowNum AndAlso Not AddRowNum, 1, 0)
            Dim lastCol As Integer = arr.GetUpperBound(0)
            Dim columnOffset As Integer = If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0))
            ' A row number is the array row plus this value. With RowNumBase 1, array row 1 gets
            ' 1; row 0 gets RowNumBase - 1 until it is overwritten with _RowNum.
            Dim firstDataRow As Integer = RowNumBase.GetValueOrDefault() - 1
            Dim fillRowNum As Boolean = AddRowNum.Value AndAlso Not HasRowNum.Value
            Dim startRow As Integer = 0
            If FirstRowHasNames.HasValue AndAlso Not FirstRowHasNames.Value Then
                For c As Integer = startCol To columns.Count - 1
                    arr(c + columnOffset, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", c + 1)
                Next
                startRow += 1
                firstDataRow += 1
            End If

            ' With FirstRowHasNames unset, the header decision waits until rows 0 to 2 are filled;
            ' otherwise -1 never matches a row.
            Dim fixRowAt As Integer = If(FirstRowHasNames.HasValue, -1, 3)

            ' A single column takes each whole trimmed line, and FixNoHeaders is never called on
            ' this path.
            If columns.Count = 1 Then
                If fillRowNum Then
                    For y As Integer = 0 To lines.Length - 1
                        Dim row As Integer = y + startRow
                        arr(0, row) = row + firstDataRow
                        arr(1, row) = lines(y).Trim
                    Next
                Else
                    For row As Integer = 0 To lines.Length - 1
                        arr(0, row + startRow) = lines(row).Trim
                    Next
                End If
            Else
                For y As Integer = 0 To lines.Length - 1
                    Dim row As Integer = y + startRow
                    If row = fixRowAt Then
                        ' Only rows 0 to row - 1 are filled yet. Row numbers follow the array row, so
                        ' the moved first line gets RowNumBase, as the CSV parser gives it.
                        If FixNoHeaders(arr, AddRowNum.Value, row - 1) Then
                            row += 1
                            startRow += 1
                            FirstRowHasNames = False
                        End If
                    End If
                    If fillRowNum Then
                        arr(0, row) = row + firstDataRow
                    End If

                    ' A line ending inside or before a non-last column gives what it has there, or an empty value.
                    For col As Integer = startCol To columns.Count - 2  '* Fill all fields but the last one, which is a special case
                        With columns(col)
                            Dim value As String = If(.Start >= lines(y).Length, "", If(.Length = 0 OrElse .Start + .Length > lines(y).Length, lines(y).Substring(.Start), lines(y).Substring(.Start, .Length)))
                            arr(col + columnOffset, row) = value.Trim
                        End With
                    Next
                    '* Fill last column
                    Dim start As Integer = columns(columns.Count - 1).Start
                    ' The last column runs to the end of each line, so values wider than its
                    ' header stay whole; a line ending before its start leaves the cell Nothing.
                    If start < lines(y).Length Then
                        arr(lastCol, row) = lines(y).Substring(start).Trim
                    End If
                Next
            End If
            If fillRowNum Then
                ' Overwrites the number given to row 0.
                arr(0, 0) = "_RowNum"
            End If
            ' An unset flag becomes True, since the first line was kept as names.
            If Not FirstRowHasNames.HasValue Then FirstRowHasNames = True
        End Sub

        ''' <summary>
        ''' Decides whether row 0 held data rather than names by comparing it with rows 1 to
        ''' lastRow, skipping the row-number column. If at least two columns repeat their row-0
        ''' value in a later row, row 0 is treated as data. One row is added, rows 0 to lastRow move
        ''' down, row 0 gets the F names, and True tells the caller to write one row lower.
        ''' </summary>
        Friend Shared Function FixNoHeaders(ByRef arr As Object(,), ByVal hasRowNum As Boolean, ByVal lastRow As Integer) As Boolean
            Dim numEquals As Integer = 0
            For col As Integer = If(hasRowNum, 1, 0) To arr.GetUpperBound(0)
                For row As Integer = 1 To lastRow
                    ' Each column counts at most once, at its first match.
                    If Object.Equals(arr(col, 0), arr(col, row)) Then
                        numEquals += 1
                        Exit For
                    End If
                Next
            Next
            If numEquals < 2 Then
                '* Values in first line and second line don't match; the first line apparently doesn't contain
                '* titles and the second line it is the first data row.
                Return False
            End If
            '* The first line contains titles, add a synthetic row here to contain this line. Values will be added
            '* later, after the row has been filled
            ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1))
            ' Rows move down bottom first, so nothing is overwritten before it is copied. The
            ' names use the source column position, so they start at F1 when column 0 is skipped.
            For col As Integer = If(hasRowNum, 1, 0) To arr.GetUpperBound(0)
                '* Move all values one line down
                For row As Integer = lastRow To 0 Step -1
                    arr(col, row + 1) = arr(col, row)
                Next
                '* The new row will be a value row and the existing values will be named as Fn
                arr(col, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", col + If(hasRowNum, 0, 1))
            Next
            ' Column 0 was not moved, so the added row has no number yet; it gets one more than
            ' the row above it.
            If hasRowNum Then
                '* Row numbers are assigned, compute correct row number (it has been overridden)
                arr(0, lastRow + 1) = CInt(arr(0, lastRow)) + 1
            End If
            Return True
        End Function

        Friend Sub ReadData(
            ByVal text As String,
            ByRef arr As Object(,),
            ByRef columns As IList(Of TextColumn)
        )
            ' Empty text gives Nothing rather than an empty array.
            If String.IsNullOrEmpty(text) Then
                arr = Nothing
                Exit Sub
            End If

            Dim lines As String() = text.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' ParseText passes its Columns property here ByRef, so the columns found are stored
            ' there.
            columns = GetColumns(lines)
            FillArray(lines, columns, arr)
        End Sub

        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            nextUrl = Nothing
        End Sub

    End Class

End Namespace
