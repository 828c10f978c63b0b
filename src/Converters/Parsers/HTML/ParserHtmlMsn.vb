' Converts markup whose rows are "<ul>" lists and whose cells are "<li>" items with a title='...'
' attribute into an object array indexed (column, row). ParseText collects one value list per
' list, GetRowValues reads its items, and GetTitleValue extracts the quoted title.
' ParseHtmlContent sizes the array from the first list and the list count. It then writes each
' row's first item as a cleaned name and converts the others with FormatValue.
Imports System.Globalization

Namespace Converters.Parsers.HTML
    Friend NotInheritable Class ParserHtmlMsn
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Unset options get defaults: no row numbers, numbering from 0 when row numbers are on,
        ''' and the first list read as the header row. The array is left untouched when no list is
        ''' found.
        ''' </summary>
        Friend Shared Sub ParseHtmlContent(content As String, ByRef arr As Object(,),
                            ByRef addRowNum As Boolean?, ByRef rowNumBase As Integer?,
                            ByRef firstRowHasNames As Boolean?)
            Dim tables As New List(Of IList(Of Object))
            ParseText(content, tables)
            If tables.Count = 0 Then Exit Sub
            ' The first list fixes the width; longer later lists are cut to it.
            Dim columnCount = tables(0).Count
            Dim rowCount = tables.Count
            If Not addRowNum.HasValue Then addRowNum = False
            If Not addRowNum.HasValue OrElse addRowNum.Value Then
                If Not rowNumBase.HasValue AndAlso addRowNum.HasValue Then
                    rowNumBase = 0
                End If
            End If
            If Not firstRowHasNames.HasValue Then firstRowHasNames = True

            ' One extra column holds row numbers. One extra row is reserved for generated F1,
            ' F2... names when the source has no header row.
            ReDim arr(columnCount - 1 + If(addRowNum.GetValueOrDefault, 1, 0),
                        rowCount - 1 + If(firstRowHasNames.Value, 0, 1))
            ' Zero-based index of starting column of data
            Dim prefixColumnCount = If(addRowNum.GetValueOrDefault, 1, 0)
            ' Start zero-based index counting
            Dim prefixRowCount = rowNumBase.GetValueOrDefault - 1
            ' Start index of data rows
            Dim rowIndex = 0

            If Not firstRowHasNames.GetValueOrDefault(True) Then
                If addRowNum.GetValueOrDefault Then
                    arr(0, 0) = "_RowNum"
                End If
                For c = 0 To columnCount - 1
                    arr(c + prefixColumnCount, 0) = $"F{c + 1}"
                Next c
                rowIndex = 1
            End If

            For r = 0 To tables.Count - 1
                Dim row = tables(r)
                ' Lists with at most one item are skipped, and their array row stays empty.
                If row.Count <= 1 Then
                    Continue For
                End If
                Dim name = FormatName(CStr(row(0)))

                Dim targetRowIndex = r + rowIndex
                If addRowNum.GetValueOrDefault Then
                    ' The number is targetRowIndex + rowNumBase - 1, so array row 1 gets
                    ' rowNumBase in either header mode; with base 0, array row 3 gets 2.
                    arr(0, targetRowIndex) = targetRowIndex + prefixRowCount
                End If
                ' A row without a name keeps its row number but gets no values.
                If String.IsNullOrEmpty(name) Then
                    Continue For
                End If
                arr(prefixColumnCount, targetRowIndex) = name
                For c = 1 To If(row.Count < columnCount, row.Count, columnCount) - 1
                    Dim targetColumnIndex = c + prefixColumnCount
                    Dim value = FormatValue(CStr(row(c)))
                    arr(targetColumnIndex, targetRowIndex) = value
                Next c
            Next r
            ' With a header list, the loop already wrote a number into (0, 0), so the name is set
            ' last to replace it.
            If addRowNum.GetValueOrDefault Then
                arr(0, 0) = "_RowNum"
            End If
        End Sub

        Private Shared Function FormatName(s As String) As String
            If s Is Nothing Then Return Nothing
            ' The two double-space replacements reduce four spaces to one: four become two, then
            ' one.
            Return s.Replace("&#39;", "").Replace("(", "").Replace(")", "").Replace("/", "").Replace("-", "").Replace(":", "").
                        Replace(vbCr, "").Replace(vbLf, "").Replace("  ", " ").Replace("  ", " ")
        End Function

        Private Shared Function FormatValue(s As String) As Object
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If
            Dim dateValue As Date
            Dim numberValue As Double
            Dim intValue As Integer
            ' Integers are tried first, so "1,234" returns the Integer 1234. Values with decimals
            ' or outside Integer range fall through to Double, and "12.5%" becomes 0.125.
            If Integer.TryParse(s, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, intValue) Then
                Return intValue
            ElseIf Double.TryParse(s, NumberStyles.Number,
                                   Globalization.CultureInfo.InvariantCulture, numberValue) Then
                Return numberValue
            ElseIf s.EndsWith("%", StringComparison.Ordinal) AndAlso
                                    Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number,
                                                    Globalization.CultureInfo.InvariantCulture, numberValue) Then
                Return numberValue / 100
            ElseIf String.Equals(s, "NA", StringComparison.Ordinal) Then
                Return Nothing
            ElseIf String.Equals(s, "-", StringComparison.Ordinal) Then
                Return 0
            ElseIf DateTime.TryParseExact(s, {"M/d/yyyy"},
                                          Globalization.CultureInfo.InvariantCulture,
                                          Globalization.DateTimeStyles.NoCurrentDateDefault, dateValue) Then
                Return dateValue
            Else
                Return s
            End If
        End Function

        ''' <summary>
        ''' Each "&lt;ul" search resumes at the previous "&lt;/ul&gt;", and only lists yielding at
        ''' least one item become rows.
        ''' </summary>
        Private Shared Sub ParseText(text As String, table As IList(Of IList(Of Object)))
            Dim openIndex = text.IndexOf("<ul", StringComparison.Ordinal)
            While openIndex >= 0
                Dim closeIndex = text.IndexOf("</ul>", openIndex, StringComparison.Ordinal)
                Dim values = GetRowValues(text.Substring(openIndex, closeIndex - openIndex))
                If values.Count > 0 Then
                    table.Add(values)
                End If
                openIndex = text.IndexOf("<ul", closeIndex, StringComparison.Ordinal)
            End While
        End Sub

        Private Shared Function GetRowValues(text As String) As IList(Of Object)
            Dim result = New List(Of Object)
            Dim openIndex = text.IndexOf("<li", StringComparison.Ordinal)
            ' The segment starts with "<ul", so any "<li" lies past index 0. Items without a title
            ' still add Nothing, which keeps later values in their columns.
            While openIndex > 0
                Dim closeIndex = text.IndexOf("</li>", openIndex, StringComparison.Ordinal)
                Dim value = GetTitleValue(text.Substring(openIndex, closeIndex - openIndex))
                result.Add(value)
                openIndex = text.IndexOf("<li", closeIndex, StringComparison.Ordinal)
            End While
            Return result
        End Function

        Private Shared Function GetTitleValue(text As String) As String
            Dim targetIndex = text.IndexOf("title='", StringComparison.Ordinal)
            If targetIndex < 0 Then
                Return Nothing
            End If
            ' Skips the seven characters of "title='" and returns the text up to the next single
            ' quote.
            targetIndex += 7
            Dim termIndex = text.IndexOf("'"c, targetIndex)
            Return text.Substring(targetIndex, termIndex - targetIndex)
        End Function

    End Class
End Namespace
