' Turns XML text into a two-dimensional Object array whose row 0 holds column names and whose
' later rows hold one repeated record each. Each element-based ParseText call reads the text twice
' through ReadData. The first pass builds or recounts one ColumnData entry per element and
' attribute path in ParserData.Metadata. CalculateOutput then marks skipped, kept, collapsed and
' ignored paths, picks a root node and assigns output column indexes, and the second pass writes
' values through ReadValue. ParserData persists between calls, so later pieces of a paged feed
' reuse the first piece's column layout and append rows after ParserData.StartRow.
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Converters.Parsers

    ''' <summary>
    ''' It parses XML text and reads values
    ''' </summary>
    Friend Class ParserXml
        Implements IParser

        ' Parser Data
        Private ReadOnly ParserData As XML.ParserMetadata

        ''' <summary>
        ''' Nullable so the constructor can tell an unset value apart; it turns a missing AddRowNum
        ''' into False and a missing RowNumBase into 0 before copying both into ParserData.
        ''' </summary>
        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase

        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow
        ''' <summary>
        ''' ParseText sets this to True on its element-based path, because row 0 of the array it
        ''' builds always holds column names.
        ''' </summary>
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        ' XML Parameters
        Friend ReadOnly Property RootPath As String
        ''' <summary>
        ''' Pairs written as element.attribute, separated by semicolons or commas; for each listed
        ''' element the value of that attribute is added to the node path, so each distinct value
        ''' gets its own column. Pairs that do not split into exactly two parts on the dot are
        ''' ignored.
        ''' </summary>
        Friend ReadOnly Property AttributedColumns As String
        ''' <summary>
        ''' CollapsedNodes, SkippedNodes and KeptNodes are semicolon- or comma-separated suffixes
        ''' compared case-insensitively with the end of each dotted node path, e.g. "author.name"
        ''' matches ".feed.entry.author.name".
        ''' </summary>
        Friend ReadOnly Property CollapsedNodes As String
        Friend ReadOnly Property SkippedNodes As String
        Friend ReadOnly Property KeptNodes As String
        ''' <summary>
        ''' Unlike the node lists, each entry here is compared with a node's own name (PropertyName)
        ''' as a whole, not with the end of its path.
        ''' </summary>
        Friend ReadOnly Property IgnoredTags As String
        ''' <summary>
        ''' When True, ParseText hands the whole text to ParserRowValues and bypasses the metadata
        ''' passes.
        ''' </summary>
        Friend ReadOnly Property RowValues As Boolean

#Region "Constructors"

        ''' <summary>
        ''' Creates a new instance of XMLParser.
        ''' </summary>
        ''' <param name="parserParameters">Parser Parameters</param>
        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ' ParserData holds the per-path metadata shared by every later GetRoots and ParseText
            ' call on this instance.
            ParserData = New XML.ParserMetadata()

            ' Set common parser parameters
            ParserUtils.SetParserValues(parserParameters, Me)

            ' Set XML Parameters
            If parserParameters IsNot Nothing Then
                ' The XML-specific options are read only when a dictionary was passed; otherwise
                ' they keep their default values.
                ParserUtils.SetParserValue(parserParameters, "RootPath", RootPath)
                ParserUtils.SetParserValue(parserParameters, "AttributedColumns", AttributedColumns)
                ParserUtils.SetParserValue(parserParameters, "CollapsedNodes", CollapsedNodes)
                ParserUtils.SetParserValue(parserParameters, "SkippedNodes", SkippedNodes)
                ParserUtils.SetParserValue(parserParameters, "KeptNodes", KeptNodes)
                ParserUtils.SetParserValue(parserParameters, "IgnoredTags", IgnoredTags)
                ParserUtils.SetParserValue(parserParameters, "RowValues", RowValues)
            End If

            If Me.AddRowNum Is Nothing Then Me.AddRowNum = False
            If Me.RowNumBase Is Nothing Then Me.RowNumBase = 0

            ParserData.AddRowNum = Me.AddRowNum.Value
            ' Row numbers are written as outputRowIndex + NumOffset and data rows start at index
            ' 1, so with RowNumBase 0 the first row gets 1 + (0 - 1) = 0, and with RowNumBase 1 it
            ' gets 1.
            ParserData.NumOffset = Me.RowNumBase.Value - 1
            ' When row numbers are added, column 0 holds them and every output column index is
            ' shifted right by one.
            ParserData.FirstCol = If(Me.AddRowNum.Value, 1, 0)
        End Sub

#End Region

