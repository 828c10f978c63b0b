Imports System.IO
Imports Galtario.Data.Converters.Parsers
Imports Xunit

''' <summary>
''' The rules convert rests on: which parser InputConverter picks for a text, its fallback and
''' parameters, and how DataCleaner types the parsed columns.
''' </summary>
Public Class ParserRuleTests

    ''' <summary>
    ''' Arguments alternate name, value. Keys match regardless of case, and a repeated name keeps
    ''' its last value.
    ''' </summary>
    Private Shared Function Params(ParamArray pairs() As Object) As IDictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To pairs.Length - 1 Step 2
            d(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return d
    End Function

    <Theory>
    <InlineData("", Nothing)>
    <InlineData("{""a"":1}", "ParserJson")>
    <InlineData("<!DOCTYPE html><html><body><table><tr><td>1</td></tr></table></body></html>", "ParserHTML")>
    <InlineData("<table><tr><td>1</td></tr></table>", "ParserHTML")>
    <InlineData("<?xml version=""1.0""?><r><a>1</a></r>", "ParserXml")>
    <InlineData("<r><a>1</a><a>2</a></r>", "ParserXml")>
    <InlineData("a;b" & vbLf & "1;2", "ParserCsv")>
    <InlineData("a" & vbTab & "b" & vbLf & "1" & vbTab & "2", "ParserCsv")>
    <InlineData("id name" & vbLf & "1  Ann", "ParserText")>
    Public Sub ParserIsChosenByContent(text As String, parserName As String)
        ' Empty text gets no parser, and the null-conditional compares Nothing with Nothing.
        ' Markup holding a table goes to the HTML parser with or without a doctype. Semicolon- or
        ' tab-separated lines go to CSV, space-aligned columns to the text parser.
        Dim parser = InputConverter.GetParser(text, Params())
        Assert.Equal(parserName, parser?.GetType().Name)
    End Sub

    <Fact>
    Public Sub ParameterOverridesTheContent()
        ' A separator given makes any text CSV.
        Assert.IsType(Of ParserCsv)(InputConverter.GetParser("id name" & vbLf & "1 Ann", Params("InputSeparator", " ")))
    End Sub

    <Fact>
    Public Sub BrokenXmlIsReadAsHtmlAndQuotedColumnsAreKeptPerText()
        Dim p = Params()
        Dim data As Object(,) = Nothing
        Dim parser As IParser = Nothing
        ' The unclosed br makes the text invalid XML, so it falls back to HTML. Data is indexed
        ' (column, row), with the header at row 0 and the cell 1 read as the number 1.0.
        InputConverter.GetTextData("<root><table><tr><th>a</th></tr><tr><td>1<br></td></tr></table></root>", p, data, parser, True)
        Assert.IsType(Of ParserHTML)(parser)
        Assert.Equal(Of Object)("a", data(0, 0))
        Assert.Equal(Of Object)(1.0, data(0, 1))

        ' A CSV parse leaves its quoted columns in the parameters; the next, other parse removes them.
        InputConverter.GetTextData("code,n" & vbLf & """12"",12" & vbLf, p, data, parser, True)
        ' Only code had a quoted value, so its "12" stays text while n becomes 12.0.
        Assert.Equal({"code"}, DirectCast(p("QuotedColumns"), IList(Of String)))
        Assert.Equal(Of Object)("12", data(0, 1))
        Assert.Equal(Of Object)(12.0, data(1, 1))
        ' The JSON parse quotes no columns and removes the entry left by the CSV parse.
        InputConverter.GetTextData("{""a"":1}", p, data)
        Assert.False(p.ContainsKey("QuotedColumns"))
    End Sub

    <Fact>
    Public Sub DetectTextEncodingReadsTheDeclaration()
        ' The declared charset picks the code page. Text with no declaration gets UTF-8 without a
        ' byte order mark, hence the empty preamble.
        Assert.Equal(28591, InputConverter.DetectTextEncoding("<?xml version=""1.0"" encoding=""iso-8859-1""?><r/>").CodePage)
        Assert.Equal(20127, InputConverter.DetectTextEncoding("<html><head><meta charset=""us-ascii""></head></html>").CodePage)
        Dim utf8 = InputConverter.DetectTextEncoding("a,b")
        Assert.Equal(65001, utf8.CodePage)
        Assert.Empty(utf8.GetPreamble())
    End Sub

    ''' <summary>A (column, row) array with the names in row 0.</summary>
    Private Shared Function Table(names As String(), ParamArray rows()() As Object) As Object(,)
        ' The second bound is rows.Length, giving one extra row for the names; data row r lands at
        ' index r + 1.
        Dim arr(names.Length - 1, rows.Length) As Object
        For c = 0 To names.Length - 1
            arr(c, 0) = names(c)
            For r = 0 To rows.Length - 1
                arr(c, r + 1) = rows(r)(c)
            Next
        Next
        Return arr
    End Function

    <Fact>
    Public Sub CleanerReadsNumberFormatsAndEmptyValues()
        ' Each column is read in its own format. 1,234.5 has a thousands comma, 10,5 a decimal
        ' comma, and 12.5% becomes 0.125 while N/A becomes empty. Column text stays text because
        ' of x, so its 12 is kept as a string, and zip keeps its leading zeros.
        Dim arr = Table({"dot", "comma", "pct", "text", "zip"},
                        {"1,234.5", "10,5", "12.5%", "x", "007"},
                        {"2", "20", "N/A", "12", "010"})
        DataCleaner.CleanArray(arr)
        Assert.Equal(Of Object)(1234.5, arr(0, 1))
        Assert.Equal(Of Object)(2.0, arr(0, 2))
        Assert.Equal(Of Object)(10.5, arr(1, 1))
        Assert.Equal(Of Object)(20.0, arr(1, 2))
        Assert.Equal(Of Object)(0.125, arr(2, 1))
        Assert.Null(arr(2, 2))
        Assert.Equal(Of Object)("12", arr(3, 2))
        Assert.Equal(Of Object)("007", arr(4, 1))
    End Sub

    <Fact>
    Public Sub CleanerHonoursTheColumnSetsAndDateFormat()
        Dim arr = Table({"s", "n", "d"}, {"12", "007", "01/02/2024"}, {"13", "010", "03/04/2024"})
        ' The sets decide the type whatever the content: s stays text and n turns 007 into 7.0.
        ' MM/dd/yyyy reads 01/02/2024 as January 2.
        InputConverter.CleanArray(Params("StringFieldSet", New HashSet(Of String) From {"s"}, "NumberFieldSet", New HashSet(Of String) From {"n"},
                                         "InputDateFormat", "MM/dd/yyyy"), Nothing, arr)
        Assert.Equal(Of Object)("12", arr(0, 1))
        Assert.Equal(Of Object)(7.0, arr(1, 1))
        Assert.Equal(Of Object)(New Date(2024, 1, 2), arr(2, 1))

        ' An ambiguous date column follows the preferred order, day first too.
        arr = Table({"d"}, {"01/02/2024"}, {"03/04/2024"})
        ' Both dates fit either order, so the given day-first format wins: 01/02/2024 is February
        ' 1.
        InputConverter.CleanArray(Params("InputDateFormat", "dd/MM/yyyy"), Nothing, arr)
        Assert.Equal(Of Object)(New Date(2024, 2, 1), arr(0, 1))

        ' With no format given, 13/04/2024 only fits day first, so the whole column is read day
        ' first.
        arr = Table({"d"}, {"01/02/2024"}, {"13/04/2024"})
        DataCleaner.CleanArray(arr)
        Assert.Equal(Of Object)(New Date(2024, 2, 1), arr(0, 1))
        Assert.Equal(Of Object)(New Date(2024, 4, 13), arr(0, 2))
    End Sub

    <Fact>
    Public Sub ColumnStaysTextWhenARowPastTheSampleIsNoNumber()
        ' Types are detected on the first 100 rows; a later value that fails leaves the whole column as read.
        Dim rows As New List(Of Object())
        ' Rows 1 to 100 fill the detection sample with numbers; x is row 101.
        For i = 1 To 100
            rows.Add({i.ToString()})
        Next
        rows.Add({"x"})
        Dim arr = Table({"n"}, rows.ToArray())
        DataCleaner.CleanArray(arr)
        Assert.Equal(Of Object)("1", arr(0, 1))
        Assert.Equal(Of Object)("x", arr(0, 101))

        ' Without x, the same 100 rows become numbers.
        rows.RemoveAt(100)
        arr = Table({"n"}, rows.ToArray())
        DataCleaner.CleanArray(arr)
        Assert.Equal(Of Object)(1.0, arr(0, 1))
    End Sub

End Class
