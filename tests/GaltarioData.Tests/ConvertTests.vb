Imports System.IO
Imports Xunit

''' <summary>
''' The convert jobs: CSV, fixed-width text, JSON, XML and HTML tables in, TXT, CSV and JSON out;
''' the bare SELECT over a file, show-roots and a missing input file.
''' </summary>
Public Class ConvertTests

    ''' <summary>
    ''' Writes the input into a new folder and converts it to o.txt, o.csv and o.json with the
    ''' options; returns the three files' texts with LF line ends.
    ''' </summary>
    Private Shared Function ConvertToAll(inputName As String, content As String, ParamArray options() As String) As String()
        ' Each call gets its own folder, so the three runs share one input and differ only in the
        ' output name; the output format follows that name's extension, as the three expected
        ' texts show.
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, inputName), content)
        Dim result As New List(Of String)
        For Each outputName In {"o.txt", "o.csv", "o.json"}
            Dim args As New List(Of String) From {"convert", inputName, outputName}
            args.AddRange(options)
            ' The input is passed by bare name, so Run resolves it against the folder it is given;
            ' options go after the input and output names.
            Dim r = Program.Run(folder, args.ToArray())
            ' The tool's console text is the assertion message, so a failing run shows why it
            ' failed.
            Assert.True(r.ExitCode = 0, r.Output)
            ' Line ends are made LF so the expected strings can use vbLf whatever line end the
            ' writer used.
            result.Add(File.ReadAllText(Path.Combine(folder, outputName)).Replace(vbCrLf, vbLf))
        Next
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub CommaAndSemicolonCsvWithQuotedFields()
        ' Quoted fields keep their commas, and a doubled quote inside quotes reads as one quote,
        ' so the second name is Say "hi".
        Dim comma = ConvertToAll("a.csv", "id,name,price" & vbLf & "1,""Smith, John"",10.5" & vbLf & "2,""Say """"hi"""""",20" & vbLf)
        ' In the text output, text columns are padded on the right and number columns on the left.
        ' The name column is 11 wide, the length of Smith, John, so Say "hi" (8 characters) gets
        ' three pad spaces before the one-space gap.
        Assert.Equal("id name        price" & vbLf & " 1 Smith, John  10.5" & vbLf & " 2 Say ""hi""       20" & vbLf, comma(0))
        ' CSV output quotes the header and every value of a text column, doubling inner quotes
        ' again, and leaves number columns bare.
        Assert.Equal("id,""name"",price" & vbLf & "1,""Smith, John"",10.5" & vbLf & "2,""Say """"hi"""""",20" & vbLf, comma(1))
        ' JSON output writes one row object per line, starts each later row with a comma, writes
        ' numbers bare and escapes inner quotes with a backslash.
        Assert.Equal("[{""id"":1,""name"":""Smith, John"",""price"":10.5}" & vbLf & ",{""id"":2,""name"":""Say \""hi\"""",""price"":20}" & vbLf & "]" & vbLf, comma(2))

        ' A semicolon file reads its decimal commas as numbers.
        Dim semicolon = ConvertToAll("b.csv", "id;name;price" & vbCrLf & "1;""Smith; John"";10,5" & vbCrLf & "2;B;20" & vbCrLf)
        ' The CRLF input gives the same LF output, and 10,5 comes out as 10.5 in all three formats
        ' while the semicolon inside quotes stays part of the name.
        Assert.Equal("id name        price" & vbLf & " 1 Smith; John  10.5" & vbLf & " 2 B              20" & vbLf, semicolon(0))
        Assert.Equal("id,""name"",price" & vbLf & "1,""Smith; John"",10.5" & vbLf & "2,""B"",20" & vbLf, semicolon(1))
        Assert.Equal("[{""id"":1,""name"":""Smith; John"",""price"":10.5}" & vbLf & ",{""id"":2,""name"":""B"",""price"":20}" & vbLf & "]" & vbLf, semicolon(2))
    End Sub

    <Fact>
    Public Sub FixedWidthText()
        ' The values line up under the header words, so Smith, John stays one value despite its
        ' comma and space, and code is a text column because its values are not numbers.
        Dim text = ConvertToAll("c.txt", "code name        price" & vbLf & "A1   Smith, John  10.5" & vbLf & "B22  Jones          20" & vbLf)
        ' The text output repeats the input exactly, since the widths the tool computes match the
        ' input's own layout.
        Assert.Equal("code name        price" & vbLf & "A1   Smith, John  10.5" & vbLf & "B22  Jones          20" & vbLf, text(0))
        Assert.Equal("""code"",""name"",price" & vbLf & """A1"",""Smith, John"",10.5" & vbLf & """B22"",""Jones"",20" & vbLf, text(1))
        Assert.Equal("[{""code"":""A1"",""name"":""Smith, John"",""price"":10.5}" & vbLf & ",{""code"":""B22"",""name"":""Jones"",""price"":20}" & vbLf & "]" & vbLf, text(2))
    End Sub

    <Fact>
    Public Sub NestedJsonWithRootPath()
        Dim json = "{""users"":[{""id"":1,""name"":""Ann""},{""id"":2,""name"":""Bob""},{""id"":3,""name"":""Cy""}]," &
                   """orders"":{""list"":[{""no"":""A-1"",""total"":10.5,""user"":{""id"":1}},{""no"":""B-2"",""total"":7,""user"":{""id"":2}}]}}"
        ' The dotted path walks from the top object into orders and then list, so the users array
        ' is never read.
        Dim orders = ConvertToAll("n.json", json, "-RootPath=orders.list")
        ' The nested user object is flattened into a user_id column, the parent key and child key
        ' joined by an underscore.
        Assert.Equal("no  total user_id" & vbLf & "A-1  10.5       1" & vbLf & "B-2     7       2" & vbLf, orders(0))
        Assert.Equal("""no"",total,user_id" & vbLf & """A-1"",10.5,1" & vbLf & """B-2"",7,2" & vbLf, orders(1))
        Assert.Equal("[{""no"":""A-1"",""total"":10.5,""user_id"":1}" & vbLf & ",{""no"":""B-2"",""total"":7,""user_id"":2}" & vbLf & "]" & vbLf, orders(2))
    End Sub

    <Fact>
    Public Sub XmlWithRepeatedElementsAndAttributes()
        Dim xml = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<catalog>" & vbLf &
                  "  <book id=""b1"" lang=""en""><title>Alpha</title><price>10.5</price></book>" & vbLf &
                  "  <book id=""b2"" lang=""fr""><title>Beta &amp; Co</title><price>7</price></book>" & vbLf & "</catalog>" & vbLf
        ' Each repeated book element becomes a row; its attributes give the first columns and its
        ' child elements the next, and the entity &amp; is decoded.
        Dim books = ConvertToAll("x.xml", xml)
        Assert.Equal("id lang title     price" & vbLf & "b1 en   Alpha      10.5" & vbLf & "b2 fr   Beta & Co     7" & vbLf, books(0))
        Assert.Equal("""id"",""lang"",""title"",price" & vbLf & """b1"",""en"",""Alpha"",10.5" & vbLf & """b2"",""fr"",""Beta & Co"",7" & vbLf, books(1))
        Assert.Equal("[{""id"":""b1"",""lang"":""en"",""title"":""Alpha"",""price"":10.5}" & vbLf & ",{""id"":""b2"",""lang"":""fr"",""title"":""Beta & Co"",""price"":7}" & vbLf & "]" & vbLf, books(2))
    End Sub

    <Fact>
    Public Sub HtmlPageSecondTable()
        Dim html = "<!DOCTYPE html>" & vbLf & "<html><head><title>T</title></head><body>" & vbLf &
                   "<table><tr><th>k</th><th>v</th></tr><tr><td>x</td><td>1</td></tr><tr><td>y</td><td>2</td></tr><tr><td>z</td><td>3</td></tr></table>" & vbLf &
                   "<p>between</p>" & vbLf &
                   "<table><tr><th>code</th><th>amount</th></tr><tr><td>A</td><td>1,234.5</td></tr><tr><td>B &amp; C</td><td>2</td></tr></table>" & vbLf &
                   "</body></html>" & vbLf
        ' -RootPath=2 counts tables from one in page order, so the k,v table is skipped.
        Dim second = ConvertToAll("h.htm", html, "-RootPath=2")
        ' The thousands comma in 1,234.5 is dropped and the cell is read as the number 1234.5, so
        ' the amount column is unquoted in CSV and bare in JSON.
        Assert.Equal("code  amount" & vbLf & "A     1234.5" & vbLf & "B & C      2" & vbLf, second(0))
        Assert.Equal("""code"",amount" & vbLf & """A"",1234.5" & vbLf & """B & C"",2" & vbLf, second(1))
        Assert.Equal("[{""code"":""A"",""amount"":1234.5}" & vbLf & ",{""code"":""B & C"",""amount"":2}" & vbLf & "]" & vbLf, second(2))
    End Sub

    <Fact>
    Public Sub BareSelectFiltersOnAnyColumnAndSorts()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "data.csv"), "id,a,b" & vbLf & "1,1,zeta" & vbLf & "2,3,alpha" & vbLf & "3,2,mid" & vbLf & "4,5,beta" & vbLf)
        ' The whole query is one argument and no output is named, so the result prints as a text
        ' table. WHERE a > 1 keeps a = 3, 2 and 5, ORDER BY b gives alpha, beta, mid, and the
        ' columns follow the SELECT order, not the file's.
        Dim r = Program.Run(folder, "SELECT b, a FROM data.csv WHERE a > 1 ORDER BY b")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("b     a" & vbLf & "alpha 3" & vbLf & "beta  5" & vbLf & "mid   2" & vbLf, r.Output.Replace(vbCrLf, vbLf))

        ' WHERE reads the file's rows, so it may name a column that is not selected.
        r = Program.Run(folder, "SELECT b FROM data.csv WHERE id >= 3 ORDER BY b DESC")
        ' id >= 3 keeps ids 3 and 4, whose b values mid and beta sort descending.
        Assert.Equal("b" & vbLf & "mid" & vbLf & "beta" & vbLf, r.Output.Replace(vbCrLf, vbLf))

        ' An empty cell stays null through WHERE and ORDER BY.
        File.WriteAllText(Path.Combine(folder, "n.csv"), "id,note" & vbLf & "1," & vbLf & "2,x" & vbLf)
        ' A trailing argument names an output file; id DESC puts row 2 first, and row 1's empty
        ' note comes out as JSON null, not an empty string.
        Assert.Equal(0, Program.Run(folder, "SELECT id, note FROM n.csv WHERE id > 0 ORDER BY id DESC", "n.json").ExitCode)
        Assert.Equal("[{""id"":2,""note"":""x""}" & vbLf & ",{""id"":1,""note"":null}" & vbLf & "]" & vbLf,
                     File.ReadAllText(Path.Combine(folder, "n.json")).Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub ToFilesWritesAFilePerRowNamedByTheOutputColumn()
        Dim folder = Program.NewFolder()
        ' The second row's content is quoted because it holds a comma.
        File.WriteAllText(Path.Combine(folder, "files.csv"), "content,name" & vbLf & "hello,a" & vbLf & """x, y"",b" & vbLf)
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        ' In out/name.txt the name part picks the column whose value names each file, keeping the
        ' .txt extension; the remaining content column becomes each file's text.
        Dim r = Program.Run(folder, "convert", "files.csv", "out/name.txt", "-ToFiles")
        Assert.True(r.ExitCode = 0, r.Output)
        ' Each file holds the bare value, with no header, quotes or line end.
        Assert.Equal("hello", File.ReadAllText(Path.Combine(folder, "out", "a.txt")))
        Assert.Equal("x, y", File.ReadAllText(Path.Combine(folder, "out", "b.txt")))
    End Sub

    <Fact>
    Public Sub ShowRootsOfJsonAndXml()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "data.json"), "{""meta"":{""count"":2},""data"":{""items"":[{""id"":1,""tags"":{""color"":""red""}},{""id"":2}]}}")
        File.WriteAllText(Path.Combine(folder, "data.xml"), "<catalog><book id=""1""><title>A</title></book><book id=""2""><title>B</title></book></catalog>")
        ' Each path is listed once, parent before children, in the order keys first appear; array
        ' items are merged, so tags and tags.color show up though only the first item has them.
        Dim json = Program.Run(folder, "show-roots", "data.json")
        Assert.Equal(0, json.ExitCode)
        Assert.Equal("meta" & vbLf & "meta.count" & vbLf & "data" & vbLf & "data.items" & vbLf & "data.items.id" & vbLf &
                     "data.items.tags" & vbLf & "data.items.tags.color" & vbLf, json.Output.Replace(vbCrLf, vbLf))
        Dim xml = Program.Run(folder, "show-roots", "data.xml")
        Assert.Equal(0, xml.ExitCode)
        ' Attributes and child elements are listed alike, and the repeated book element appears
        ' only once.
        Assert.Equal("catalog" & vbLf & "catalog.book" & vbLf & "catalog.book.id" & vbLf & "catalog.book.title" & vbLf, xml.Output.Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub SetFillsNamesAndAddAddsColumns()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "d.csv"), "a,b" & vbLf & "1,x" & vbLf)
        ' -Set=n=out makes {n} stand for out both in the output name, giving out.csv, and in the
        ' -Add value.
        Dim r = Program.Run(folder, "convert", "d.csv", "{n}.csv", "-Set=n=out", "-Add=c={n}")
        Assert.Equal(0, r.ExitCode)
        ' The added column c comes before the file's columns and its value is written unquoted,
        ' while the text column b is quoted.
        Assert.Equal("c,a,""b""" & vbLf & "out,1,""x""" & vbLf, File.ReadAllText(Path.Combine(folder, "out.csv")).Replace(vbCrLf, vbLf))
    End Sub

    ''' <summary>
    ''' The cases cover exponent numbers kept as written, a lone quote kept as a one-quote value,
    ''' and a control character escaped in JSON. They also cover JSON escapes decoded, /Date(ms)/
    ''' values one day either side of the epoch written as dates, and fixed-width lines shorter than
    ''' the header giving empty cells. The rest are an empty XML element giving an empty cell, an
    ''' HTML row with no closing tag, and a date-time read from the input's file name.
    ''' </summary>
    <Theory>
    <InlineData("d.csv", "a,b" & vbLf & "1E+29,x" & vbLf & "1E-30,y" & vbLf, "o.csv", Nothing, "a,""b""" & vbLf & "1E+29,""x""" & vbLf & "1E-30,""y""" & vbLf)>
    <InlineData("q.csv", "a,b" & vbLf & "1,""" & vbLf, "o.csv", Nothing, "a,""b""" & vbLf & "1,""""""""" & vbLf)>
    <InlineData("j.csv", "a,b" & vbLf & "1,x" & vbBack & "y" & vbLf, "o.json", Nothing, "[{""a"":1,""b"":""x\u0008y""}" & vbLf & "]" & vbLf)>
    <InlineData("u.json", "[{""id"":1,""note"":""\u0041 C:\\users""}]", "o.csv", Nothing, "id,""note""" & vbLf & "1,""A C:\users""" & vbLf)>
    <InlineData("dt.json", "[{""id"":1,""d"":""\/Date(-86400000)\/""},{""id"":2,""d"":""\/Date(86400000+0100)\/""}]", "o.csv", Nothing, "id,d" & vbLf & "1,1969-12-31" & vbLf & "2,1970-01-02" & vbLf)>
    <InlineData("s.txt", "code name        price" & vbLf & "A1   Smith, John  10.5" & vbLf & "B22" & vbLf & "C3   Jo" & vbLf, "o.csv", Nothing, """code"",""name"",price" & vbLf & """A1"",""Smith, John"",10.5" & vbLf & """B22"",""""," & vbLf & """C3"",""Jo""," & vbLf)>
    <InlineData("m.xml", "<rows><row><id/><name>Ann</name></row><row><id>2</id><name>Bob</name></row><row><id>3</id><name>Cy</name></row></rows>", "o.csv", Nothing, "id,""name""" & vbLf & ",""Ann""" & vbLf & "2,""Bob""" & vbLf & "3,""Cy""" & vbLf)>
    <InlineData("t.htm", "<html><body><table><tr><th>a</th><th>b</th></tr><tr><td>1</td><td>2</td><tr><td>3</td><td>4</td></tr></table></body></html>", "o.csv", Nothing, "a,b" & vbLf & "1,2" & vbLf & "3,4" & vbLf)>
    <InlineData("data-20240315-142536.csv", "a" & vbLf & "1" & vbLf, "o.csv", "-Add=dt=FileNameDateTime()", "dt,a" & vbLf & "2024-03-15 14:25:36,1" & vbLf)>
    Public Sub ConvertKeepsRareValuesShortLinesAndMissingTags(inputName As String, content As String, outputName As String, options As String, expected As String)
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, inputName), content)
        ' A Nothing option adds no argument at all rather than an empty one.
        Dim r = If(options Is Nothing, Program.Run(folder, "convert", inputName, outputName), Program.Run(folder, "convert", inputName, outputName, options))
        ' The console output must also be empty, so any warning about these inputs fails the test.
        Assert.True(r.ExitCode = 0 AndAlso r.Output = "", r.Output)
        Assert.Equal(expected, File.ReadAllText(Path.Combine(folder, outputName)).Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub ConvertEndsWhenFirstRowIsPastTheEndAndReadsATableNamedLikeAUrl()
        Dim folder = Program.NewFolder()
        File.WriteAllText(Path.Combine(folder, "log_http"), "a,b" & vbLf & "1,2" & vbLf)
        ' The source name contains http yet is read as a local file, and -csv with no output name
        ' prints CSV to the console.
        Dim r = Program.Run(folder, "convert", "SELECT * FROM log_http", "-csv")
        Assert.Equal(0, r.ExitCode)
        ' Trim drops the trailing line end.
        Assert.Equal("a,b" & vbLf & "1,2", r.Output.Replace(vbCrLf, vbLf).Trim())
        ' Skipping more rows than the file holds leaves no data instead of waiting for a row.
        Assert.Contains("no required columns", Program.Run(folder, "convert", "log_http", "o.csv", "-FirstRow=5").Output)
    End Sub

    <Fact>
    Public Sub MissingInputFileFails()
        Dim folder = Program.NewFolder()
        Dim r = Program.Run(folder, "convert", "nosuch.csv", "out.json")
        ' A missing input ends with exit code 3 and creates no output file.
        Assert.Equal(3, r.ExitCode)
        Assert.Contains("Not found: nosuch.csv", r.Output)
        Assert.False(File.Exists(Path.Combine(folder, "out.json")))
    End Sub

End Class