#Region "Parse Functions"

        ''' <summary>
        ''' Guesses from the text alone whether it is XML, without parsing it: a leading "&lt;?xml"
        ''' declaration is accepted at once, text holding both "&lt;div" and "&lt;p" is rejected as
        ''' HTML, and otherwise the first tag must have a matching closing tag that appears after
        ''' the first "&gt;".
        ''' </summary>
        Friend Shared Function IsXML(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            text = text.Trim

            '' If text doesn't begin with "<" it's not XML
            If Not text.StartsWith("<", StringComparison.OrdinalIgnoreCase) Then Return False

            '' If text has "<?xml" text then return true
            If text.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) Then Return True

            '' Check HTML tags
            If text.IndexOf("<div", StringComparison.Ordinal) >= 0 AndAlso text.IndexOf("<p", StringComparison.Ordinal) >= 0 Then Return False

            '' Check first tag to see if it ends with a ">" and then there's the last tag again
            Dim i As Integer = text.IndexOfAny(New Char() {" "c, ">"c})
            ' i is the position of the first space or ">", so a value below 2 means no tag name
            ' follows "<" (for "<>" i is 1) or neither character exists (i is -1).
            If i < 2 Then Return False
            ' Inserting "/" after "<" turns the opening tag text into its closing form: "<root"
            ' becomes "</root".
            Dim endTag As String = text.Substring(0, i).Insert(1, "/")
            i = text.IndexOf(endTag, StringComparison.Ordinal)
            ' For "<root><a/></root>" the closing "</root" is found at 10 while the first ">" is
            ' at 5, so the text passes; a missing closing tag gives -1 and fails.
            If i <= 0 OrElse text.IndexOf(">", StringComparison.Ordinal) >= i Then Return False

            Return True
        End Function

        ''' <summary>
        ''' It gets the roots of XML text. 
        ''' </summary>
        Friend Function GetRoots(ByVal text As String) As String
            ' Empty text returns Nothing rather than an empty list.
            If String.IsNullOrEmpty(text) Then Return Nothing

            Dim nextUrls As New List(Of String)

            ' A counting pass with no array fills ParserData.Metadata with one entry per element
            ' and attribute path; the entries stay in ParserData and are seen by later ParseText
            ' calls.
            ReadData(text, ParserData, Nothing, 0, nextUrls, Nothing)

            Dim sb = New StringBuilder()
            For Each col As XML.ColumnData In ParserData.Metadata.Values
                If Not String.IsNullOrEmpty(col.ColumnName) Then
                    ' Every path starts with "." because the root entry has an empty name, so
                    ' ".feed.entry" is listed as "feed.entry"; the root entry itself is left out
                    ' by the empty check.
                    sb.AppendLine(col.ColumnName.Substring(1)) 'Skip first dot.
                End If
            Next

            Return sb.ToString()
        End Function

        Private Function IParser_GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            Return Me.GetRoots(text)
        End Function

        ''' <summary>
        ''' It reads and parses a piece (or all) the XML text.
        ''' </summary>
        ''' <param name="text">Text to read</param>
        ''' <param name="arr">Referenced array in which the parser will set values</param>
        ''' <param name="nextUrl">Referenced string with the next URL for pagination</param>
        Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)
            ' Empty text ends the paging by clearing nextUrl and leaves arr unchanged.
            If String.IsNullOrEmpty(text) Then
                nextUrl = Nothing
                Return
            End If

            If Me.RowValues Then
                ParserRowValues.ParseXmlValues(text, arr, Me.RootPath)
                ' That path reads the next URL with the instance GetNextUrl, which scans for
                ' rel="next" links without touching ParserData.
                Me.GetNextUrl(text, nextUrl)
                Return
            End If

            '' Get Control information of the text
            FirstRowHasNames = True

            ' Keys are element names as XmlReader.Name reports them, including any prefix, matched
            ' case-insensitively; e.g. "field.name" maps field to name.
            Dim attrColumns = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            '' Don't need to split first char "."
            If Not String.IsNullOrEmpty(AttributedColumns) Then
                Dim cc = AttributedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To cc.Length - 1
                    Dim kv = cc(i).Split("."c)
                    If kv.Length = 2 Then
                        attrColumns(kv(0)) = kv(1)
                    End If
                Next
            End If

            '' Read all info of the text and save its metadata
            Dim nextUrls As New List(Of String)
            ' The column layout is worked out once, from the first piece that fills the array.
            ' Later pieces reuse it and only recount rows.
            If ParserData.Metadata.Count = 0 OrElse arr Is Nothing Then
                ReadData(text, ParserData, Nothing, 0, nextUrls, attrColumns)
                ' CalculateOutput trims each output column's OutputColumnName in place, so it runs
                ' only while ColumnCount is still 0; once any column has an index the layout is
                ' kept for later pieces.
                If ParserData.ColumnCount = 0 Then CalculateOutput(ParserData, Me.RootPath, Me.CollapsedNodes, Me.SkippedNodes, Me.KeptNodes, Me.IgnoredTags)
                ' RowCount is only an estimate for sizing; ReadValue grows the array when rows run
                ' past it and ReadData trims it to the last row written.
                CalculateRowCount(ParserData)

                '' Set arr and first row
                If ParserData.RowCount = 0 OrElse ParserData.ColumnCount = 0 Then Return
                ' The first dimension is output columns plus the optional row-number column, the
                ' second is rows; index 0 of the second dimension is the header row, so RowCount
                ' data rows need upper bound RowCount.
                ReDim arr(ParserData.ColumnCount - 1 + If(ParserData.AddRowNum, 1, 0), ParserData.RowCount)

                If ParserData.AddRowNum Then
                    arr(0, 0) = "_RowNum"
                End If

                ' Columns without an output index (below zero) get no header and are never written
                ' by ReadValue.
                For Each col As XML.ColumnData In ParserData.Metadata.Values
                    If col.OutputColumnIndex >= 0 Then
                        arr(col.OutputColumnIndex, 0) = col.OutputColumnName
                    End If
                Next
            Else
                '' It has been already read. Read the XML piece again
                ReadData(text, ParserData, Nothing, 0, nextUrls, attrColumns)
                ' ReadData reset RowCount and ValueCount before this pass, so the count reflects
                ' only this piece, and the ReDim below adds that many rows: an array of length 11
                ' with a 5-row piece gets upper bound 15, length 16.
                CalculateRowCount(ParserData)
                '' Expand array at the end
                ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1) + ParserData.RowCount - 1)
            End If

            ' The writing pass starts at StartRow; ReadValue increments the row before writing, so
            ' the first new row is StartRow + 1, directly after the header or after the previous
            ' piece's last row.
            ReadData(text, ParserData, arr, ParserData.StartRow, nextUrls, attrColumns)
            ' ReadData has trimmed arr to the last row it wrote, so this index is where the next
            ' piece continues.
            ParserData.StartRow = arr.GetLength(1) - 1

            '' Get next url
            nextUrl = GetNextUrl(nextUrls, ParserData.NextUrlColumn, ParserData.Metadata, nextUrl)
        End Sub

        Private Sub IParser_ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
            Me.ParseText(text, arr, nextUrl)
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Marks a column skipped when its parent is skipped or its path ends with a listed suffix.
        ''' Inheritance works in a single pass because ReadData adds each parent entry before its
        ''' children. Top-level elements, whose ParentName is empty, are never marked.
        ''' </summary>
        Private Shared Sub CalculateSkippedColumns(ByVal parserData As XML.ParserMetadata, ByVal skippedColumns As String)
            If Not String.IsNullOrEmpty(skippedColumns) Then
                Dim cc = skippedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each col In parserData.Metadata.Values
                    If Not String.IsNullOrEmpty(col.ParentName) Then
                        '' If the Parent Column is skipped, it is also skipped
                        If parserData.Metadata(col.ParentName).IsSkippedColumn Then
                            col.IsSkippedColumn = True
                        Else
                            For Each c In cc
                                If col.ColumnName.EndsWith(c, StringComparison.OrdinalIgnoreCase) Then
                                    col.IsSkippedColumn = True
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Marks every column whose path ends with a listed suffix as kept, including top-level
        ''' ones; kept columns are output by CalculateOutputColumns even when IsOutputColumn would
        ''' reject them. Kept status is not passed on to children.
        ''' </summary>
        Private Shared Sub CalculateKeptColumns(ByVal parserData As XML.ParserMetadata, ByVal keptColumns As String)
            If Not String.IsNullOrEmpty(keptColumns) Then
                Dim cc = keptColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each col In parserData.Metadata.Values
                    For Each c In cc
                        If col.ColumnName.EndsWith(c, StringComparison.OrdinalIgnoreCase) Then
                            col.IsKeptColumn = True
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Marks columns whose path ends with a listed suffix as value parents and points each
        ''' non-skipped descendant at the nearest such ancestor through ValueParentName. ReadValue
        ''' then writes a descendant's text into the value parent's column, where values meeting in
        ''' one cell are joined by Concatenate, and IsOutputColumn drops the descendants as separate
        ''' columns.
        ''' </summary>
        Private Shared Sub CalculateCollapsedColumns(ByVal parserData As XML.ParserMetadata, ByVal collapsedColumns As String)
            If Not String.IsNullOrEmpty(collapsedColumns) Then
                Dim cc = collapsedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each col As XML.ColumnData In parserData.Metadata.Values
                    If Not String.IsNullOrEmpty(col.ParentName) AndAlso Not col.IsSkippedColumn Then
                        '' If the Parent Column is ValueParent, it is also ValueParent
                        If parserData.Metadata(col.ParentName).IsValueParentColumn Then
                            col.ValueParentName = col.ParentName
                        ElseIf Not String.IsNullOrEmpty(parserData.Metadata(col.ParentName).ValueParentName) Then
                            col.ValueParentName = parserData.Metadata(col.ParentName).ValueParentName
                        Else
                            For Each c In cc
                                If col.ColumnName.EndsWith(c, StringComparison.OrdinalIgnoreCase) Then
                                    col.IsValueParentColumn = True
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' A column whose own name equals a listed tag is folded into its parent: the parent
        ''' becomes a value parent unless it already routes to one, in which case the column routes
        ''' there too. E.g. with "b" listed, the text of &lt;p&gt;some
        ''' &lt;b&gt;bold&lt;/b&gt;&lt;/p&gt; lands in the p column as "some bold".
        ''' </summary>
        Private Shared Sub CalculateIgnoredTags(ByVal parserData As XML.ParserMetadata, ByVal ignoredTags As String)
            If Not String.IsNullOrEmpty(ignoredTags) Then
                Dim cc = ignoredTags.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each col As XML.ColumnData In parserData.Metadata.Values
                    If Not String.IsNullOrEmpty(col.ParentName) AndAlso Not col.IsSkippedColumn Then
                        For Each c In cc
                            If String.Equals(col.PropertyName, c, StringComparison.OrdinalIgnoreCase) Then
                                Dim parent = parserData.Metadata(col.ParentName)
                                If String.IsNullOrEmpty(parent.ValueParentName) Then
                                    parent.IsValueParentColumn = True
                                    col.ValueParentName = col.ParentName
                                Else
                                    col.ValueParentName = parent.ValueParentName
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Chooses the node whose children become the output columns, in this order: an exact path
        ''' match for rootPath, then a case-insensitive suffix match, then the Atom path
        ''' .feed.entry, then a search by counts. A given rootPath that matches nothing leaves
        ''' rootColumn Nothing, and so no output columns.
        ''' </summary>
        Private Shared Sub CalculateRoot(ByVal parserData As XML.ParserMetadata, ByVal rootPath As String, ByRef rootColumn As XML.ColumnData)
            '' If parameter has been set as Root, reads its row values. It looks for the Top Element most similar to this parameter
            If Not String.IsNullOrEmpty(rootPath) Then
                If Not rootPath.StartsWith(".", StringComparison.Ordinal) Then
                    ' A leading dot is added because every stored path begins with one, e.g.
                    ' "feed.entry" becomes ".feed.entry".
                    rootPath = "." & rootPath
                End If

                '' First, looks for the exact matching column
                For Each col In parserData.Metadata.Values
                    ' A rootPath of "." takes the first metadata entry, which is the root entry
                    ' ReadData adds first.
                    If rootPath = "." Then ' Get Top Element's first column
                        rootColumn = col
                        Exit For
                    ElseIf col.ColumnName = rootPath Then 'Compares column Name
                        rootColumn = col
                        Exit For
                    End If
                Next

                '' If it hasn't been found, get matching element with column name ending with rootPath. E.g. Client.Address ==> .feed.entry.address --> MATCH!
                If rootColumn Is Nothing Then
                    For Each col In parserData.Metadata.Values
                        If col.ColumnName.EndsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then
                            rootColumn = col
                            Exit For
                        End If
                    Next
                End If

                '' If the given root hasn't been found, exit
                If rootColumn Is Nothing Then Exit Sub
            End If

            '' RootPath hasn't been set. Searching by default path
            Dim names = New String() {".feed.entry"}
            For Each name In names
                If parserData.Metadata.ContainsKey(name) AndAlso rootColumn Is Nothing Then
                    Dim col = parserData.Metadata(name)
                    ' The Atom default is taken only if entry elements repeat, hold no direct text
                    ' and have a parent.
                    If col.RowCount > 0 AndAlso col.ValueCount = 0 AndAlso col.ParentName IsNot Nothing Then
                        rootColumn = col
                        Exit For
                    End If
                End If
            Next

            '' If nothing found. Searching by max Rows and max Values
            If rootColumn Is Nothing Then
                ' Picks the parent of a column whose value count equals that parent's row count,
                ' one value per repeated record, moving on only for larger counts. E.g. two <item>
                ' elements each with one <name> give .items.item.name a ValueCount of 2 and
                ' .items.item a RowCount of 2, so .items.item becomes the root.
                Dim maxRows = 0
                For Each col In parserData.Metadata.Values
                    If col.ValueCount > maxRows Then
                        Dim parent = parserData.Metadata(col.ParentName)
                        If parent.RowCount = col.ValueCount Then
                            rootColumn = parent
                            maxRows = rootColumn.RowCount
                            ' The search stops at the first candidate that repeats and whose
                            ' ArrayLevel, recorded by ReadData once a node's row count passed 1,
                            ' is at least 2.
                            If maxRows > 1 AndAlso rootColumn.ArrayLevel >= 2 Then Exit Sub 'If Array has been detected, exit
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gives each column under the root path a consecutive index starting at FirstCol, in
        ''' metadata order, and shortens its output name by the root's prefix: with a root named
        ''' _feed_entry, _feed_entry_author_name becomes author_name. Columns outside the root get
        ''' no index, and ColumnCount is reset first so it ends equal to the number of indexed
        ''' columns.
        ''' </summary>
        Private Shared Sub CalculateOutputColumns(ByVal parserData As XML.ParserMetadata, ByVal rootColumn As XML.ColumnData)
            If rootColumn Is Nothing Then Exit Sub

            Dim rootColumnName = rootColumn.ColumnName & "."
            Dim rootOutputColumnName = rootColumn.OutputColumnName & "_"

            parserData.ColumnCount = 0

            For Each col In parserData.Metadata.Values
                If col.ColumnName.StartsWith(rootColumnName, StringComparison.OrdinalIgnoreCase) Then
                    '' Is the root column, or it's a kept column, or it has to be output
                    If col Is rootColumn OrElse col.IsKeptColumn OrElse IsOutputColumn(col) Then
                        parserData.ColumnCount += 1
                        col.OutputColumnIndex = parserData.FirstCol + parserData.ColumnCount - 1
                        col.OutputColumnName = col.OutputColumnName.Substring(rootOutputColumnName.Length)
                        col.OutputColumnName = col.OutputColumnName.Replace("_properties_", "_") 'OData-ATOM format
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Based on RootPath given by argument, it looks for the Root Column of XML node and 
        ''' it calculates columns to be output
        ''' </summary>
        Private Shared Sub CalculateOutput(ByVal parserData As XML.ParserMetadata, ByVal rootPath As String, ByVal collapsedColumns As String, ByVal skippedColumns As String, ByVal keptColumns As String, ByVal ignoredTags As String)
            '' Skipping columns
            CalculateSkippedColumns(parserData, skippedColumns)

            '' Kept columns
            CalculateKeptColumns(parserData, keptColumns)

            '' Collapsing columns
            CalculateCollapsedColumns(parserData, collapsedColumns)

            '' Ignored tags
            CalculateIgnoredTags(parserData, ignoredTags)

            '' Get Top Element to parse
            Dim rootColumn As XML.ColumnData = Nothing
            ' Order matters: skipped flags must exist before collapsing and ignored tags are
            ' worked out, since both pass over skipped columns, and all flags must be set before
            ' CalculateOutputColumns calls IsOutputColumn.
            CalculateRoot(parserData, rootPath, rootColumn)

            '' Calculate Output Columns
            CalculateOutputColumns(parserData, rootColumn)
        End Sub

        ''' <summary>
        ''' Look for the first repeated Node and calculates Row Count.
        ''' </summary>
        ''' <param name="parserData">Data of the parser</param>
        Private Shared Sub CalculateRowCount(ByVal parserData As XML.ParserMetadata)
            ' Takes the parent of the first output column met, sums the RowCount of that parent's
            ' children that have rows, and finally uses the largest ValueCount among output
            ' columns if that is higher. With only leaf children under .items.item and two
            ' records, the sum stays 0 and the row count becomes 2 from the largest ValueCount.
            Dim lastParentCol As XML.ColumnData = Nothing
            Dim maxValue As Integer = 0

            parserData.RowCount = 0

            '' Looking for first column with Rows and then use the highest Row Count or Value Count
            For Each col In parserData.Metadata.Values
                ' This check runs before lastParentCol is set in the same iteration, so the column
                ' that sets it is not itself counted.
                If lastParentCol IsNot Nothing AndAlso lastParentCol.ColumnName = col.ParentName AndAlso col.RowCount > 0 Then
                    parserData.RowCount += col.RowCount
                End If

                If col.OutputColumnIndex >= 0 Then

                    If lastParentCol Is Nothing Then
                        lastParentCol = parserData.Metadata(col.ParentName)
                    End If

                    If maxValue < col.ValueCount Then
                        maxValue = col.ValueCount
                    End If
                End If
            Next

            If parserData.RowCount < maxValue Then
                parserData.RowCount = maxValue
            End If
        End Sub

        ''' <summary>
        ''' Decides whether a column becomes an output column: skipped or routed columns never do,
        ''' value parents always do, Atom and OData bookkeeping (category terms, type and rel
        ''' attributes, namespace declarations, schema links, non-URL link hrefs) is dropped, and
        ''' any other column needs at least one value. LastValue comes from the most recent ReadData
        ''' pass.
        ''' </summary>
        Private Shared Function IsOutputColumn(ByVal columnData As XML.ColumnData) As Boolean
            If columnData.IsSkippedColumn Then
                Return False
            End If

            If Not String.IsNullOrEmpty(columnData.ValueParentName) Then
                '' When a column has ValueParent can add duplicated rows
                Return False
            End If

            If columnData.IsValueParentColumn Then
                Return True
            End If

            '' Searching by column names which are not an output value
            Dim names = New String() {".feed.entry.category.term", ".feed.title.type", ".feed.subtitle.type"}
            For Each name In names
                If String.Equals(columnData.ColumnName, name, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            '' Searching by property names which are not an output value
            Dim properties = New String() {"rel", "m:type", "m:null"}
            For Each propertyName In properties
                If String.Equals(columnData.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            '' Searching by column name in order to find links
            Dim endNames = New String() {".link.title", ".link.type", ".title.type", ".content.type", ".rights.type"}
            For Each endName In endNames
                If columnData.ColumnName.EndsWith(endName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            '' Searching by column name in order to find root xmlns
            Dim beginNames = New String() {".feed.xmlns"}
            For Each beginName In beginNames
                If columnData.ColumnName.StartsWith(beginName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            If columnData.LastValue IsNot Nothing Then
                '' Searching links with some values in order to find another types of links
                Dim values = New String() {"http://schemas."}
                For Each value In values
                    If CStr(columnData.LastValue).StartsWith(value, StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If
                Next
            End If

            '' Searching by column name (as Atom format) in order to find non urls and moving it as property to its parent column
            If columnData.ColumnName.EndsWith(".link.href", StringComparison.OrdinalIgnoreCase) AndAlso Not ParserUtils.IsUrl(columnData.LastValue.ToString) Then
                Return False
            End If

            ' Columns that only ever contained child elements have no values and are left out.
            If columnData.ValueCount > 0 Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Order of preference: the last value read in the configured NextUrlColumn, which must be
        ''' a key in metadata, then the first rel="next" link ReadData collected, then a URL
        ''' ParserUtils derives from the current one.
        ''' </summary>
        Private Shared Function GetNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String, ByVal metadata As Dictionary(Of String, XML.ColumnData), ByVal url As String) As String
            If Not String.IsNullOrEmpty(nextUrlColumn) Then
                Return CStr(metadata(nextUrlColumn).LastValue)
            ElseIf nextLinks.Count > 0 Then
                Return nextLinks(0)
            End If
            url = ParserUtils.GetNextPageUrl(url)
            Return url
        End Function

        ''' <summary>
        ''' Streams the text once. With arr Nothing it only builds or updates the path metadata and
        ''' counts (parents' RowCount, ValueCount, LastValue); with an array it also writes values
        ''' through ReadValue after startRow. currentColumnData tracks the element being read and
        ''' moves back to its parent on each end tag.
        ''' </summary>
        Private Shared Sub ReadData(ByVal text As String, ByVal parserMetadata As XML.ParserMetadata, ByRef arr As Object(,), ByVal startRow As Integer, ByVal nextLinks As IList(Of String), ByVal attrColumns As IDictionary(Of String, String))
            Dim metadata As Dictionary(Of String, XML.ColumnData) = parserMetadata.Metadata

            Dim currentColumnData As XML.ColumnData
            Dim previousColumnData As XML.ColumnData = Nothing

            ' The root entry, keyed by the empty string, is the parent of every top-level element
            ' and the target of the last end tag, so it must exist before reading.
            If metadata.Count = 0 Then
                currentColumnData = New XML.ColumnData()
                With currentColumnData
                    .ColumnName = String.Empty
                    .PropertyName = String.Empty
                End With
                metadata.Add(currentColumnData.ColumnName, currentColumnData) ' Add first column (empty) linked to nothing
            Else
                ' Counts are reset each pass so that RowCount and ValueCount describe only this
                ' text, while names, flags and output indexes from earlier passes are kept.
                For Each col In metadata.Values
                    col.RowCount = 0
                    col.ValueCount = 0
                Next
                currentColumnData = metadata(String.Empty)
            End If

            Dim outputRowIndex As Integer = startRow 'Row Index
            ' Starting at Integer.MaxValue makes the first value count as a different node, so
            ' ReadValue opens a new row for it.
            Dim outputColIndex As Integer = Integer.MaxValue
            previousColumnData = Nothing
            nextLinks.Clear()

            Dim reader As StringReader = Nothing
            Dim xmlReader As XmlReader = Nothing

            Try
                reader = New StringReader(text)
                ' With XmlResolver set to Nothing the reader resolves no external resources.
                xmlReader = New XmlTextReader(reader) With {.XmlResolver = Nothing}

                Dim value As String = Nothing

                While xmlReader.Read()
                    Select Case xmlReader.NodeType
                        Case XmlNodeType.Element
                            Dim parent As XML.ColumnData = currentColumnData

                            Dim name As String = xmlReader.Name
                            Dim localName As String = xmlReader.LocalName
                            Dim prefix As String = xmlReader.Prefix

                            ' Paths use the qualified name, prefix included, while output names
                            ' use the local name, so d:Name is stored under a path ending in
                            ' .d:Name yet its output name ends in _Name.
                            Dim columnName As String = parent.ColumnName & "." & name
                            ' IsEmptyElement is read before the reader moves onto attributes,
                            ' where it no longer describes the element.
                            Dim isEmpty As Boolean = xmlReader.IsEmptyElement

                            Dim hasAttribute As Boolean = False
                            Dim attrName As String = Nothing
                            ' For an element listed in attrColumns that carries the named
                            ' attribute, <field name="Price"> under .row becomes the path
                            ' .row.field.Price and its output name ends in _Price.
                            If attrColumns IsNot Nothing AndAlso attrColumns.TryGetValue(name, attrName) Then
                                If xmlReader.AttributeCount > 0 AndAlso xmlReader.MoveToAttribute(attrName) Then
                                    value = xmlReader.Value
                                    columnName = columnName & "." & value
                                    hasAttribute = True
                                End If
                            End If

                            If Not metadata.TryGetValue(columnName, currentColumnData) Then
                                currentColumnData = New XML.ColumnData() _
                                    With {
                                        .ColumnName = columnName,
                                        .ParentName = parent.ColumnName,
                                        .ObjectLevel = parent.ObjectLevel + 1,
                                        .Prefix = prefix
                                    }
                                If hasAttribute Then
                                    currentColumnData.PropertyName = localName & "." & value
                                    currentColumnData.OutputColumnName = parent.OutputColumnName & "_" & value
                                Else
                                    currentColumnData.PropertyName = localName
                                    currentColumnData.OutputColumnName = parent.OutputColumnName & "_" & localName
                                End If
                                metadata.Add(columnName, currentColumnData)
                                ' FirstChildName is set once, from the first child ever created,
                                ' and marks the start of each record of the parent.
                                If parent.FirstChildName Is Nothing Then
                                    parent.FirstChildName = currentColumnData.PropertyName
                                End If
                            End If

                            If Not String.Equals(parent.LastChildName, currentColumnData.PropertyName, StringComparison.Ordinal) Then
                                parent.LastChildName = currentColumnData.PropertyName
                            End If

                            ' Each reappearance of the first child counts one more record of the
                            ' parent; from the second one on, the parent's ObjectLevel is copied
                            ' into ArrayLevel, which CalculateRoot reads.
                            If String.Equals(parent.FirstChildName, currentColumnData.PropertyName, StringComparison.Ordinal) Then
                                parent.RowCount += 1
                                If parent.RowCount > 1 Then
                                    parent.ArrayLevel = parent.ObjectLevel
                                End If
                            End If

                            '' Reading attributes as columns. Looking for links in order to get a value and a type about a link
                            Dim nextUrl As String = Nothing
                            Dim linkType As String = Nothing
                            ' Each attribute becomes a child column of the element, flagged
                            ' IsAttribute, except the one already folded into the path. Its value
                            ' goes to ReadValue at once, before the element's text.
                            For i = 0 To xmlReader.AttributeCount - 1
                                xmlReader.MoveToAttribute(i)
                                Dim attrNameLink = xmlReader.Name

                                If Not hasAttribute OrElse Not String.Equals(attrNameLink, attrName, StringComparison.OrdinalIgnoreCase) Then
                                    Dim attrColumnName As String = currentColumnData.ColumnName & "." & attrNameLink
                                    Dim attrColumnData As XML.ColumnData = Nothing
                                    If Not metadata.TryGetValue(attrColumnName, attrColumnData) Then
                                        attrColumnData = New XML.ColumnData() _
                                            With {
                                                .ColumnName = attrColumnName,
                                                .PropertyName = attrNameLink,
                                                .ParentName = currentColumnData.ColumnName,
                                                .ObjectLevel = currentColumnData.ObjectLevel + 1,
                                                .IsAttribute = True,
                                                .OutputColumnName = currentColumnData.OutputColumnName & "_" & attrNameLink
                                            }
                                        metadata.Add(attrColumnName, attrColumnData)
                                    End If

                                    value = xmlReader.Value

                                    ReadValue(parserMetadata, attrColumnData, previousColumnData, value, arr, outputRowIndex, outputColIndex)

                                    ' HREF and REL are remembered per element so that a link
                                    ' element with rel="next" adds its href to nextLinks.
                                    Select Case attrNameLink.ToUpperInvariant()
                                        Case "HREF"
                                            nextUrl = value
                                        Case "REL"
                                            linkType = value
                                    End Select
                                End If
                            Next

                            '' If it is a link "next"
                            If Not String.IsNullOrEmpty(linkType) AndAlso Not String.IsNullOrEmpty(nextUrl) AndAlso
                                String.Equals(linkType, "next", StringComparison.OrdinalIgnoreCase) Then
                                nextLinks.Add(nextUrl)
                            End If

                            ' A self-closing element produces no EndElement node, so the move back
                            ' to the parent happens here.
                            If isEmpty Then
                                currentColumnData = metadata(currentColumnData.ParentName)
                            End If

                        Case XmlNodeType.EndElement
                            ' Moving back relies on the parent entry existing; for the outermost
                            ' element this is the root entry keyed by the empty string.
                            currentColumnData = metadata(currentColumnData.ParentName)

                        ' Whitespace between elements arrives as separate whitespace node types
                        ' and is not read as a value.
                        Case XmlNodeType.Text, XmlNodeType.CDATA
                            value = xmlReader.Value

                            ReadValue(parserMetadata, currentColumnData, previousColumnData, value, arr, outputRowIndex, outputColIndex)
                    End Select
                End While
            Finally
                ' The StringReader is closed directly only when the XmlTextReader was never
                ' created.
                If xmlReader IsNot Nothing Then
                    xmlReader.Close()
                    xmlReader = Nothing
                ElseIf reader IsNot Nothing Then
                    reader.Close()
                    reader = Nothing
                End If
            End Try

            '' Resize Array
            If arr IsNot Nothing AndAlso outputRowIndex < arr.GetLength(1) Then
                ' Trims the array so its last row is the last one written, dropping rows reserved
                ' by the estimate.
                ReDim Preserve arr(arr.GetUpperBound(0), outputRowIndex)
            End If
        End Sub

        ''' <summary>
        ''' Records one value and, when an array is given, places it. The column (or its value
        ''' parent) is the target; the same column as the previous value joins both in one cell, a
        ''' column at or left of the previous one starts a new row, and a column to the right stays
        ''' on the current row.
        ''' </summary>
        Private Shared Sub ReadValue(ByVal parserMetadata As XML.ParserMetadata, ByVal columnData As XML.ColumnData, ByRef previousColumnData As XML.ColumnData, ByVal value As String, ByRef arr As Object(,), ByRef outputRowIndex As Integer, ByRef outputColIndex As Integer)
            ' The literal text "null" counts as no value: it is not counted but can still open a
            ' row, leaving the cell empty.
            If value = "null" Then value = Nothing

            If value IsNot Nothing Then
                columnData.ValueCount += 1
                columnData.LastValue = value
            End If

            If arr Is Nothing Then Exit Sub

            '' Get Parent
            Dim parentData As XML.ColumnData = columnData
            ' Collapsed and ignored-tag columns write into their value parent's column.
            If Not String.IsNullOrEmpty(columnData.ValueParentName) Then
                parentData = parserMetadata.Metadata(columnData.ValueParentName)
            End If

            If parentData.OutputColumnIndex < 0 Then Exit Sub

            ' Values in the first output column are never joined: a second one there opens a new
            ' row, which is how each record starts its own row.
            If parentData.OutputColumnIndex = outputColIndex AndAlso
                outputColIndex > parserMetadata.FirstCol Then '''''' Same node as previousColumnData (a list of values)
                arr(outputColIndex, outputRowIndex) = Concatenate(CStr(arr(outputColIndex, outputRowIndex)), value)
                Exit Sub

            ElseIf parentData.OutputColumnIndex <= outputColIndex Then '''''' Different node
                ' No new row is opened when the element's own attribute was the previous value, so
                ' an element's text stays on the row its attributes started.
                If previousColumnData Is Nothing OrElse Not previousColumnData.IsAttribute OrElse
                   columnData.IsAttribute OrElse previousColumnData.ParentName <> columnData.ColumnName Then
                    outputRowIndex += 1
                    If outputRowIndex >= arr.GetLength(1) Then ReDim Preserve arr(arr.GetUpperBound(0), outputRowIndex)

                    '' Number row
                    If parserMetadata.AddRowNum Then arr(0, outputRowIndex) = outputRowIndex + parserMetadata.NumOffset

                    '' Copy values from previous row
                    For i = parserMetadata.FirstCol To If(outputRowIndex > 1, parentData.OutputColumnIndex - 1, parserMetadata.FirstCol - 1)
                        ' Columns left of the target are copied down from the row above so parent
                        ' values repeat on each child row; with FirstCol 1, writing column 3 and
                        ' then column 2 opens a row that copies column 1. On row 1 the range is
                        ' empty, since row 0 holds the headers.
                        arr(i, outputRowIndex) = arr(i, outputRowIndex - 1)
                    Next
                End If
            End If

            previousColumnData = columnData
            outputColIndex = parentData.OutputColumnIndex

            If value IsNot Nothing Then
                ' A column's type is fixed by its first non-null value; value parents are always
                ' strings because their cells hold joined text.
                If parentData.DataType = XML.ColumnDataType.DefaultType Then
                    If parentData.IsValueParentColumn Then
                        parentData.DataType = XML.ColumnDataType.StringType
                    Else
                        DetectColumnDataType(value, parentData.DataType)
                    End If
                End If

                Select Case parentData.DataType
                    Case XML.ColumnDataType.StringType
                        arr(outputColIndex, outputRowIndex) = value
                    Case XML.ColumnDataType.DateTimeType
                        Try
                            ' A value that fails to parse as a date is stored as text and the
                            ' whole column switches to StringType for later values.
                            arr(outputColIndex, outputRowIndex) = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                        Catch ex As FormatException
                            arr(outputColIndex, outputRowIndex) = value
                            parentData.DataType = XML.ColumnDataType.StringType
                        End Try
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Only values longer than 4 characters or holding ":" that contain a 1, 2 or 3, are not
        ''' numeric and parse with XmlConvert.ToDateTime become DateTimeType, unless they fall
        ''' before Date.FromOADate(0); anything else becomes StringType. E.g. "12345" is numeric and
        ''' "abc" is too short, so both are strings.
        ''' </summary>
        Private Shared Sub DetectColumnDataType(ByVal value As String, ByRef dataType As XML.ColumnDataType)
            If dataType <> XML.ColumnDataType.DefaultType Then Exit Sub

            If value.Length > 4 OrElse value.IndexOfAny(New Char() {":"c}) >= 0 Then
                If value.IndexOfAny(New Char() {"1"c, "2"c, "3"c}) >= 0 Then '1950, 1960, 1970, 2000, 2001
                    If Not IsNumeric(value) Then '... but only strings zoned
                        Try
                            If XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind) < Date.FromOADate(0) Then
                                dataType = XML.ColumnDataType.StringType
                            Else
                                dataType = XML.ColumnDataType.DateTimeType
                            End If
                            ' Exit Sub keeps the date result from being overwritten by the
                            ' StringType default below.
                            Exit Sub
                        Catch ex As FormatException
                        End Try
                    End If
                End If
            End If

            dataType = XML.ColumnDataType.StringType
        End Sub

        ''' <summary>
        ''' Joins two pieces of text for one cell: an empty side returns the other, a piece starting
        ''' with "." or "," is appended directly ("Hello" and ", world" give "Hello, world"), and
        ''' otherwise both are trimmed and joined by one space ("a " and " b" give "a b").
        ''' </summary>
        Private Shared Function Concatenate(ByVal value1 As String, ByVal value2 As String) As String
            If String.IsNullOrEmpty(value2) Then Return value1
            If String.IsNullOrEmpty(value1) Then Return value2
            If value2.IndexOfAny(New Char() {"."c, ","c}) = 0 Then Return value1 & value2
            Return value1.TrimEnd & " " & value2.Trim
        End Function

        ''' <summary>
        ''' Used by the row-values path: scans the whole text for the first element carrying both
        ''' rel="next" and an href and returns that href. Without one, nextUrl is replaced by what
        ''' ParserUtils.GetNextPageUrl derives from its current value.
        ''' </summary>
        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            Dim reader As StringReader = Nothing
            Dim xmlReader As XmlReader = Nothing

            Try
                reader = New StringReader(text)
                xmlReader = New XmlTextReader(reader) With {.XmlResolver = Nothing}

                While xmlReader.Read()
                    Select Case xmlReader.NodeType
                        Case XmlNodeType.Element
                            '' Looking for links. In order to get a value and a type about a link
                            Dim nextLink As String = Nothing
                            Dim linkType As String = Nothing
                            For i = 0 To xmlReader.AttributeCount - 1
                                xmlReader.MoveToAttribute(i)

                                Select Case xmlReader.Name.ToUpperInvariant()
                                    Case "HREF"
                                        nextLink = xmlReader.Value
                                    Case "REL"
                                        linkType = xmlReader.Value
                                End Select
                            Next

                            '' If it is a link "next"
                            If Not String.IsNullOrEmpty(linkType) AndAlso Not String.IsNullOrEmpty(nextLink) AndAlso
                                    String.Equals(linkType, "next", StringComparison.OrdinalIgnoreCase) Then
                                nextUrl = nextLink
                                ' Returning from inside the Try still runs the Finally block, so
                                ' the reader is closed.
                                Return
                            End If

                    End Select
                End While
            Finally
                If xmlReader IsNot Nothing Then
                    xmlReader.Close()
                ElseIf reader IsNot Nothing Then
                    reader.Close()
                End If
            End Try

            '' The last time we didn't find any "next" link, we calculate next page url
            nextUrl = ParserUtils.GetNextPageUrl(nextUrl)
        End Sub

#End Region

    End Class

End Namespace
