Option Strict On
Imports System.Globalization
Imports System.Xml
Imports System.Linq
Imports System.IO

Namespace Converters.Parsers

    Friend NotInheritable Class ParserRowValues
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Leaves arr as passed when the text is not well-formed XML. Every key starts with the
        ''' root element's local name.
        ''' </summary>
        Friend Shared Sub ParseXmlValues(
            ByVal text As String,
            ByRef arr As Object(,),
            ByVal rootPath As String
        )
            Dim doc As New XmlDocument
            Try
                doc.LoadXml(text)
            Catch ex As XmlException
                Exit Sub
            End Try

            Dim e As XmlElement = doc.DocumentElement()
            Dim keys As New List(Of String)
            Dim values As New List(Of Object)
            ReadNode(e, e.LocalName, keys, values)
            AddOutputValues(keys, values, arr, rootPath)
        End Sub

        ''' <summary>
        ''' Flattens a node into parallel key/value lists with dotted paths. For example, &lt;r
        ''' a="1"&gt;&lt;b&gt;x&lt;/b&gt;&lt;b&gt;y&lt;/b&gt;&lt;/r&gt; yields r.#a=1, r.b.0=x and
        ''' r.b.1=y.
        ''' </summary>
        Private Shared Sub ReadNode(
            ByVal e As XmlNode,
            ByVal parent As String,
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object)
        )
            If e Is Nothing Then Exit Sub
            If Not e.Attributes Is Nothing Then
                For Each a As XmlAttribute In e.Attributes
                    keys.Add(parent & ".#" & a.LocalName)
                    values.Add(a.Value)
                Next
            End If
            If e.HasChildNodes Then
                Dim ix As Integer = 0
                For Each x As XmlNode In e.ChildNodes
                    ' A child counts as an array item only when an adjacent sibling has the same
                    ' name. ix is shared by every repeated group under one parent, so a second
                    ' group continues the first group's numbering.
                    Dim isArray As Boolean = ((Not x.NextSibling Is Nothing) AndAlso (x.NextSibling.Name = x.Name)) _
                                             OrElse ((Not x.PreviousSibling Is Nothing) AndAlso (x.PreviousSibling.Name = x.Name))
                    ' The index suffix is added only for children with content. Empty children go
                    ' in as parent.name with the node's Value, and their attributes are not read.
                    If x.HasChildNodes Then
                        ReadNode(x, parent & "." & x.LocalName _
                                 & If(isArray, String.Format(CultureInfo.InvariantCulture, ".{0}", ix), ""),
                                 keys, values)
                    ElseIf x.Name = "#text" Then
                        ' Text content is stored under the parent's own path, so mixed content
                        ' gives several entries with the same key.
                        keys.Add(parent)
                        values.Add(x.Value)
                    Else
                        keys.Add(parent & "." & x.LocalName)
                        values.Add(x.Value)
                    End If
                    If isArray Then
                        ix += 1
                    End If
                Next
            Else
                ' Reached only for the top node when it has no children, because recursion is
                ' entered only for nodes with content.
                keys.Add(parent)
                values.Add(e.Value)
            End If
        End Sub

        ''' <summary>
        ''' rootPath holds patterns separated by ';' or ','. In each dotted pattern, '*' matches any
        ''' segment and other segments match ignoring case. A key longer than the first pattern it
        ''' matches keeps only the part after that prefix, and every other key is dropped. For
        ''' example, pattern "r.b" turns key "r.b.0" into "0".
        ''' </summary>
        Friend Shared Sub AddOutputValues(
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object),
            ByRef arr As Object(,),
            ByVal rootPath As String
        )
            If keys.Count = 0 Then Exit Sub
            Dim rootPaths As New List(Of IList(Of String))
            ' Adjust root elements if root path has been submitted
            If Not rootPath Is Nothing Then
                Dim path() As String = rootPath.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For ix As Integer = 0 To path.Length - 1
                    rootPaths.Add(path(ix).Split("."c))
                Next
                Dim sa() As String
                ' Walks backwards so that RemoveAt does not shift keys not yet visited.
                For keyIx As Integer = keys.Count - 1 To 0 Step -1
                    Dim keep As Boolean = True
                    sa = keys(keyIx).Split("."c)
                    For rootIx As Integer = 0 To path.Length - 1
                        If rootPaths(rootIx).Count <= sa.Length Then
                            Dim found As Boolean = True
                            For rx As Integer = rootPaths(rootIx).Count - 1 To 0 Step -1
                                If rootPaths(rootIx)(rx) = "*" Then
                                    '* Do nothing, correspondence found
                                ElseIf String.Equals(rootPaths(rootIx)(rx), sa(rx), StringComparison.OrdinalIgnoreCase) Then
                                    '* Do nothing, correspondence found
                                Else
                                    '* Correspondence not found, stop searching
                                    found = False
                                    Exit For
                                End If
                            Next
                            ' A key equal to the pattern has nothing left after the prefix, so it
                            ' is dropped.
                            If found AndAlso sa.Length > rootPaths(rootIx).Count Then
                                Dim k As String = String.Join(".", sa, rootPaths(rootIx).Count, sa.Length - rootPaths(rootIx).Count)
                                keys(keyIx) = k
                                keep = False
                                Exit For
                            End If
                        End If
                    Next
                    ' If rootPath yields no patterns, every key is dropped and arr stays as
                    ' passed.
                    If keep Then
                        keys.RemoveAt(keyIx)
                        values.RemoveAt(keyIx)
                    End If
                Next
            End If
            AddOutputValues(keys, values, arr)
        End Sub

        ''' <summary>
        ''' Builds a 2 x (n+1) array. Slot 0 of the second dimension holds the "Key"/"Value"
        ''' headers, and slot i+1 holds key i and value i. keys and values must be the same length;
        ''' with no keys, arr is left unchanged.
        ''' </summary>
        Friend Shared Sub AddOutputValues(
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object),
            ByRef arr As Object(,)
        )
            If keys.Count = 0 Then Exit Sub
            ReDim arr(1, keys.Count)
            arr(0, 0) = "Key"
            arr(1, 0) = "Value"
            For ix As Integer = 0 To keys.Count - 1
                arr(0, ix + 1) = keys(ix)
                arr(1, ix + 1) = values(ix)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Start is a zero-based character offset. A Length of 0 makes FillArray read to the end of the
    ''' line.
    ''' </summary>
    Friend Class TextColumn

        Public Property Name As String
        Public Property Start As Integer
        Public Property Length As Integer

    End Class

    ''' <summary>
    ''' Nullable options left unset are worked out in FillArray and stay set on the instance for
    ''' later calls.
    ''' </summary>
    Friend Class ParserText
        Implements IParser

        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
        End Sub

        Friend Shared Function IsText(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Return True
        End Function

        Friend Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            Return "Not implemented"
        End Function

        Friend Property Columns As IList(Of TextColumn)

        Friend Sub ParseText(
            ByVal text As String,
            ByRef arr As Object(,),
            ByRef nextUrl As String
        ) Implements IParser.ParseText
            ' Passing Columns ByRef writes the detected columns back into the property, replacing
            ' any set beforehand.
            ReadData(text, arr, Columns)
            ' Text output has no paging.
            nextUrl = Nothing
        End Sub

        Friend Shared Function GetColumns(ByVal text As String) As IList(Of TextColumn)
            ' Splitting on each newline character with RemoveEmptyEntries drops blank lines and
            ' the empty piece between CR and LF. Where NewLine is only LF, CR stays at the end of
            ' each line.
            Return GetColumns(text.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ''' <summary>
        ''' Candidate separators are the space positions of the first line, and a candidate survives
        ''' only if later lines reaching it also have a space there. Runs of separators collapse,
        ''' and the first line's length closes the last column. For example, "Id Name" over "12 Ann"
        ''' gives Id (0, 2) and Name (3, 4).
        ''' </summary>
        Friend Shared Function GetColumns(ByVal lines As String()) As IList(Of TextColumn)
            If lines Is Nothing OrElse lines.Length = 0 Then Return {}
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
            ics.Add(lines(0).Length)
            For Each ec As Integer In ics
                If ec > startCol Then
                    Dim colName As String = lines(0).Substring(startCol, ec - startCol).Trim
                    Dim col As New TextColumn With {.Name = colName, .Start = startCol, .Length = ec - startCol}
                    result.Add(col)
                    startCol = ec + 1
                End If
            Next
            ' A column without a header name is merged into the column on its left, plus one for
            ' the separator. The first column is never merged.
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
            If lines Is Nothing OrElse lines.Length = 0 Then Exit Sub
            If columns Is Nothing OrElse columns.Count = 0 Then Exit Sub
            ' A first column named "_RowNum" (any case) or "#" marks input row numbers. The first
            ' line then always holds names, and AddRowNum defaults to True.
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
            ' Width follows the row-number options: one extra column when numbers are generated,
            ' one fewer when an input number column is dropped. Height gains a row for a synthetic
            ' header unless FirstRowHasNames is True or unset. For example, 3 lines with names
            ' give rows 0 to 2, and without names give rows 0 to 3.
            ReDim arr(columns.Count - 1 + If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0)),
                        lenRows - 1 + If(If(FirstRowHasNames, True), 0, 1))
            Dim startCol As Integer = If(HasRowNum AndAlso Not AddRowNum, 1, 0)
            Dim lastCol As Integer = arr.GetUpperBound(0)
            ' Source column c lands in array column c + columnOffset. Dropped input numbers give
            ' -1 with column 0 skipped, and generated numbers give +1.
            Dim columnOffset As Integer = If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0))
            ' The row number is the array row plus firstDataRow, so with a header line, row 1 gets
            ' RowNumBase.
            Dim firstDataRow As Integer = RowNumBase.GetValueOrDefault() - 1
            Dim fillRowNum As Boolean = AddRowNum.Value AndAlso Not HasRowNum.Value
            Dim startRow As Integer = 0
            ' An explicit False gives F1..Fn names taken from source column positions and moves
            ' the data down one row.
            If FirstRowHasNames.HasValue AndAlso Not FirstRowHasNames.Value Then
                For c As Integer = startCol To columns.Count - 1
                    arr(c + columnOffset, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", c + 1)
                Next
                startRow += 1
                firstDataRow += 1
            End If

            ' Header detection runs only when FirstRowHasNames was never set, and only once array
            ' rows 0 to 2 are filled. The value -1 never matches a row.
            Dim fixRowAt As Integer = If(FirstRowHasNames.HasValue, -1, 3)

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
                    If start < lines(y).Length Then
                        arr(lastCol, row) = lines(y).Substring(start).Trim
                    End If
                Next
            End If
            If fillRowNum Then
                ' Overwrites the number written into the header row.
                arr(0, 0) = "_RowNum"
            End If
            ' Once this is set, later calls on this instance skip header detection.
            If Not FirstRowHasNames.HasValue Then FirstRowHasNames = True
        End Sub

        Friend Shared Function FixNoHeaders(ByRef arr As Object(,), ByVal hasRowNum As Boolean, ByVal lastRow As Integer) As Boolean
            Dim numEquals As Integer = 0
            For col As Integer = If(hasRowNum, 1, 0) To arr.GetUpperBound(0)
                For row As Integer = 1 To lastRow
                    If Object.Equals(arr(col, 0), arr(col, row)) Then
                        numEquals += 1
                        Exit For
                    End If
                Next
            Next
            ' If two or more columns have their first-line value recur somewhere in rows 1 to
            ' lastRow, the first line is treated as data. Fewer matches leave it as the header and
            ' return False.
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
            ' Empty text sets arr to Nothing and leaves columns as passed.
            If String.IsNullOrEmpty(text) Then
                arr = Nothing
                Exit Sub
            End If

            Dim lines As String() = text.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            columns = GetColumns(lines)
            FillArray(lines, columns, arr)
        End Sub

        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            nextUrl = Nothing
        End Sub

    End Class


    Friend NotInheritable Class ParserUtils
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the match of the first value found in list order, not the earliest position in
        ''' s. Comparison ignores case.
        ''' </summary>
        Private Shared Function GetIndexOfAny(
            ByVal s As String,
            ByVal values() As String,
            ByVal startIndex As Integer
        ) As Integer
            For ix As Integer = 0 To values.Length - 1
                Dim pos As Integer = s.IndexOf(values(ix), startIndex, StringComparison.OrdinalIgnoreCase)
                If pos >= 0 Then Return pos
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Advances the start parameter by the page size; for example, "?$skip=20&amp;$top=10"
        ''' becomes "?$skip=30&amp;$top=10". Returns Nothing when there is no query string, when
        ''' either parameter is missing, or when a value is not an integer.
        ''' </summary>
        Public Shared Function GetNextPageUrl(ByVal url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            Dim pos As Integer = url.IndexOf("?"c)
            If pos < 0 Then Return Nothing
            Dim limitPos As Integer = GetIndexOfAny(url, New String() {"$limit=", "$top=", "max-results=", "toIndex="}, pos)
            If limitPos < 0 Then Return Nothing
            Dim startPos As Integer = GetIndexOfAny(url, New String() {"$start=", "$offset=", "$skip=", "start-index=", "fromIndex="}, pos)
            If startPos < 0 Then Return Nothing
            ' Every searched name ends in '=', so this finds the matched parameter's '='.
            Dim p As Integer = url.IndexOf("="c, limitPos)
            Dim f As Integer = url.IndexOf("&"c, p)
            If f = -1 Then f = url.Length
            Dim size As Integer = 0
            If Not Integer.TryParse(url.Substring(p + 1, f - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, size) Then Return Nothing
            p = url.IndexOf("="c, startPos)
            f = url.IndexOf("&"c, p)
            If f = -1 Then f = url.Length
            Dim startIndex As Integer = 0
            If Not Integer.TryParse(url.Substring(p + 1, f - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, startIndex) Then Return Nothing
            startIndex += size
            ' Only the first matched start parameter's value is replaced.
            Return url.Remove(p + 1, f - p - 1).Insert(p + 1, startIndex.ToString("G", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' A missing key or a Nothing value leaves value unchanged.
        ''' </summary>
        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As String)
            Dim o As Object = Nothing
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                value = CStr(o)
            End If
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Integer)
            Dim temp As Nullable(Of Integer) = Nothing
            SetParserValue(parserParameters, name, temp)
            If temp.HasValue Then value = temp.Value
        End Sub

        ''' <summary>
        ''' Integers are taken as they are. Other values go through CStr and an invariant parse, and
        ''' unparseable text leaves value unchanged.
        ''' </summary>
        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Nullable(Of Integer))
            Dim o As Object = Nothing
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                If TypeOf (o) Is Integer Then
                    value = CInt(o)
                Else
                    Dim i As Integer
                    If Integer.TryParse(CStr(o), NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                        value = i
                    End If
                End If
            End If
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Boolean)
            Dim temp As Nullable(Of Boolean) = Nothing
            SetParserValue(parserParameters, name, temp)
            If temp.HasValue Then value = temp.Value
        End Sub

        ''' <summary>
        ''' Integers count as True when nonzero. Text must parse as Boolean, so "1" or "yes" leaves
        ''' value unchanged.
        ''' </summary>
        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Nullable(Of Boolean))
            Dim o As Object = Nothing
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                If TypeOf o Is Boolean Then
                    value = CBool(o)
                ElseIf TypeOf o Is Integer Then
                    value = CInt(o) <> 0
                Else
                    Dim b As Boolean
                    If Boolean.TryParse(CStr(o), b) Then
                        value = b
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' FirstRow is reset to 1 before the parameters are read. With no dictionary, the other
        ''' options keep their values.
        ''' </summary>
        Friend Shared Sub SetParserValues(ByVal parserParameters As IDictionary(Of String, Object), ByVal parser As IParser)
            parser.FirstRow = 1
            If Not parserParameters Is Nothing Then
                SetParserValue(parserParameters, "AddRowNum", parser.AddRowNum)
                SetParserValue(parserParameters, "RowNumBase", parser.RowNumBase)
                SetParserValue(parserParameters, "HasRowNum", parser.HasRowNum)
                SetParserValue(parserParameters, "FirstRow", parser.FirstRow)
                SetParserValue(parserParameters, "FirstRowHasNames", parser.FirstRowHasNames)
            End If
        End Sub

        Friend Shared Function IsUrl(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length < 11 Then Return False '"http://a.aa"
            ' Index 6 is '/' in both prefixes, and index 4 then tells them apart.
            If value(6) <> "/"c _
                OrElse value(0) <> "h"c _
                OrElse value(1) <> "t"c _
                OrElse value(2) <> "t"c _
                OrElse value(3) <> "p"c _
            Then Return False
            If value(4) = "s"c Then
                If value(5) <> ":"c OrElse value(7) <> "/"c Then Return False
            ElseIf value(4) <> ":"c OrElse value(5) <> "/"c Then
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
