Imports System.Net

Namespace Converters.Parsers.HTML

#Region " HTML DOM "

    Friend MustInherit Class HtmlNode
        Friend Property NodeType As HtmlNodeType
        Friend Property Doc As HtmlNodeDoc
        Friend Property Parent As HtmlNode
        Friend Property StartIndex As Integer
        Friend Property EndIndex As Integer

        Protected Sub New(parent As HtmlNode, startIndex As Integer, nodeType As HtmlNodeType)
            If Not parent Is Nothing Then
                MyClass.Doc = parent.Doc
            End If
            MyClass.Parent = parent
            MyClass.StartIndex = startIndex
            MyClass.NodeType = nodeType
        End Sub

#Region " Open/close nodes "

        ''' <summary>
        ''' Creates a table element as a child of the current node.
        ''' </summary>
        ''' <param name="startIndex">
        ''' Index of the table tag.
        ''' </param>
        ''' <returns>
        ''' The added table element, or an ancestor of the current node if the
        ''' table element has to be closed before opening the new node.
        ''' </returns>
        Friend Function AddTable(startIndex As Integer) As HtmlNode
            ' A table tag met while a table or row is open, but no cell is, becomes a sibling. The
            ' open elements are closed first and the add is retried from the ancestor. Only a
            ' table inside a cell is nested.
            Dim thisNode = Me
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Return Me.CloseTable(startIndex).AddTable(startIndex)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(startIndex).CloseTable(startIndex).AddTable(startIndex)
            End Select

            ' Number is the position among all tables in document order, nested ones included.
            ' DocTables holds every table, while Doc.Tables only gets the top-level ones.
            Dim node = New HtmlNodeTable(Me, startIndex) With {.Number = Me.Doc.DocTables.Count}
            Me.Doc.DocTables.Add(node)
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Dim thisCell = CType(Me, HtmlNodeCell)
                    If thisCell.Tables Is Nothing Then
                        thisCell.Tables = New List(Of HtmlNodeTable)
                    End If
                    thisCell.Tables.Add(node)
                    ' Cells are only created under rows, and rows only under tables, so the
                    ' grandparent of a cell is its table.
                    CType(thisCell.Parent.Parent, HtmlNodeTable).HasChildTables = True
                Case HtmlNodeType.Root
                    CType(thisNode, HtmlNodeDoc).Tables.Add(node)
            End Select
            Return node
        End Function

        ''' <summary>
        ''' Closes the table element.
        ''' </summary> 
        ''' <param name="index">
        ''' If the current node must be closed, then its end index will
        ''' be set to this index.
        ''' </param>
        ''' <returns>
        ''' The ancestor node if this one has been closed; otherwise
        ''' the current node unmodified.
        ''' </returns>
        Friend Function CloseTable(index As Integer) As HtmlNode
            ' Closing from a cell or row first closes those elements, so a missing </td> or </tr>
            ' is tolerated. A stray </table> at the root is ignored.
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(index).CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Table
                    Me.EndIndex = index
                    Return Me.Parent
                Case Else
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Creates a row element as a child of the current node.
        ''' </summary>
        ''' <param name="startIndex">
        ''' Index of the row tag.
        ''' </param>
        ''' <returns>
        ''' The added row element, or an ancestor of the current node if the
        ''' row element has to be closed before opening the new node.
        ''' </returns>
        Friend Function AddRow(startIndex As Integer) As HtmlNode
            ' At the root the row tag is dropped and the current node returned.
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Dim row = New HtmlNodeRow(Me, startIndex)
                    CType(Me, HtmlNodeTable).Rows.Add(row)
                    Return row
                Case HtmlNodeType.Row
                    Return Me.CloseRow(startIndex).AddRow(startIndex)
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(startIndex).CloseRow(startIndex).AddRow(startIndex)
            End Select
            Return Me
        End Function

        ''' <summary>
        ''' Closes the row element.
        ''' </summary> 
        ''' <param name="index">
        ''' If the current node must be closed, then its end index will
        ''' be set to this index.
        ''' </param>
        ''' <returns>
        ''' The ancestor node if this one has been closed; otherwise
        ''' the current node unmodified.
        ''' </returns>
        Friend Function CloseRow(index As Integer) As HtmlNode
            ' MaxColumnCount is only updated here and counts cells, not their colspans. Every path
            ' that closes a row goes through this method.
            Select Case Me.NodeType
                Case HtmlNodeType.Row
                    Me.EndIndex = index
                    Dim row = CType(Me, HtmlNodeRow)
                    Dim table = CType(Me.Parent, HtmlNodeTable)
                    If table.MaxColumnCount < row.Cells.Count Then
                        table.MaxColumnCount = row.Cells.Count
                    End If
                    Return Me.Parent
                Case HtmlNodeType.Cell
                    Me.EndIndex = index
                    Return Me.Parent.CloseRow(index)
            End Select
            Return Me
        End Function

        ''' <summary>
        ''' Creates a cell element as a child of the current node.
        ''' </summary>
        ''' <param name="startIndex">
        ''' Index of the cell tag.
        ''' </param>
        ''' <returns>
        ''' The added cell element, or an ancestor of the current node if the
        ''' cell element has to be closed before opening the new node.
        ''' </returns>
        Friend Function AddCell(startIndex As Integer) As HtmlNode
            Return Me.AddCell(startIndex, False)
        End Function

        ''' <summary>
        ''' Creates a cell element as a child of the current node.
        ''' </summary>
        ''' <param name="startIndex">
        ''' Index of the cell tag.
        ''' </param>
        ''' <param name="isHeader">
        ''' True if this is a header cell.
        ''' </param>
        ''' <returns>
        ''' The added cell element, or an ancestor of the current node if the
        ''' cell element has to be closed before opening the new node.
        ''' </returns>
        Friend Function AddCell(startIndex As Integer, isHeader As Boolean) As HtmlNode
            ' One header cell marks its whole row as a header row.
            Select Case Me.NodeType
                Case HtmlNodeType.Row
                    Dim cell = New HtmlNodeCell(Me, startIndex)
                    If isHeader Then
                        cell.IsHeader = isHeader
                        CType(cell.Parent, HtmlNodeRow).IsHeader = isHeader
                    End If
                    CType(Me, HtmlNodeRow).Cells.Add(cell)
                    Return cell
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(startIndex).AddCell(startIndex, isHeader)
            End Select
            Return Me
        End Function

        ''' <summary>
        ''' Closes the cell element.
        ''' </summary> 
        ''' <param name="index">
        ''' If the current node must be closed, then its end index will
        ''' be set to this index.
        ''' </param>
        ''' <returns>
        ''' The ancestor node if this one has been closed; otherwise
        ''' the current node unmodified.
        ''' </returns>
        Friend Function CloseCell(index As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Me.EndIndex = index
                    Return Me.Parent
            End Select
            Return Me
        End Function

        ''' <summary>
        ''' Closes the doc node, if the given index is after all of
        ''' the child nodes.
        ''' </summary>
        Friend Function CloseDoc(index As Integer) As HtmlNode
            ' Closes whatever is still open at the end of the text, so every node gets an end
            ' index. The root's end index is set to the text length.
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(index).CloseDoc(index)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(index).CloseDoc(index)
                Case HtmlNodeType.Table
                    Select Case Me.Parent.NodeType

                    End Select
                    Return Me.CloseTable(index).CloseDoc(index)
                Case Else
                    Me.EndIndex = index
                    Return Me
            End Select
        End Function

#End Region

#Region " Node value properties "

        Public Overrides Function ToString() As String
            Return Me.Value
        End Function

        Friend ReadOnly Property HeaderValue As String
            Get
                Return GetHeaderValue(Me.Value)
            End Get
        End Property

        ''' <summary>
        ''' Only cells have a value. Other node types return Nothing.
        ''' </summary>
        Friend ReadOnly Property Value As String
            Get
                If Not Me.NodeType = HtmlNodeType.Cell Then
                    Return Nothing
                End If
                Return GetValue(Me.Doc.Text, Me.StartIndex, Me.EndIndex)
            End Get
        End Property

        ''' <summary>
        ''' This is the tag text from "&lt;" up to, but not including, "&gt;". It is Nothing when no
        ''' "&gt;" occurs before the node's end index.
        ''' </summary>
        Friend ReadOnly Property OpenTag As String
            Get
                Dim closeIndex = Me.Doc.Text.IndexOf(">"c, Me.StartIndex)
                If closeIndex < 0 Then
                    Return Nothing
                ElseIf closeIndex > Me.EndIndex Then
                    Return Nothing
                End If
                Return Me.Doc.Text.Substring(Me.StartIndex, closeIndex - Me.StartIndex)
            End Get
        End Property

        ''' <summary>
        ''' Each marker in the list can shorten the value further. Checks run in list order on the
        ''' already-shortened text.
        ''' </summary>
        Private Shared Function GetHeaderValue(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            ' Truncate value at chart icons rendered as un-decoded html.
            Dim closeIndex As Integer
            For Each iconTitleHtml In {"&#xe004;", "&#xe002;", "&#10005;"}
                closeIndex = value.IndexOf(iconTitleHtml, StringComparison.OrdinalIgnoreCase)
                If closeIndex >= 0 Then
                    value = value.Substring(0, closeIndex)
                End If
            Next iconTitleHtml

            Return value.Trim
        End Function

        ''' <summary>
        ''' Joins the text runs between "&gt;" and the next "&lt;" with single spaces, and skips
        ''' runs between adjacent tags. Example: "&lt;td&gt;&lt;b&gt;12&lt;/b&gt; %&lt;/td&gt;"
        ''' gives "12 %". Text of tables nested in the cell is included.
        ''' </summary>
        Private Shared Function GetValue(text As String, startIndex As Integer, endIndex As Integer) As String
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If
            Dim sb = New System.Text.StringBuilder()
            Dim openIndex = text.IndexOf(">"c, startIndex)
            While openIndex > 0 AndAlso openIndex < endIndex
                openIndex += 1
                Dim closeIndex = text.IndexOf("<"c, openIndex)
                If sb.Length > 0 Then
                    If Not CStr(sb.Chars(sb.Length - 1)) = " " Then
                        sb.Append(" "c)
                    End If
                End If
                If closeIndex < 0 Then
                    sb.Append(text.Substring(openIndex, endIndex - openIndex).Trim)
                    Exit While
                ElseIf closeIndex = openIndex Then
                    openIndex = text.IndexOf(">"c, closeIndex)
                    Continue While
                End If
                sb.Append(text.Substring(openIndex, closeIndex - openIndex).Trim)
                openIndex = text.IndexOf(">"c, closeIndex)
            End While
            Dim value = sb.ToString.Trim
            ' Entity handling only runs when "&" is present. These named entities are mapped to
            ' plain characters before the general decode, so &nbsp; becomes an ordinary space and
            ' &mdash; becomes "-".
            If value.IndexOf("&"c) >= 0 Then
                value = value.Replace("&nbsp;", " ").
                    Replace("&gt;", ">").Replace("&lt;", "<").
                    Replace("&mdash;", "-").Trim
                ' Truncate value at chart icons rendered as un-decoded html.
                Dim closeIndex As Integer
                For Each iconTitleHtml In {"&#10005;"}
                    closeIndex = value.IndexOf(iconTitleHtml, StringComparison.OrdinalIgnoreCase)
                    If closeIndex >= 0 Then
                        value = value.Substring(0, closeIndex).Trim
                    End If
                Next iconTitleHtml
                value = WebUtility.HtmlDecode(value)
            End If
            Return value
        End Function

        ''' <summary>
        ''' The name is matched case-insensitively anywhere in the tag. Spaces and "=" after it are
        ''' skipped. If no "=" follows, the search resumes after that point. Example: td colspan =
        ''' "3" gives "3". A quoted value ends at the matching quote, and an unquoted one at the
        ''' next space.
        ''' </summary>
        Private Protected Shared Function GetAttributeValue(text As String, name As String) As String
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If
            Dim originalNameIndex = text.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If originalNameIndex < 0 Then
                Return Nothing
            End If
            Dim nameIndex = originalNameIndex
            Dim equalIndex = -1
            Dim quoteChar = ControlChars.NullChar
            For xIndex = nameIndex + name.Length To text.Length - 1
                nameIndex = xIndex + 1
                Select Case text.Chars(xIndex)
                    Case " "c
                        Continue For
                    Case "="c
                        equalIndex = nameIndex
                        Continue For
                    Case """"c, "'"c
                        quoteChar = text.Chars(xIndex)
                    Case Else
                        nameIndex = xIndex
                End Select
                Exit For
            Next xIndex
            If nameIndex > text.Length Then
                Return Nothing
            End If
            If equalIndex = -1 Then
                ' Recurse to find name at index
                Return GetAttributeValue(text.Substring(nameIndex), name)
            End If
            If quoteChar = ControlChars.NullChar Then
                quoteChar = " "c
            End If

            For xIndex = nameIndex To text.Length - 1
                Select Case text.Chars(xIndex)
                    Case quoteChar
                        Return text.Substring(nameIndex, xIndex - nameIndex)
                    Case ">"c
                        Return text.Substring(equalIndex, xIndex - equalIndex)
                End Select
            Next xIndex
            If quoteChar = " "c Then
                Return text.Substring(nameIndex)
            End If

            Return Nothing
        End Function

#End Region

    End Class

    Friend Class HtmlNodeRow
        Inherits HtmlNode

        Friend Sub New(parent As HtmlNode, startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Row)
        End Sub

        Friend Property IsHeader As Boolean
        Friend ReadOnly Property Cells As New List(Of HtmlNodeCell)
    End Class

    Friend Class HtmlNodeCell
        Inherits HtmlNode

        Friend Sub New(parent As HtmlNode, startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Cell)
        End Sub

        Friend Property IsHeader As Boolean
        Friend Property Tables As List(Of HtmlNodeTable)

        ''' <summary>
        ''' The parsed span is cached, and 0 marks it as not yet computed. A parsed value of 0 or
        ''' below fails the &gt; 0 test and is parsed again on every read.
        ''' </summary>
        Friend ReadOnly Property ColSpan As Integer
            Get
                If _ColSpan > 0 Then
                    Return _ColSpan
                End If
                _ColSpan = GetColSpan()
                Return _ColSpan
            End Get
        End Property
        Private _ColSpan As Integer

        Private Function GetColSpan() As Integer
            Dim colSpanText = HtmlNode.GetAttributeValue(Me.OpenTag, "colspan")
            If String.IsNullOrEmpty(colSpanText) Then
                Return 1
            ElseIf Integer.TryParse(colSpanText, Globalization.NumberStyles.Integer,
                                    Globalization.CultureInfo.InvariantCulture, GetColSpan) Then
                Return GetColSpan
            Else
                Return 1
            End If
        End Function

    End Class

    Friend Class HtmlNodeTable
        Inherits HtmlNode

        Friend Sub New(parent As HtmlNode, startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Table)
        End Sub

        Friend Property Number As Integer
        Friend Property IsOutput As Boolean
        Friend Property HasChildTables As Boolean
        Friend ReadOnly Property Rows As New List(Of HtmlNodeRow)

        ''' <summary>
        ''' Columns are built lazily on first read and then cached, so this must be read only after
        ''' parsing has set MaxColumnCount. A table without rows keeps an empty list.
        ''' </summary>
        Friend ReadOnly Property Columns As List(Of String)
            Get
                If _Columns Is Nothing Then
                    _Columns = New List(Of String)
                    Me.DetectColumns()
                End If
                Return _Columns
            End Get
        End Property
        Private _Columns As List(Of String)

        Private Sub DetectColumns()
            If Me.Rows.Count = 0 Then
                Exit Sub
            End If
            Dim row = Rows(0)
            ' With no source headers, names are F1, F2, … by position, expanded for colspan and
            ' padded to MaxColumnCount. For example, cells with colspan 2 and 1 and MaxColumnCount
            ' 4 give F1 to F4. FirstDataRow stays 0.
            If Me.Doc.NoSourceHeaders Then
                ' Always generate headers
                Me.HeaderRow = -1
                For Each cell In row.Cells
                    For i = 1 To cell.ColSpan
                        Me._Columns.Add($"F{Me._Columns.Count + 1}")
                    Next i
                Next cell
                For i = Me._Columns.Count + 1 To Me.MaxColumnCount
                    Me._Columns.Add($"F{i}")
                Next i
                Exit Sub
            End If
            ' Use the first row that has header cells.
            If Me.Rows.Count > 1 AndAlso (Not row.IsHeader OrElse Me.Rows(1).IsHeader) Then
                If Not row.IsHeader AndAlso Me.Rows(1).IsHeader Then
                    row = Me.Rows(1)
                    Me.HeaderRow = 1
                ElseIf Me.Rows(1).Cells.Count > row.Cells.Count Then
                    row = Me.Rows(1)
                    Me.HeaderRow = 1
                End If
            End If
            Me.FirstDataRow = Me.HeaderRow + 1

            ' The chosen row is marked as a header even if it held no header cells.
            row.IsHeader = True
            For Each cell In row.Cells
                Dim colName = cell.HeaderValue
                If String.IsNullOrEmpty(colName) Then
                    colName = $"F{Me._Columns.Count + 1}"
                End If
                ' A spanning header repeats its name with a suffix. Example: "Price" with colspan
                ' 3 gives Price, Price_2, Price_3.
                For i = 1 To cell.ColSpan
                    If i = 1 Then
                        Me._Columns.Add(colName)
                    Else
                        Me._Columns.Add($"{colName}_{i}")
                    End If
                Next i
            Next cell
            For i = Me._Columns.Count + 1 To Me.MaxColumnCount
                ' Previous process might not add all unnamed columns
                Me._Columns.Add($"F{i}")
            Next i
        End Sub

        Friend ReadOnly Property OutputIndexes As New List(Of Integer)

        Friend Property MaxColumnCount As Integer

        Friend Property HeaderRow As Integer
        Friend Property FirstDataRow As Integer

    End Class

    Friend Class HtmlNodeDoc
        Inherits HtmlNode

        Friend Property Text As String
        Friend Property NoSourceHeaders As Boolean
        Friend Property DocTables As List(Of HtmlNodeTable)
        Friend Property Tables As List(Of HtmlNodeTable)
        Friend ReadOnly Property OutputColumnIndexes As New Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)

        Friend Sub New(text As String, noSourceHeaders As Boolean)
            MyBase.New(Nothing, 0, HtmlNodeType.Root)
            ' Comments are blanked before parsing, so tags inside them are never seen. Doc must
            ' point at this node and both table lists must exist before ParseText, because
            ' AddTable writes to Doc.DocTables.
            Me.Text = RemoveComments(text)
            Me.NoSourceHeaders = noSourceHeaders
            MyBase.Doc = Me
            Me.DocTables = New List(Of HtmlNodeTable)
            Me.Tables = New List(Of HtmlNodeTable)
            ParseText(Me.Text, Me)
        End Sub

        Private Shared Function RemoveComments(text As String) As String
            If String.IsNullOrEmpty(text) Then
                Return text
            End If
            ' Comment text is overwritten with spaces rather than removed, so the length stays the
            ' same. Node start and end indexes therefore still point into the same text. An
            ' unterminated "<!--" and everything after it is left untouched.
            Dim sb = New System.Text.StringBuilder(text)

            Dim commentIndex = text.IndexOf("<!--", StringComparison.Ordinal)
            While commentIndex >= 0
                Dim closeIndex = text.IndexOf("-->", commentIndex, StringComparison.Ordinal)
                If closeIndex < 0 Then
                    Exit While
                End If
                For i = commentIndex To closeIndex + 2
                    sb.Chars(i) = " "c
                Next i
                commentIndex = text.IndexOf("<!--", closeIndex + 3, StringComparison.Ordinal)
            End While

            Return sb.ToString
        End Function

        ''' <summary>
        ''' For each of the four tag prefixes only the next occurrence is kept, keyed by position,
        ''' so tags are handled in document order. Searches are ordinal, so "&lt;t" and "&lt;T" are
        ''' tracked apart. An opening and a closing prefix can never share a start index.
        ''' </summary>
        Private Protected Shared Sub ParseText(text As String, doc As HtmlNodeDoc)
            Dim previousNode As HtmlNode = doc
            Dim sortIndexes = New SortedDictionary(Of Integer, String)
            Dim tags = New String() {"<t", "<T", "</t", "</T"}
            For Each tag In tags
                Dim firstIndex = text.IndexOf(tag, StringComparison.Ordinal)
                If firstIndex >= 0 Then
                    sortIndexes(firstIndex) = tag
                End If
            Next
            While sortIndexes.Count > 0
                Dim index = sortIndexes.Keys.ElementAtOrDefault(0)
                Dim tag = sortIndexes(index)

                If text(index + 1) = "/" Then
                    ' Closing tags must have ">" right after the letter. For example "</td>" is
                    ' closed but "</td >" is ignored.
                    Select Case text(index + 3)
                        Case "d"c, "D"c, "h"c, "H"c
                            If text(index + 4) = ">" Then
                                previousNode = previousNode.CloseCell(index)
                            End If
                        Case "r"c, "R"c
                            If text(index + 4) = ">" Then
                                previousNode = previousNode.CloseRow(index)
                            End If
                        Case "a"c, "A"c
                            If String.Equals(text.Substring(index, 8), "</table>", StringComparison.OrdinalIgnoreCase) Then
                                previousNode = previousNode.CloseTable(index)
                            End If
                        Case Else
                    End Select
                Else
                    ' The character after the tag letter must end the name, so "<td", "<th" and
                    ' "<tr" match but "<thead", "<tbody" and "<title" fall through. "<table" is
                    ' recognised by the "b" in the same position.
                    Select Case text.Chars(index + 3)
                        Case ">"c, " "c, ControlChars.Lf, ControlChars.Cr
                            Select Case text.Chars(index + 2)
                                Case "d"c, "D"c
                                    previousNode = previousNode.AddCell(index)
                                Case "r"c, "R"c
                                    previousNode = previousNode.AddRow(index)
                                Case "h"c, "H"c
                                    ' A header cell counts as a header only when source headers
                                    ' are in use. Otherwise it is an ordinary cell.
                                    previousNode = previousNode.AddCell(index, Not doc.NoSourceHeaders)
                            End Select

                        ' Start of Table
                        Case "b"c, "B"c
                            If String.Equals(text.Substring(index, 6), "<table", StringComparison.OrdinalIgnoreCase) Then
                                previousNode = previousNode.AddTable(index)
                            End If
                        Case Else
                    End Select
                End If

                ' Replace the handled entry with the next occurrence of the same prefix, searching
                ' past the current index.
                sortIndexes.Remove(index)
                Dim nextIndex = text.IndexOf(tag, index + 1, StringComparison.Ordinal)
                If nextIndex >= 0 Then
                    sortIndexes(nextIndex) = tag
                End If
            End While

            previousNode.CloseDoc(text.Length)
        End Sub

    End Class

#End Region

End Namespace
