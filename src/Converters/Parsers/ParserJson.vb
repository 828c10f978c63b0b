' Turns JSON text into a two-dimensional object array, columns first and rows second, with row 0
' holding the header names. ParseText first runs ReadData with no array to build one ColumnData
' per dotted property path, counting values and rows and collecting next-page links.
' CalculateOutput and FindRoot then pick root paths and output columns,
' CalculateRowIncrementColumns works out which columns start new rows and how many, and a second
' ReadData pass writes typed values. The ParserMetadata field persists between calls, so later
' pages reuse the first page's columns and append rows below earlier ones. Separate paths handle
' flat key/value output, REST API results and JSON that wraps HTML, and shared helpers turn raw
' JSON value text into numbers, dates and booleans.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Galtario.Data.Converters.Parsers.JSON
Imports Galtario.Helpers

Namespace Converters.Parsers
Friend NotInheritable Class ParserJson
    Implements IParser

    ''' <summary>
    ''' Columns whose last value begins with this prefix are left out of the output unless they are
    ''' marked as kept.
    ''' </summary>
    Private Const SchemaPrefix As String = "http://schemas."

#Region "Shared Data 1"

    ''' <summary>
    ''' Base for the millisecond counts in Date(...) strings that GetJsonTypedValue converts.
    ''' </summary>
    Private Shared ReadOnly EpochZero As New Date (1970, 1, 1) 'UTC
    ''' <summary>
    ''' Exact formats tried for dash-separated date text: date only, or date with 24-hour time.
    ''' </summary>
    Private Shared ReadOnly DateFormats() As String = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}

#End Region


#Region "Properties"

    ''' <summary>
    ''' Nullable so the constructor can tell an unset value from False; it defaults an unset
    ''' AddRowNum to False and an unset RowNumBase to 0.
    ''' </summary>
    Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
    Friend Property RowNumBase As Integer? Implements IParser.RowNumBase

    Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
    Friend Property FirstRow As Integer? Implements IParser.FirstRow
    Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
    Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

    ''' <summary>
    ''' RootPath, SkippedNodes and KeptNodes are lists split on semicolons or commas. Root entries
    ''' are dotted paths where * matches any segment, while skipped and kept entries are matched as
    ''' case-insensitive suffixes of full column paths.
    ''' </summary>
    Public Property RootPath As String
    Public Property SkippedNodes As String
    Public Property KeptNodes As String
    ''' <summary>
    ''' RowValues switches ParseText to flat key/value output; IsApiResult routes parsing through
    ''' JsonRestParser and skips content preparation.
    ''' </summary>
    Public Property RowValues As Boolean
    Public Property CapitalLetter As Boolean
    Public Property IsApiResult As Boolean

#End Region

#Region "Variables"

    ''' <summary>
    ''' Column metadata and row counters shared by every call on this instance. It is filled on the
    ''' first ParseText call and reused on later pages, so the columns found on the first page fix
    ''' the header for the pages that follow.
    ''' </summary>
    Private ReadOnly ParserData As New ParserMetadata

    ''' <summary>
    ''' Held across ParseRest calls and handed to JsonRestParser each time.
    ''' </summary>
    Private RestParserContext As Object

#End Region

#Region "Constructor"

    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
        ParserUtils.SetParserValues(parserParameters, Me)
        If parserParameters IsNot Nothing Then
            ParserUtils.SetParserValue(parserParameters, "RootPath", RootPath)
            ParserUtils.SetParserValue(parserParameters, "SkippedNodes", SkippedNodes)
            ParserUtils.SetParserValue(parserParameters, "KeptNodes", KeptNodes)
            ' AsIs goes straight into the metadata; when it is set, objects are never treated as
            ' keyed lists and ChangeSpecialFormats is not called.
            ParserUtils.SetParserValue(parserParameters, "AsIs", ParserData.AsIs)
            ParserUtils.SetParserValue(parserParameters, "RowValues", RowValues)
            ParserUtils.SetParserValue(parserParameters, "CapitalLetter", CapitalLetter)
            ' The parameter key here is ApiResult, not the property name IsApiResult.
            ParserUtils.SetParserValue(parserParameters, "ApiResult", IsApiResult)
        End If
        If Not AddRowNum.HasValue Then
            AddRowNum = False
        End If
        If Not RowNumBase.HasValue Then
            RowNumBase = 0
        End If
        ParserData.AddRowNum = AddRowNum.Value
        ' Offset added to the output row index for the row-number column. Data rows start at index
        ' 1, so with RowNumBase 0 the first row is numbered 1 - 1 = 0, and with RowNumBase 1 it is
        ' numbered 1.
        ParserData.NumOffset = RowNumBase.Value - 1
        ' Column 0 is reserved for row numbers when they are added, so data columns start at 1.
        ParserData.FirstCol = If(AddRowNum.Value, 1, 0)
    End Sub

#End Region ''Constructor

#Region "Parse Roots"

    Friend Shared Function IsJSON(ByVal text As String) As Boolean
        Return JsonHelper.IsJSON(text)
    End Function

    ''' <summary>
    ''' Runs only the metadata pass of ReadData and returns every discovered column path, one per
    ''' line, so a caller can choose a RootPath; empty input gives Nothing. It fills the shared
    ''' ParserData as a side effect.
    ''' </summary>
    Friend Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If

        Dim nextLinks As New List(Of String)
        ReadData(JsonHelper.ParseJsonRaw(text), ParserData, Nothing, 0, nextLinks)

        Dim sb As New StringBuilder
        ' When the whole input is an array with one element, the synthetic F1 column is dropped
        ' and the three-character F1. prefix is cut from the other names, so F1.name becomes name.
        If ParserData.IsTopLevelArray AndAlso ParserData.Metadata("F1").RowCount = 1 Then
            ' remove dummy parent column, if there is only one row
            For Each metatada As ColumnData In ParserData.Metadata.Values
                If metatada.ColumnName <> "F1" Then
                    sb.AppendLine(metatada.ColumnName.Substring(3))
                End If
            Next
        Else
            For Each metatada As ColumnData In ParserData.Metadata.Values
                sb.AppendLine(metatada.ColumnName)
            Next
        End If

        Return sb.ToString()
    End Function

#End Region ' Parse Roots

