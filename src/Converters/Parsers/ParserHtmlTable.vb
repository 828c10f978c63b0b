' Turns HTML text into a two-dimensional Object array. The first index is the column, the second
' is the row, and row 0 holds the column names. ParseText fills in default options and builds an
' HtmlNodeDoc. FindTables then picks the output tables and sets up the header row, either from
' names already in the array or from one chosen table, and AddTableData appends each output
' table's rows. Cells reach their columns through the document's OutputColumnIndexes name map,
' which TryAddTable turns into a per-table list of target columns. GetStandardHtmlTables is a
' separate path that rewrites the parsed tables as plain, indented HTML.
Imports System.Text
Imports Galtario.Data.Converters.Parsers.HTML

Namespace Converters.Parsers

    Friend Class ParserHtmlTable

        ''' <summary>
        ''' arr is both input and output: if it already holds more than one cell, its row 0 names
        ''' are the target columns, otherwise it is replaced. The ByRef options are written back
        ''' with their defaults.
        ''' </summary>
        Friend Shared Sub ParseText(ByVal text As String, ByRef arr(,) As Object,
                                     ByVal tableIndexes As Integer(),
                                     ByRef addRowNum As Boolean?, ByRef rowNumBase As Integer?,
                                     ByRef firstRowHasNames As Boolean?)

            If Not addRowNum.HasValue Then addRowNum = False

            ' rowNumBase gets its default of 0 here only when numbering is on; otherwise it gets 0
            ' once tables are found, so the .Value reads below always have a value.
            If addRowNum Then If Not rowNumBase.HasValue AndAlso addRowNum Then rowNumBase = 0
            If Not firstRowHasNames.HasValue Then firstRowHasNames = True


            Dim doc As New HtmlNodeDoc(text, Not firstRowHasNames.Value)

            ' When FindTables returns False because there are no tables or no requested index
            ' exists, arr is left as it came in.
            If FindTables(doc, arr, tableIndexes, addRowNum.Value) Then
                If Not rowNumBase.HasValue Then rowNumBase = 0
                For Each table In doc.DocTables
                    If table.IsOutput Then
                        AddTableData(arr, table, addRowNum.Value, rowNumBase.Value)
                    End If
                Next
            End If

        End Sub


        Private Shared Sub AddTableData(ByRef arr(,) As Object, table As HtmlNodeTable, addRowNum As Boolean, rowNumBase As Integer)
            If Not table.IsOutput Then Exit Sub

            Dim insertRowIndex As Integer = arr.GetLength(1) - 1   'after adding headers
            ' With only the header row present, the first data row lands at index 1, so its number
            ' is 1 + rowNumBase - 1 = rowNumBase. The array then grows by the data row count plus
            ' one spare row, which the final trim removes.
            Dim adjStartRow As Integer = rowNumBase - 1

            'resize array
            ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1) + table.Rows.Count - table.FirstDataRow)

            Dim numberOfCols = table.OutputIndexes.Count

            'loop through rows
            Dim rowCount As Integer = -1
            For Each row In table.Rows

                rowCount += 1
                ' Rows before FirstDataRow are header rows and take no index.
                If rowCount < table.FirstDataRow Then Continue For

                insertRowIndex += 1

                If addRowNum Then
                    arr(0, insertRowIndex) = insertRowIndex + adjStartRow
                End If


                'loop through columns
                Dim outputIndex As Integer = 0
                Dim cellCount As Integer = 0
                Dim outputIndexOfLastCellWithText As Integer = -1
                ' outputIndex steps by ColSpan, so a cell spanning three columns uses the target
                ' of its first column, and the next cell reads the position three further on.
                ' Positions mapped to -1 are dropped.
                For Each cell In row.Cells

                    Dim value = cell.Value
                    If Not String.IsNullOrEmpty(value) Then
                        Dim index = table.OutputIndexes(outputIndex)
                        If index >= 0 Then
                            arr(index, insertRowIndex) = value
                            cellCount += 1
                            outputIndexOfLastCellWithText = index
                        End If
                    End If

                    outputIndex += cell.ColSpan

                Next

                ' A row with no written cells gives its index back, so the next row overwrites it,
                ' including any row number already set there.
                If cellCount = 0 Then
                    insertRowIndex += -1
                ElseIf cellCount = 1 AndAlso numberOfCols > 3 AndAlso
                    insertRowIndex > 5 AndAlso IsTotalRow(arr, outputIndexOfLastCellWithText, insertRowIndex) Then
                    ' A lone text cell is taken as a total line and cleared, with its row index
                    ' reused. This needs more than three output columns, a row past 5, and only
                    ' numbers, dates or blanks above it from row 2 down.
                    arr(outputIndexOfLastCellWithText, insertRowIndex) = Nothing

                    insertRowIndex += -1

                End If

            Next

            ' The last kept row is dropped too when the first data column holds text above number
            ' or date values from row 2 on.
            If insertRowIndex > 4 AndAlso IsTotalRow(arr, If(addRowNum, 1, 0), insertRowIndex) Then insertRowIndex += -1

            'resize array
            If insertRowIndex < arr.GetLength(1) Then
                ' Sets the upper bound to the last kept row, removing the spare row and every
                ' dropped row.
                ReDim Preserve arr(arr.GetLength(0) - 1, insertRowIndex)
            End If

        End Sub

        ''' <summary>
        ''' Returns True when the cell at rowIndex holds text that parses as neither number nor
        ''' date, and every cell above it down to row 2 parses or is empty. Rows 0 and 1 are not
        ''' checked. Example: rows 2 to 5 holding "12", Nothing, "3.5" and "7", with row 6 holding
        ''' "Total", give True. An empty cell at rowIndex gives False.
        ''' </summary>
        Private Shared Function IsTotalRow(ByVal arr(,) As Object, ByVal valueIndex As Integer, ByVal rowIndex As Integer) As Boolean
            Dim value As Object = arr(valueIndex, rowIndex)
            If TestCanDouble(value) OrElse TestCanDateTime(value) Then
                Return False
            End If

            For r = rowIndex - 1 To 2 Step -1
                If Not TestCanDouble(arr(valueIndex, r)) AndAlso Not TestCanDateTime(arr(valueIndex, r)) Then
                    Return False
                End If
            Next


            Return True
        End Function


        Private Shared Function TestCanDouble(ByVal value As Object) As Boolean
            ' Nothing counts as numeric, so blanks never break a run of numbers and never count as
            ' a total label. Each provider from DataCleaner is tried with NumberStyles.Any, and
            ' the first success wins.
            If value Is Nothing Then Return True
            For Each numFormat In DataCleaner.GetNumberFormats
                Dim d As Double
                If Double.TryParse(CStr(value), Globalization.NumberStyles.Any, numFormat, d) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function TestCanDateTime(ByVal value As Object) As Boolean
            ' Same rule for dates: Item1 is the format provider and Item2 the exact format, and
            ' the first match wins.
            If value Is Nothing Then Return True
            For Each dateFormat In DataCleaner.GetDateFormats
                Dim d As Date
                If Date.TryParseExact(CStr(value), dateFormat.Item2,
                                       dateFormat.Item1, System.Globalization.DateTimeStyles.NoCurrentDateDefault,
                                       d) Then Return True
            Next
            Return False
        End Function

        Private Shared Function FindTables(ByVal doc As HtmlNodeDoc, ByRef arr(,) As Object,
                                           ByVal tableIndexes As Integer(),
                                           ByVal addRowNum As Boolean) As Boolean

            If doc.DocTables.Count = 0 Then Return False

            ' A 1-by-1 array counts as empty, so a lone cell is replaced rather than used as a
            ' header row.
            Dim hasArray As Boolean = arr IsNot Nothing AndAlso (arr.GetLength(0) > 1 OrElse arr.GetLength(1) > 1)

            If hasArray Then SetOutputColumnIndexes(doc, arr)

            ' tableIndexes are 1-based, and zero, negative or too-large values are skipped. The
            ' first valid table supplies the columns when there is no header row yet. Every listed
            ' table is marked for output whether or not its headers match.
            If tableIndexes IsNot Nothing AndAlso tableIndexes.Length > 0 Then
                Dim hasTables As Boolean = False
                For Each tableIndex In tableIndexes
                    If tableIndex > 0 AndAlso tableIndex <= doc.DocTables.Count Then
                        hasTables = True
                        Dim table As HtmlNodeTable = doc.DocTables(tableIndex - 1)
                        table.IsOutput = True

                        If Not hasArray Then
                            AddOutputColumns(doc, arr, table, addRowNum)
                            hasArray = True
                        End If

                        TryAddTable(doc, table)

                    End If
                Next

                Return hasTables

            End If

            ' Without indexes or a header row, the largest table by columns times rows that has no
            ' child tables supplies the columns. For example, 3 by 10 beats 5 by 4 (30 > 20). If
            ' no such table has any cells, table 0 is used.
            If Not hasArray Then
                Dim mainTable As HtmlNodeTable = doc.DocTables(0)
                Dim mainTableSize As Integer = 0
                For Each t In doc.DocTables
                    If t.HasChildTables Then Continue For
                    If t.Columns.Count * t.Rows.Count > mainTableSize Then
                        mainTableSize = t.Columns.Count * t.Rows.Count
                        mainTable = t
                    End If
                Next
                mainTable.IsOutput = True
                AddOutputColumns(doc, arr, mainTable, addRowNum)

            End If

            ' Every table, including ones already chosen, is matched by header names, and any
            ' table with a matching column also becomes output, so alike tables in the page are
            ' merged.
            For Each table In doc.DocTables
                TryAddTable(doc, table)
            Next

            Return True

        End Function

        Private Shared Sub AddOutputColumns(ByVal doc As HtmlNodeDoc, ByRef arr(,) As Object, ByVal table As HtmlNodeTable, addRowNum As Boolean)

            ' Replaces arr with a single header row. With row numbers, column 0 is "_RowNum" and
            ' the table's columns shift right by one.
            ReDim arr(table.Columns.Count - 1 + If(addRowNum, 1, 0), 0)
            If addRowNum Then arr(0, 0) = "_RowNum"

            Dim offset As Integer = If(addRowNum, 1, 0)

            For index = 0 To table.Columns.Count - 1
                Dim index2 As Integer = index + offset
                Dim name As String = table.Columns(index)
                ' Both the raw and the cleaned name map to the same column, so later tables match
                ' either spelling. Row 0 gets the cleaned one, e.g. "Unit Price/Qty." is stored as
                ' "UnitPriceQty".
                doc.OutputColumnIndexes(name) = index2
                name = GetWellFormattedName(name)
                doc.OutputColumnIndexes(name) = index2
                arr(index2, 0) = name
            Next

        End Sub

        Private Shared Function GetWellFormattedName(ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return name
            ' Removes spaces, periods, semicolons, colons, backslashes and slashes. An empty or
            ' Nothing name is returned as is.
            Return String.Join("", name.Split({" "c, "."c, ";"c, ":"c, "\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries))
        End Function

        Private Shared Sub SetOutputColumnIndexes(ByVal doc As HtmlNodeDoc, ByRef arr(,) As Object)
            If arr IsNot Nothing Then
                For i = 0 To arr.GetLength(0) - 1
                    ' Each array column's row 0 text becomes the lookup key for that column's
                    ' index.
                    doc.OutputColumnIndexes(CStr(arr(i, 0))) = i
                Next
            End If
        End Sub


        ''' <summary>
        ''' For table without table Indexes,
        ''' if some columns have header text
        ''' find first with header text that matches Output Column
        ''' or 2nd column with text (could be first column of values, but then output)
        ''' </summary>
        Private Shared Sub TryAddTable(ByVal doc As HtmlNodeDoc, ByVal table As HtmlNodeTable)

            ' OutputIndexes gains one entry per column in order, with -1 for unmatched ones.
            ' AddTableData reads it by column position.
            Dim foundByIndex As Integer = 0
            Dim unMatchedText As Integer = 0

            For Each name In table.Columns
                Dim outputIndex As Integer
                If doc.OutputColumnIndexes.TryGetValue(name, outputIndex) OrElse doc.OutputColumnIndexes.TryGetValue(GetWellFormattedName(name), outputIndex) Then
                    table.OutputIndexes.Add(outputIndex)
                    foundByIndex += 1
                Else
                    table.OutputIndexes.Add(-1)
                    If Not String.IsNullOrEmpty(name) Then
                        unMatchedText += 1
                        ' A second non-empty unmatched header stops the match unless the table is
                        ' already marked for output, so such a table is not marked here and
                        ' OutputIndexes ends shorter than Columns. Empty headers never count as
                        ' unmatched.
                        If unMatchedText > 1 AndAlso Not table.IsOutput Then Exit Sub
                    End If
                End If
            Next

            ' A table with no matching header is left as it was, so a table marked for output
            ' earlier stays so.
            If foundByIndex = 0 Then Exit Sub
            table.IsOutput = True

        End Sub

        ''' <summary>
        ''' Rewrites every parsed table as plain HTML under a "Table N" caption, and returns Nothing
        ''' when the document has no tables.
        ''' </summary>
        Friend Shared Function GetStandardHtmlTables(ByVal text As String) As String

            Dim doc As New HtmlNodeDoc(text, False)
            If doc.Tables Is Nothing Then Return Nothing

            Dim sb As New StringBuilder
            sb.AppendLine("<html>")
            sb.AppendLine("<body>")
            For Each table In doc.Tables
                AddStandardHtmlTable(table, sb, "")
            Next

            sb.AppendLine("</body>")
            sb.AppendLine("</html>")
            Return sb.ToString

        End Function

        Private Shared Sub AddStandardHtmlTable(ByVal table As HtmlNodeTable, ByVal sb As StringBuilder, ByVal tab As String)
            ' Number is 0-based, so table 0 gets the caption "Table 1" and the id "t1". tab
            ' indents nested tables.
            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{1}<p>Table {0}</p>", table.Number + 1, tab)
            sb.AppendLine()
            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{1}<table id=""t{0}"">", table.Number + 1, tab)
            sb.AppendLine()

            If table.Rows IsNot Nothing Then
                Dim defaultCellType = "th" 'header, change to td for later rows
                For Each row In table.Rows
                    sb.Append(tab)
                    sb.AppendLine("  <tr>")

                    If row.Cells IsNot Nothing Then
                        For Each cell In row.Cells
                            sb.Append(tab)
                            sb.Append("    <")
                            sb.Append(defaultCellType)
                            If cell.ColSpan > 1 Then
                                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, " colspan=""{0}""", cell.ColSpan)
                            End If
                            sb.Append(">"c)
                            ' Cells holding child tables render them recursively four spaces
                            ' deeper instead of text. Other cells get HeaderValue.
                            If cell.Tables IsNot Nothing Then 'add child tables
                                sb.AppendLine()
                                For Each t In cell.Tables
                                    AddStandardHtmlTable(t, sb, tab & "    ")
                                Next
                                sb.AppendLine()
                                sb.Append(tab)
                                sb.Append("    ")
                            Else
                                ' add header text
                                sb.Append(cell.HeaderValue)
                            End If
                            sb.Append("</")
                            sb.Append(defaultCellType)
                            sb.AppendLine(">")
                        Next
                        ' The switch to td happens only after a row that has a Cells list, so if
                        ' the first row has none, the next row still uses th.
                        defaultCellType = "td"
                    End If
                    sb.Append(tab)
                    sb.AppendLine("  </tr>")

                Next
            End If
            sb.Append(tab)
            sb.AppendLine("</table>")

        End Sub

    End Class
End Namespace