#Region "Parse Text"

    ''' <summary>
    ''' Flattens the whole document into dotted key/value pairs and hands them to ParserRowValues,
    ''' which places them in arr under rootPath. Parsing uses GetJsonFinanceTypedValue as the value
    ''' converter.
    ''' </summary>
    Friend Shared Sub ParseJsonValues(ByVal text As String, ByRef arr As Object(,), ByVal rootPath As String)
        Dim obj As Object = JsonHelper.ParseJson(text, AddressOf GetJsonFinanceTypedValue, True)
        If obj IsNot Nothing Then
            Dim keys As New List(Of String)
            Dim keyValues As New List(Of Object)
            ParseJsonValues(obj, Nothing, "", keys, keyValues)
            ParserRowValues.AddOutputValues(keys, keyValues, arr, rootPath)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk that builds keys in document order: object members are joined with a dot,
    ''' and array items use their zero-based index as a segment. Example: {"a":[{"b":1}]} yields the
    ''' key a.0.b with value 1, and a top-level array of scalars yields the keys 0, 1 and so on.
    ''' Null values add no pair.
    ''' </summary>
    Private Shared Sub ParseJsonValues(ByVal value As Object, ByVal name As String, ByVal parent As String, ByVal keys As IList(Of String),
    ByVal keyValues As IList(Of Object))
        If value Is Nothing Then
            Return
        End If

        Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
        If obj IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, Object) In obj
                ' The dot is left out only at the top level, where both parent and name are empty.
                Dim nestedParent As String = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}",
                    parent, name, If(String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(parent), "", "."))
                ParseJsonValues(pair.Value, pair.Key, nestedParent, keys, keyValues)
            Next
            Return
        End If

        Dim list As IList(Of Object) = TryCast(value, IList(Of Object))
        If list IsNot Nothing Then
            For i As Integer = 0 To list.Count - 1
                Dim nestedParent As String = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}{3}",
                                                              parent, name,
                                                              If(String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(parent), "", "."), i)
                ParseJsonValues(list(i), Nothing, nestedParent, keys, keyValues)
            Next
            Return
        End If

        ' At a scalar the full key is parent plus its own name, or just parent for an array item,
        ' since name is Nothing there.
        keys.Add(parent & name)
        keyValues.Add(value)
    End Sub

    ''' <summary>
    ''' Lets JsonRestParser fill arr, and returns False on failure so ParseText can fall back to the
    ''' generic path. On success it scans only the top-level members for a key containing nextLink
    ''' (case-sensitive); when several match, the last string value wins.
    ''' </summary>
    Friend Function ParseRest(ByVal json As Object, ByRef arr As Object(,), ByRef nextUrl As String) As Boolean
        nextUrl = Nothing

        ' If(AddRowNum, True) would treat an unset AddRowNum as True, but the constructor has
        ' already given it a value.
        If Not JsonRestParser.ConvertJsonToArray(json, arr, If(AddRowNum, True), RootPath, RestParserContext) Then
            Return False
        End If

        DataCleaned = True

        ' Find next link
        Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
        If obj IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, Object) In obj
                If pair.Key.IndexOf("nextLink", StringComparison.Ordinal) >= 0 Then
                    Dim nl As String = TryCast(pair.Value, String)
                    If Not String.IsNullOrEmpty(nl) AndAlso nl.Length > 2 Then
                        ' The value is raw JSON text, so its first and last characters (the
                        ' quotes) are cut before unquoting. Values of two characters or fewer are
                        ' ignored.
                        nextUrl = JsonHelper.UnquoteValue(nl.Substring(1, nl.Length - 2))
                    End If
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Detects an object with exactly one member whose string value contains a table or div tag,
    ''' and hands that string to ParserHTML with this parser's row and root settings. It returns
    ''' True once the HTML parser has filled arr and nextUrl; otherwise arr is untouched.
    ''' </summary>
    Private Function IsEmbeddedHtml(ByVal json As Object, ByRef arr As Object(,), ByRef nextUrl As String) As Boolean
        Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
        If obj IsNot Nothing AndAlso obj.Count = 1 Then
            ' Find first value
            Dim value As Object = Nothing
            ' With Count equal to 1, this loop only picks up the single member's value.
            For Each pair As KeyValuePair(Of String, Object) In obj
                value = pair.Value
            Next
            If value IsNot Nothing AndAlso TypeOf (value) Is String Then
                Dim str As String = CStr(value)
                ' A tag at index 0 does not count; the raw string value starts with its quote, so
                ' a real tag appears at index 1 or later.
                If str.IndexOf("<table", StringComparison.Ordinal) > 0 OrElse str.IndexOf("<div", StringComparison.Ordinal) > 0 Then
                    ' It seems that the content is embedded html.
                    If str.StartsWith("""", StringComparison.Ordinal) Then
                        ' Drops the first and last characters, taking the last one as the closing
                        ' quote.
                        str = str.Substring(1, str.Length - 2)
                    End If
                    Dim metadata As New Dictionary(Of String, Object) (StringComparer.OrdinalIgnoreCase) From {
                        {"AddRowNum", AddRowNum},
                        {"RowNumBase", RowNumBase},
                        {"HasRowNum", HasRowNum},
                        {"FirstRow", FirstRow},
                        {"FirstRowHasNames", FirstRowHasNames},
                        {"RootPath", RootPath}
                    }

                    Dim parserHtml As New ParserHTML(metadata)
                    parserHtml.ParseText(str, arr, nextUrl)
                    ' Carried back so callers see whether the HTML table supplied a header row.
                    FirstRowHasNames = parserHtml.FirstRowHasNames

                    Return True
                End If
            End If
        End If

        Return False
    End Function


    Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
        ' Empty text only clears nextUrl and leaves arr unchanged.
        If String.IsNullOrEmpty(text) Then
            nextUrl = Nothing
            Return
        End If

        If Not IsApiResult Then
            'Handle wrong json and replace value()/Date(value)/ strings
            text = JsonHelper.PrepareContent(text)
        End If

        ' Flat key/value mode bypasses the column metadata entirely. nextUrl comes in as the
        ' current URL and is replaced by the next one found.
        If RowValues Then
            ParseJsonValues(text, arr, RootPath)
            GetNextUrl(text, nextUrl)
            Return
        End If

        Dim json As Object = JsonHelper.ParseJsonRaw(text)

        ' A failed REST conversion falls through to the generic parse of the same json object.
        If IsApiResult AndAlso ParseRest(json, arr, nextUrl) Then
            Return
        End If

        If IsEmbeddedHtml(json, arr, nextUrl) Then
            Return
        End If

        ' Assume that first record (or at least one of first records) contains all property names
        FirstRowHasNames = True

        Dim nextLinks As New List(Of String)

        ' On the first call, build the metadata, choose the output columns and allocate arr. On
        ' later calls (next pages), keep the column layout and only recount rows.
        If ParserData.Metadata.Count = 0 Then
            ' first row
            ' find metadata, find root
            ReadData(json, ParserData, Nothing, 0, nextLinks)
            ' Input with no properties at all, such as an empty object, leaves arr and nextUrl
            ' unchanged.
            If ParserData.Metadata.Count = 0 Then
                Return
            End If
            CalculateOutput(ParserData, RootPath, SkippedNodes, KeptNodes, CapitalLetter)
            CalculateRowIncrementColumns(ParserData)
            ' The first dimension is columns: FirstCol plus ColumnCount, so 3 output columns with
            ' row numbers give indices 0 to 3. The second dimension is the header row plus
            ' RowCount data rows.
            ReDim arr(ParserData.ColumnCount - 1 + If(ParserData.AddRowNum, 1, 0), ParserData.RowCount)
            If ParserData.AddRowNum Then
                arr(0, 0) = "_RowNum"
            End If
            For Each metadata As ColumnData In ParserData.Metadata.Values
                If metadata.OutputColumnIndex >= 0 Then
                    arr(metadata.OutputColumnIndex, 0) = metadata.OutputColumnName
                End If
            Next
        Else
            ' Counts from the previous page are cleared so that CalculateRowIncrementColumns sizes
            ' only this page; output indices and increment flags from the first page stay.
            For Each metadata As ColumnData In ParserData.Metadata.Values
                metadata.ValueCount = 0
                metadata.RowCount = 0
            Next
            ReadData(json, ParserData, Nothing, 0, nextLinks)

            CalculateRowIncrementColumns(ParserData)
            ' ReDim Preserve can only grow the last dimension, which is why rows are the second
            ' index; arr gains exactly this page's RowCount rows. Example: a first page of 3 rows
            ' with StartRow 0 fills rows 0 to 3 and StartRow becomes 3; a second page of 2 rows
            ' grows arr to rows 0 to 5, and its values land in rows 4 and 5.
            ReDim Preserve arr (arr.GetLength(0) - 1, arr.GetLength(1) + ParserData.RowCount - 1)
        End If
        ' In this second pass arr is set, so ReadData does not collect next links again; nextLinks
        ' holds only what the metadata pass found.
        ReadData(json, ParserData, arr, ParserData.StartRow, nextLinks)
        If Not ParserData.AsIs Then ParserJsonSpecial.ChangeSpecialFormats(text, arr, ParserData.StartRow)
        ' Advances so that the next page's increment columns start below these rows.
        ParserData.StartRow += ParserData.RowCount
        ' The next URL comes from a __next column first, then a collected link, then the
        ' special-format and page-number helpers.
        nextUrl = GetNextUrl(nextLinks, ParserData.NextUrlColumn, ParserData.Metadata, text, nextUrl)
    End Sub

#End Region 'Parse Text


#Region "Parse JSON"

    ''' <summary>
    ''' Decides which metadata columns reach the output and at which index. It marks kept columns,
    ''' asks FindRoot for root paths, then gives each qualifying column under a root a short output
    ''' name and an index counted from FirstCol. Columns that reduce to the same output name share
    ''' one index, so their values stack in one output column.
    ''' </summary>
    Private Shared Sub CalculateOutput(ByVal parserData As ParserMetadata, ByVal rootPath As String, ByVal skippedColumns As String,
    ByVal KeptColumns As String, ByVal capitalLetter As Boolean)
        Dim skippedList As New List(Of String)
        If Not String.IsNullOrEmpty(skippedColumns) Then
            ' Entries are split on semicolons and commas with empty entries dropped; each is later
            ' matched as a case-insensitive suffix of the full column path.
            skippedList.AddRange(skippedColumns.Split(";,".ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
        End If

        If Not String.IsNullOrEmpty(KeptColumns) Then
            Dim kepList() As String = KeptColumns.Split(";,".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            For Each col As ColumnData In parserData.Metadata.Values
                For Each s As String In kepList
                    ' Kept columns bypass the value and metadata filter below, but they still need
                    ' a root and must not be skipped.
                    If col.ColumnName.EndsWith(s, StringComparison.OrdinalIgnoreCase) Then
                        col.IsKeptColumn = True
                    End If
                Next
            Next
        End If

        FindRoot(parserData, rootPath)
        ' Without any root, no further columns are assigned here.
        If parserData.RootColumns.Count = 0 Then Return
        Dim roots As New List(Of String)(parserData.RootColumns.ToArray())
        ' Add dot to a Root to prevent partial column name compare error
        ' f.e. if Roots contains Sec2.Rep.pid_200 and
        ' we search column Sec2.Rep.pid_2009
        Dim i As Integer
        For i = 0 To roots.Count - 1
            roots(i) = roots(i) & "."
        Next

        Dim outputColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each metadata As ColumnData In parserData.Metadata.Values
            ' A column ending in __next that holds exactly one value is remembered as the source
            ' of the next-page URL. This check comes before the filter, so the column is found
            ' even if it is not output.
            If metadata.ValueCount = 1 AndAlso metadata.ColumnName.EndsWith("__next", StringComparison.OrdinalIgnoreCase) Then
                parserData.NextUrlColumn = metadata.ColumnName
            End If
            ' A column that is not kept is dropped if it has no scalar values, contains
            ' __metadata. after the start of its path, holds a last value starting with the schema
            ' prefix, or is named type or rel.
            If Not metadata.IsKeptColumn AndAlso Not (metadata.ValueCount <> 0 AndAlso metadata.ColumnName.IndexOf("__metadata.", StringComparison.Ordinal) <= 0 AndAlso
                                                      (metadata.LastValue Is Nothing OrElse Not metadata.LastValue.ToString().StartsWith(SchemaPrefix, StringComparison.OrdinalIgnoreCase)) AndAlso
                                                      metadata.PropertyName <> "type" AndAlso metadata.PropertyName <> "rel") Then
                Continue For
            End If
            ' Output column is not calculated yet - calculate it
            ' Loop through roots for names which contain current metadata name
            Dim baseRoot As String = Nothing
            Dim j As Integer
            For j = 0 To roots.Count - 1
                ' The first matching root in list order wins. The trailing dot on both sides means
                ' a column a.b matches the root a.b. but a.bc does not.
                If (metadata.ColumnName & ".").StartsWith(roots(j), StringComparison.OrdinalIgnoreCase) Then
                    baseRoot = roots(j)
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(baseRoot) Then
                Continue For
            End If

            ' Check if this column is skipped
            Dim skipColumn As Boolean = False
            For Each skipStr In skippedList
                If metadata.ColumnName.EndsWith(skipStr, StringComparison.OrdinalIgnoreCase) Then
                    skipColumn = True
                    Exit For
                End If
            Next
            If skipColumn Then
                Continue For
            End If

            ' Reduce output column name and calculate index
            If metadata.ColumnName & "." = baseRoot Then
                Dim names() As String = metadata.ColumnName.Split("."c)
                metadata.OutputColumnName = names(names.Length - 1)
            Else
                ' Otherwise the root text is removed and the remaining dots become underscores;
                ' for example, the root d.results. and the column d.results.address.city give
                ' address_city. Replace removes every occurrence of the root text.
                metadata.OutputColumnName = FormatOutputColumnName(metadata.ColumnName.Replace(baseRoot, ""))
            End If
            If capitalLetter Then
                metadata.OutputColumnName = CapitalizeFirstLetter(metadata.OutputColumnName)
            End If

            Dim index As Integer
            If outputColumns.TryGetValue(metadata.OutputColumnName, index) Then
                metadata.OutputColumnIndex = index
            Else
                parserData.ColumnCount += 1
                ' Indices count from FirstCol, so with row numbers the first data column is 1.
                metadata.OutputColumnIndex = parserData.FirstCol + parserData.ColumnCount - 1
                outputColumns(metadata.OutputColumnName) = metadata.OutputColumnIndex
            End If
        Next metadata

        ' When the names include high, low and open (or Hp, Lp and Op), all output indices are
        ' renumbered from FirstCol in the order given by ColumnNameComparer, and every output
        ' column is moved to its new index.
        If (outputColumns.ContainsKey("high") AndAlso outputColumns.ContainsKey("low") AndAlso
            outputColumns.ContainsKey("open")) OrElse
        (outputColumns.ContainsKey("Hp") AndAlso outputColumns.ContainsKey("Lp") AndAlso
         outputColumns.ContainsKey("Op")) Then

            ' fix output order of high and low columns
            Dim listColumns As New List(Of String)
            listColumns.AddRange(outputColumns.Keys)
            listColumns.Sort(New ColumnNameComparer())
            Dim colIndex As Integer
            For colIndex = 0 To listColumns.Count - 1
                outputColumns.Item(listColumns(colIndex)) = parserData.FirstCol + colIndex
            Next
            Dim index As Integer
            For Each metadata As ColumnData In parserData.Metadata.Values
                ' Only columns already chosen for output are remapped.
                If metadata.OutputColumnIndex >= 0 AndAlso outputColumns.TryGetValue(metadata.OutputColumnName, index) Then
                    metadata.OutputColumnIndex = index
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used for nested output names: a.b becomes a_b, and null or empty input passes through.
    ''' </summary>
    Friend Shared Function FormatOutputColumnName(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        End If
        Return name.Replace("."c, "_"c)
    End Function

    ''' <summary>
    ''' Upper-cases only the first character, using invariant rules; null or empty input passes
    ''' through.
    ''' </summary>
    Friend Shared Function CapitalizeFirstLetter(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        End If
        Dim c() As Char = name.ToArray()
        c(0) = Char.ToUpperInvariant(c(0))
        Return New String(c)
    End Function

    ''' <summary>
    ''' Walks the columns in metadata order and marks output columns that start a new output row
    ''' when a value is written (increment columns), setting each one's StartRow and the page's
    ''' total RowCount. lastArray tracks the most recent array column and lastRowIncrement the
    ''' column that owns the rows; keyed-list columns never become increments here.
    ''' </summary>
    Private Shared Sub CalculateRowIncrementColumns(ByVal parserData As ParserMetadata)
        ' Calculate row increment columns
        Dim lastArray As ColumnData = Nothing
        Dim lastRowIncrement As ColumnData = Nothing
        Dim rowCounts As New Dictionary(Of String, Integer)() ' OutputColumName -> RowCount
        Dim firstRow As Boolean = True
        ' Recomputed from zero on every call, since only increment columns add to it.
        parserData.RowCount = 0
        For Each metatada As ColumnData In parserData.Metadata.Values
            If metatada.IsArray Then
                lastArray = metatada
            End If
            ' The first output column sets lastRowIncrement. It uses itself when no array precedes
            ' it or it lies outside the last array's path, itself when it is an array placed at
            ' FirstCol, and otherwise the enclosing array.
            If metatada.OutputColumnIndex >= 0 AndAlso Not metatada.IsNamedList Then
                ' Output column
                If lastRowIncrement IsNot Nothing Then
                    ' lastRowIncrement contains Output column
                    If metatada.ColumnName.StartsWith(lastRowIncrement.ColumnName & ".", StringComparison.Ordinal) Then
                        ' Inside lastRowIncrement's path, only a repeated output name adds rows,
                        ' placed below the earlier column's rows. Outside it, a column adds rows
                        ' when it is an array with the same value count as lastRowIncrement
                        ' (AndAlso binds tighter than OrElse), or when its output name repeats.
                        If rowCounts.ContainsKey(metatada.OutputColumnName) Then
                            ' last row increment contains current column and previous column with same OutputColumnName
                            CalculateColumnIncrements(parserData, metatada, rowCounts)
                        End If
                    Else
                        ' lastRowiIncrement e.g. Sec2.Rep.pid_*.Portcompany.pid_*
                        '                         Sec2.Rep.pid_*.Category.Covebr.pid_*.Departement.annee
                        '                         Sec2.Rep.pid_*.Category.Covebr.pid_*.Departement.pid_*.Departement.anne
                        ' metatada contains Output column
                        If lastRowIncrement.ValueCount = metatada.ValueCount AndAlso metatada.IsArray OrElse rowCounts.ContainsKey(metatada.OutputColumnName) Then
                            ' last row increment contains current column and previous column with same OutputColumnName
                            CalculateColumnIncrements(parserData, metatada, rowCounts)
                        End If
                    End If
                Else
                    ' Set lastRowIncrement
                    If lastArray Is Nothing OrElse Not metatada.ColumnName.StartsWith(lastArray.ColumnName, StringComparison.Ordinal) Then
                        ' Output column after another column path
                        lastRowIncrement = metatada
                    ElseIf metatada.IsArray AndAlso
                           metatada.OutputColumnIndex = parserData.FirstCol Then
                        ' lastArray set to itself, not inner list
                        lastRowIncrement = metatada
                    Else
                        ' Output column contained in lastArray or it is nested list
                        lastRowIncrement = lastArray
                    End If

                    ' The first output column is counted as rows starting at offset 0.
                    If firstRow Then
                        firstRow = False
                        ' Calculate for first row all
                        CalculateColumnIncrements(parserData, metatada, rowCounts)
                    Else
                        ' Calculate row increment lists for nested arrays or column which is repeated in rowCounts
                        If metatada.ObjectLevel > 0 AndAlso metatada.IsArray Then
                            CalculateColumnIncrements(parserData, metatada, rowCounts)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Places a column's rows after any rows already used by the same output name on this page; its
    ''' row span is the larger of ValueCount and RowCount. Example: two columns named price with 3
    ''' and 2 values get start offsets 0 and 3, and RowCount becomes 5. StartRow adds the page's own
    ''' StartRow, and IncreaseArrayLevel resets the output row to it.
    ''' </summary>
    Private Shared Sub CalculateColumnIncrements(ByVal parserData As ParserMetadata, ByVal columnData As ColumnData,
    ByVal rowCounts As IDictionary(Of String, Integer))
        columnData.IsIncrement = True
        Dim startRow As Integer
        If Not rowCounts.TryGetValue(columnData.OutputColumnName, startRow) Then
            startRow = 0
        End If
        Dim rowCount As Integer = If(columnData.ValueCount > columnData.RowCount, columnData.ValueCount, columnData.RowCount)
        columnData.StartRow = parserData.StartRow + startRow
        rowCounts(columnData.OutputColumnName) = startRow + rowCount
        If parserData.RowCount < startRow + rowCount Then
            parserData.RowCount = startRow + rowCount
        End If
    End Sub


    ''' <summary>
    ''' Fills RootColumns and resets ColumnCount. With RootPath set, a column becomes a root when
    ''' its leading segments match one of the listed paths, case-insensitively, with * matching any
    ''' segment. Without RootPath it tries fixed paths, then the first column, then the columns with
    ''' the most values or rows.
    ''' </summary>
    Private Shared Sub FindRoot(ByVal parserData As ParserMetadata, ByVal rootPath As String)
        Dim roots As HashSet(Of String) = parserData.RootColumns
        roots.Clear()
        parserData.ColumnCount = 0
        If parserData.Metadata.Count = 0 Then
            Return
        End If
        If rootPath IsNot Nothing Then
            Dim paths() As String = rootPath.Split(";,".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim pathuris(paths.Length - 1) As IList(Of String)
            Dim pathPrefix As String = "F1."
            For i As Integer = 0 To paths.Length - 1
                ' For a top-level array every column starts with F1., so each path gets that
                ' prefix unless it already has it; for example, items.* becomes F1.items.*.
                If parserData.IsTopLevelArray AndAlso Not paths(i).StartsWith(pathPrefix, StringComparison.OrdinalIgnoreCase) Then
                    pathuris(i) = (pathPrefix & paths(i)).Split("."c)
                Else
                    pathuris(i) = paths(i).Split("."c)
                End If
            Next
            For Each key As String In parserData.Metadata.Keys
                Dim names() As String = key.Split("."c)
                For i As Integer = 0 To paths.Length - 1
                    ' A path matches any column with at least as many segments, so descendants of
                    ' a matched path become roots too: items.* matches both items.a and items.a.b.
                    If pathuris(i).Count <= names.Length Then
                        Dim match As Boolean = True
                        For j As Integer = pathuris(i).Count - 1 To 0 Step -1
                            If pathuris(i)(j) <> "*" AndAlso Not String.Equals(pathuris(i)(j), names(j), StringComparison.OrdinalIgnoreCase) Then
                                match = False
                                Exit For
                            End If
                        Next
                        If match Then
                            roots.Add(key)
                            Exit For
                        End If
                    End If
                Next
            Next
        Else
            If roots.Count = 0 Then
                ' find predefined root
                For Each s As String In {"d.results", "feed.entry"}
                    If parserData.Metadata.ContainsKey(s) Then
                        roots.Add(s)
                        Exit For
                    End If
                Next
            End If
            If roots.Count = 0 Then
                ' If the first column is a top-level array holding scalar values directly, such as
                ' an array of strings, it is the root.
                Dim first As ColumnData = parserData.Metadata.Values(0)
                If first.ArrayLevel = 1 Then
                    If first.ValueCount > 0 Then
                        ' Add name of array with value, f.e. Array of strings
                        roots.Add(first.ColumnName)
                    ElseIf parserData.Metadata.Values.Count > 1 AndAlso
                        parserData.Metadata.Values(1).ArrayLevel = 1 Then
                        Dim count As Integer = parserData.Metadata.Values(1).ValueCount
                    End If
                End If
            End If
            If roots.Count = 0 Then
                Dim maxValueColumn As ColumnData = Nothing
                Dim maxRowColumn As ColumnData = Nothing
                ' Find FirstRowColumn
                For Each metadata As ColumnData In parserData.Metadata.Values
                    If metadata.RowCount > 0 AndAlso metadata.ValueCount = 0 Then
                        If maxRowColumn IsNot Nothing AndAlso maxRowColumn.RowCount >= metadata.RowCount Then
                            Continue For
                        End If
                        maxRowColumn = metadata
                    End If
                    If metadata.ValueCount > 0 Then
                        If maxValueColumn Is Nothing OrElse maxValueColumn.ValueCount < metadata.ValueCount Then
                            maxValueColumn = metadata
                        End If
                    End If
                Next

                If maxValueColumn Is Nothing AndAlso maxRowColumn Is Nothing Then
                    Return
                End If

                ' A value column wins only with strictly more values than the row column has rows.
                ' In that case every column with the same value count becomes a root too, and a
                ' keyed-list row column is added and kept so that its keys are output. Example: 2
                ' rows against 5 values picks the value column, while 5 rows against 5 values
                ' picks the row column.
                If maxValueColumn Is Nothing Then
                    roots.Add(maxRowColumn.ColumnName)
                ElseIf maxRowColumn Is Nothing OrElse maxValueColumn.ValueCount > maxRowColumn.RowCount Then
                    If maxRowColumn IsNot Nothing AndAlso maxRowColumn.IsNamedList Then
                        roots.Add(maxRowColumn.ColumnName)
                        maxRowColumn.IsKeptColumn = True
                    End If
                    roots.Add(maxValueColumn.ColumnName)
                    ' Note - record is distrubed if there is not only one value
                    For Each metadata In parserData.Metadata.Values
                        If metadata.ValueCount = maxValueColumn.ValueCount Then
                            roots.Add(metadata.ColumnName)
                        End If
                    Next
                Else
                    roots.Add(maxRowColumn.ColumnName)
                End If
            End If
            If roots.Count = 0 Then
                ' No column with values
                Dim column As Integer = parserData.FirstCol - 1
                For Each metadata As ColumnData In parserData.Metadata.Values
                    column += 1
                    metadata.OutputColumnIndex = column
                    metadata.OutputColumnName = metadata.ColumnName
                Next
                parserData.ColumnCount = parserData.Metadata.Count
            End If
        End If

    End Sub

#End Region 'Parse JSON

#Region "Public Functions"

#Region "ReadData"

    ''' <summary>
    ''' One walk over the parsed JSON. With arr Nothing it only updates metadata and collects
    ''' next-page links; with arr set it writes values into rows after startRow.
    ''' </summary>
    Private Shared Sub ReadData(ByVal json As Object, ByVal metadata As ParserMetadata, ByRef arr As Object(,), ByVal startRow As Integer,
    ByVal nextLinks As IList(Of String))
        Dim context As New ParserContext With {
            .Metadata = metadata}
        If arr Is Nothing Then
            context.NextLinks = nextLinks
        Else
            context.Arr = arr
        End If
        ' Level 0 never equals an object level, so objects outside any array are not counted as
        ' rows.
        context.ArrayObjectLevel(0) = -2
        context.OutputRowIndex = startRow

        Dim firstName As String = Nothing
        Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
        ' A top-level array, or (unless AsIs is set) a top-level object that looks like a keyed
        ' list, is treated as the property F1 one level down, so every column path starts with F1.
        If TypeOf (json) Is IList(Of Object) OrElse (Not metadata.AsIs AndAlso IsDictionaryList(obj)) Then
            firstName = "F1"    ' Column name not important here
            context.ObjectLevel += 1
            metadata.IsTopLevelArray = True
        End If

        ParseJsonObject(json, firstName, context)
    End Sub

    ''' <summary>
    ''' Recursive dispatcher. A named value first resolves its ColumnData from the dotted path of
    ''' the enclosing names, creating it on first sight. Objects, keyed lists and arrays then
    ''' descend, while a scalar adds to the column's ValueCount and, in the fill pass, is written to
    ''' arr.
    ''' </summary>
    Private Shared Sub ParseJsonObject(ByVal value As Object, ByVal name As String, ByVal context As ParserContext)
        Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
        Dim isDictionaryList As Boolean = Not context.Metadata.AsIs AndAlso ParserJson.IsDictionaryList(obj)
        If Not String.IsNullOrEmpty(name) Then
            ' object property
            Dim localPropertyName As String = name
            ' Names holds one segment per object level, so the path is the first ObjectLevel names
            ' plus this name: Names a and b at level 2 with name c give a.b.c.
            Dim propertyPath As String = String.Join(".", context.Names, 0, context.ObjectLevel)
            Dim propertyName As String = If(String.IsNullOrEmpty(propertyPath), localPropertyName, propertyPath & "." & localPropertyName)
            ' row increment column
            Dim prevColumn As ColumnData = context.Column
            If Not context.Metadata.Metadata.TryGetValue(propertyName, context.Column) Then
                context.Column = New ColumnData() With {
                    .ColumnName = propertyName,
                    .PropertyName = localPropertyName,
                    .ObjectLevel = context.ObjectLevel,
                    .ArrayLevel = context.ArrayLevel,
                    .PrevColumn = prevColumn,
                    .IsNamedList = isDictionaryList}
                context.Metadata.Metadata.Add(propertyName, context.Column)
                context.OutputColumnIndex = 0
            Else
                context.OutputColumnIndex = context.Column.OutputColumnIndex
            End If
            ' This level's slot is overwritten, so siblings replace each other and deeper levels
            ' are rebuilt as the walk descends.
            context.Names(context.ObjectLevel) = localPropertyName
            ' Next-link detection runs only in the metadata pass, where NextLinks is set.
            If context.NextLinks IsNot Nothing AndAlso context.NextLink.TestLink(name, value) Then
                context.NextLinks.Add(context.NextLink.NextLink)
            End If
        End If

        If obj IsNot Nothing Then
            If isDictionaryList Then
                AddDictionaryList(obj, context)
            Else
                AddDictionary(obj, context)
            End If
            Return
        End If

        Dim list As IList(Of Object) = TryCast(value, IList(Of Object))
        If list IsNot Nothing Then
            AddList(list, context)
            Return
        End If

        ' ValueCount counts nulls too, but LastValue keeps the last non-null value.
        context.Column.ValueCount += 1
        If value IsNot Nothing Then
            context.Column.LastValue = value
        End If
        ' Writes happen only in the fill pass and only for columns with a non-negative output
        ' index.
        If context.Arr IsNot Nothing AndAlso context.OutputColumnIndex >= 0 Then
            ' An increment column moves to a new row before each value, and the row number and the
            ' parent keyed-list key are written on that row. With NumOffset -1, row index 1 gets
            ' row number 0.
            If context.Column.IsIncrement Then
                context.OutputRowIndex += 1
                If context.Metadata.AddRowNum Then
                    context.Arr(0, context.OutputRowIndex) = context.OutputRowIndex + context.Metadata.NumOffset
                End If
                Dim prevColumn As ColumnData = context.Column.PrevColumn
                If prevColumn IsNot Nothing AndAlso prevColumn.IsNamedList AndAlso
                prevColumn.OutputColumnIndex >= 0 Then
                    context.Arr(prevColumn.OutputColumnIndex, context.OutputRowIndex) = GetJsonFinanceTypedValue(CStr(prevColumn.LastValue))
                End If
            End If
            ' The raw value text is typed first, and a lone dash becomes Nothing.
            context.Arr(context.OutputColumnIndex, context.OutputRowIndex) = GetJsonFinanceTypedValue(CStr(value))
        End If
    End Sub

    ''' <summary>
    ''' An object is treated as a keyed list when it has at least two members and every member value
    ''' is an object with the same key count as the first one that contains its first and last keys;
    ''' for an array value, its first item is checked. Example:
    ''' {"x":{"a":1,"b":2},"y":{"a":3,"b":4}} qualifies, and x and y then become row keys instead of
    ''' column names.
    ''' </summary>
    Private Shared Function IsDictionaryList(ByVal obj As IDictionary(Of String, Object)) As Boolean
        If obj Is Nothing OrElse obj.Count <= 1 Then
            Return False
        End If
        Dim firstKey As String = Nothing
        Dim lastKey As String = Nothing
        Dim keyCount As Integer = 0
        For Each pair As KeyValuePair(Of String, Object) In obj
            If keyCount = 0 Then
                If Not GetValueSignature(pair.Value, firstKey, lastKey, keyCount) Then
                    Return False
                End If
            End If
            If Not CheckValueSignature(pair.Value, firstKey, lastKey, keyCount) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Records an object's key count and its first and last keys, looking through an array to its
    ''' first item; scalars and empty arrays give False.
    ''' </summary>
    Private Shared Function GetValueSignature(ByVal value As Object, ByRef firstKey As String, ByRef lastKey As String,
    ByRef keyCount As Integer) As Boolean
        Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
        If obj IsNot Nothing Then
            keyCount = obj.Count
            For Each key As String In obj.Keys
                If firstKey Is Nothing Then
                    firstKey = key
                End If
                lastKey = key
            Next
            Return True
        End If
        Dim list As IList(Of Object) = TryCast(value, IList(Of Object))
        If list IsNot Nothing AndAlso list.Count > 0 Then
            ' Get value signature of first item
            Return GetValueSignature(list(0), firstKey, lastKey, keyCount)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares a value against the signature: the same key count and both recorded keys present.
    ''' For an array only the first item is checked.
    ''' </summary>
    Private Shared Function CheckValueSignature(ByVal value As Object, ByVal firstKey As String, ByVal lastKey As String, ByVal keyCount As Integer) As Boolean
        Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
        If obj IsNot Nothing Then
            If obj.Count <> keyCount Then
                Return False
            End If
            If Not obj.ContainsKey(firstKey) OrElse Not obj.ContainsKey(lastKey) Then
                Return False
            End If
            Return True
        End If
        Dim list As IList(Of Object) = TryCast(value, IList(Of Object))
        ' There should be at least one item in the array with same key signature as first value
        ' For now just do quick check for first item
        If list IsNot Nothing AndAlso list.Count > 0 Then
            ' Check signature of first item
            Return CheckValueSignature(list(0), firstKey, lastKey, keyCount)
        End If
        Return False
    End Function

    ''' <summary>
    ''' When this object sits directly inside the current array (the array opened at this object
    ''' level), the array index advances and the array's parent column stores it as RowCount, so
    ''' RowCount ends as the number of object elements. Members are then parsed one level deeper.
    ''' </summary>
    Private Shared Sub AddDictionary(ByVal obj As IDictionary(Of String, Object), ByVal context As ParserContext)
        If context.ArrayObjectLevel(context.ArrayLevel) = context.ObjectLevel Then
            context.ArrayIndex(context.ArrayLevel) += 1
            context.ArrayParentData(context.ArrayLevel).RowCount = context.ArrayIndex(context.ArrayLevel)
        End If
        context.ObjectLevel += 1
        For Each obPair As KeyValuePair(Of String, Object) In obj
            ParseJsonObject(obPair.Value, obPair.Key, context)
        Next
        context.ObjectLevel += -1
        ' Next-link state is reset at the end of each object in the metadata pass.
        If context.NextLinks IsNot Nothing Then
            context.NextLink.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Each member becomes a row of the parent column. Its key is stored as the parent's LastValue,
    ''' and its value is parsed under the parent's own property name at the same object level, so it
    ''' resolves back to the parent column and its fields become children of it.
    ''' </summary>
    Private Shared Sub AddDictionaryList(ByVal obj As IDictionary(Of String, Object), ByVal context As ParserContext)
        IncreaseArrayLevel(context)
        Dim parentColumn As ColumnData = context.Column
        For Each obPair As KeyValuePair(Of String, Object) In obj
            parentColumn.LastValue = obPair.Key
            ParseJsonObject(obPair.Value, parentColumn.PropertyName, context)
        Next
        context.ArrayLevel += -1
    End Sub

    ''' <summary>
    ''' Items are parsed without a name, so they stay on the array's column; object items are
    ''' counted as rows by AddDictionary.
    ''' </summary>
    Private Shared Sub AddList(ByVal list As ICollection(Of Object), ByVal context As ParserContext)
        IncreaseArrayLevel(context)
        For Each item As Object In list
            ParseJsonObject(item, Nothing, context)
        Next
        context.ArrayLevel += -1
    End Sub

    ''' <summary>
    ''' Opens an array level: it resets the item index, records the object level and parent column,
    ''' and marks that column as an array. In the fill pass an increment column restarts the output
    ''' row at its StartRow, and ParseJsonObject adds one before each write.
    ''' </summary>
    Private Shared Sub IncreaseArrayLevel(ByVal context As ParserContext)
        context.ArrayLevel += 1
        context.ArrayIndex(context.ArrayLevel) = 0
        context.ArrayObjectLevel(context.ArrayLevel) = context.ObjectLevel
        context.ArrayParentData(context.ArrayLevel) = context.Column
        context.Column.IsArray = True
        If context.Arr IsNot Nothing AndAlso context.Column.IsIncrement Then
            context.OutputRowIndex = context.Column.StartRow
        End If
    End Sub

#End Region 'ReadData

    ''' <summary>
    ''' The order is: the value of the __next column, then the first link gathered during the
    ''' metadata pass, then ParserJsonSpecial, then ParserUtils.GetNextPageUrl applied to the
    ''' current URL.
    ''' </summary>
    Private Shared Function GetNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String, ByVal metadata As Dictionary(Of String, ColumnData),
    ByVal text As String, ByVal url As String) As String
        If Not String.IsNullOrEmpty(nextUrlColumn) Then
            ' LastValue is raw JSON text, so the quotes are taken off.
            Return CStr(GetJsonTypedValue(CStr(metadata(nextUrlColumn).LastValue)))
        ElseIf nextLinks.Count > 0 Then
            Return nextLinks(0)
        End If
        Dim nextUrl As String = ParserJsonSpecial.GetNextUrl(text, url)
        If nextUrl IsNot Nothing Then
            Return nextUrl
        End If
        Return ParserUtils.GetNextPageUrl(url)
    End Function

    ''' <summary>
    ''' Used in flat key/value mode. It tries ParserJsonSpecial, then a next link anywhere in the
    ''' JSON, then ParserUtils.GetNextPageUrl on the incoming URL; empty text leaves nextUrl as it
    ''' was.
    ''' </summary>
    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        If String.IsNullOrEmpty(text) Then
            Return
        End If
        Dim newUrl As String = ParserJsonSpecial.GetNextUrl(text, nextUrl)
        If newUrl IsNot Nothing Then
            nextUrl = newUrl
            Return
        End If
        If Not FindJsonNextLink(text, nextUrl) Then
            nextUrl = ParserUtils.GetNextPageUrl(nextUrl)
        End If
    End Sub

    ''' <summary>
    ''' Parses the text raw and searches the whole tree for a next link.
    ''' </summary>
    Friend Shared Function FindJsonNextLink(ByVal text As String, ByRef nextUrl As String) As Boolean
        Return FindJsonNextLink(JsonHelper.ParseJsonRaw(text), nextUrl)
    End Function

    ''' <summary>
    ''' nextUrl changes only when a link is found.
    ''' </summary>
    Friend Shared Function FindJsonNextLink(ByVal json As Object, ByRef nextUrl As String) As Boolean
        Dim nl As New ParserJsonNextLink
        If nl.ParseJsonNextLink(json, Nothing) Then
            nextUrl = nl.NextLink
            Return True
        End If
        Return False
    End Function


    ' Convert s value to typed value: string, int, double, long, Boolean, Date
    Friend Shared Function GetJsonFinanceTypedValue(ByVal s As String) As Object
        ' Like GetJsonTypedValue, except that a value typed as a lone dash string becomes Nothing,
        ' so it reads as empty.
        Dim o As Object = GetJsonTypedValue(s)
        If "-".Equals(o) Then
            Return Nothing
        End If
        Return o
    End Function

    ''' <summary>
    ''' Input is raw JSON value text. Quoted text is unwrapped, then typed in this order: percent,
    ''' number with a dot, boolean, Int32, date; whatever matches none of these stays text.
    ''' </summary>
    Friend Shared Function GetJsonTypedValue(ByVal s As String) As Object
        If String.IsNullOrEmpty(s) Then
            Return s
        End If
        ' A pair of quotes with nothing inside gives an empty string. Unwrapped text still goes
        ' through the number and date checks, so a quoted 12.5 becomes a number.
        If s.Length > 1 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
            If s.Length = 2 Then
                Return String.Empty
            End If
            s = s.Substring(1, s.Length - 2)
            If s.EndsWith(")\/", StringComparison.Ordinal) AndAlso s.StartsWith("\/Date(", StringComparison.OrdinalIgnoreCase) Then
                ' A leading sign is allowed, a trailing zone offset is ignored, and text that does
                ' not parse stays text. Example: "\/Date(1000)\/" is one second after EpochZero.
                Dim body As String = s.Substring(7, s.Length - 10)
                ' The sign search starts at index 1, so a leading minus is not taken for a zone:
                ' -500+0100 keeps -500.
                Dim zone As Integer = If(body.Length > 1, body.IndexOfAny(New Char() {"+"c, "-"c}, 1), -1)
                If zone > 0 Then body = body.Substring(0, zone)
                Dim value As Long
                If Long.TryParse(body, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, value) Then
                    Return EpochZero.AddMilliseconds(value)
                End If
            End If
            s = JsonHelper.UnquoteValue(s)
        ElseIf String.Equals(s, "null", StringComparison.Ordinal) OrElse
           String.Equals(s, "Infinity", StringComparison.Ordinal) OrElse
           String.Equals(s, "Infinity%", StringComparison.Ordinal) OrElse
           String.Equals(s, "+inf%", StringComparison.Ordinal) OrElse
           String.Equals(s, "NaN", StringComparison.Ordinal) Then
            ' Only unquoted text reaches this: the bare tokens null, Infinity and NaN and the two
            ' percent forms give Nothing.
            Return Nothing
        End If
        ' Percent text becomes a fraction, so 12.5% gives 0.125; percent text that does not parse
        ' is returned as is.
        If s.EndsWith("%", StringComparison.Ordinal) Then
            Dim value As Double
            If Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, value) Then
                Return value / 100
            End If
            Return s
        End If
        Dim p As Integer = s.IndexOf("."c)
        If p > 0 Then
            ' Up to 15 characters (16 with a leading minus) parse as Double; longer numbers use
            ' Decimal to keep their digits.
            If (s.Length < 16 OrElse (s(0) = "-"c AndAlso s.Length < 17)) Then
                Dim value As Double
                If Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, value) Then
                    ' More than 8 digits after the dot are rounded to 4 places, so 1.123456789
                    ' gives 1.1235.
                    If p + 9 < s.Length Then
                        ' round double value to avoid difference
                        Return Math.Round(value, 4)
                    End If
                    Return value
                End If
            Else
                Dim decimalValue As Decimal
                If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, decimalValue) Then
                    Return decimalValue
                End If
            End If
            Dim dt As DateTime
            ' Text with a dot that is not a number is tried as an ISO date-time with T at index
            ' 10, which covers fractional seconds.
            If s.Length > 10 AndAlso s(10) = "T"c AndAlso
               DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dt) Then
                Return dt
            End If
            Return s
        ElseIf String.Equals(s, "true", StringComparison.Ordinal) Then
            Return True
        ElseIf String.Equals(s, "false", StringComparison.Ordinal) Then
            Return False
        ElseIf Int32.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, p) Then
            ' Whole numbers in Int32 range return an Integer, allowing surrounding spaces, a sign
            ' and thousands separators, so 1,234 gives 1234. Larger whole numbers fall through and
            ' stay text unless a date check matches.
            Return p
        End If
        p = s.IndexOf("-"c)
        ' Needs at least two dashes with the first one not at the start, as in yyyy-MM-dd text;
        ' the exact formats are tried first, then ISO with T at index 10.
        If p > 0 AndAlso s.LastIndexOf("-"c) > p Then
            Dim dt As DateTime
            If DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            End If
            If s.Length > 10 AndAlso s(10) = "T"c AndAlso
               DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dt) Then
                Return dt
            End If
        End If
        Return s
    End Function


#End Region 'Public Functions

End Class
End Namespace
