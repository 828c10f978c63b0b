Imports System.IO
Imports System.Text.Json
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' exec as a user types it: scripts on SQLite, MariaDB and PostgreSQL, the output formats,
''' ToFiles, -Prepare, -Parse, -FromFiles and a failing statement.
''' </summary>
Public Class ExecTests

    ''' <summary>A new folder holding a new SQLite database t.db with the rows (1, 'a&lt;b') and (2, 'c"d').</summary>
    Private Shared Function NewSQLite() As String
        ' Each call gets its own folder, so tests that use this helper never share a t.db file.
        Dim folder = Program.NewFolder()
        Assert.Equal(0, Program.Run(folder, "create-database", "t.db").ExitCode)
        ' The doubled quote in the Visual Basic literal becomes one quote in the SQL text, so the
        ' row holds c"d. The two names carry a markup character and a quote, which lets the format
        ' tests check escaping in CSV, HTML, XML and JSON.
        Dim r = Program.Run(folder, "exec", "t.db", "create table exec_t(id int, name text); insert into exec_t values(1, 'a<b'); insert into exec_t values(2, 'c""d')")
        Assert.Equal(0, r.ExitCode)
        Return folder
    End Function

    ''' <summary>
    ''' Splits the output into lines, drops the empty ones and collapses each run of spaces to one.
    ''' Column-aligned text output therefore compares as plain words: "a    b" and "1    x;y" become
    ''' "a b" and "1 x;y".
    ''' </summary>
    Private Shared Function Rows(output As String) As String()
        Return output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) String.Join(" ", s.Split(" "c, StringSplitOptions.RemoveEmptyEntries))).ToArray()
    End Function

    <Fact>
    Public Sub ExecRunsAScriptOnSQLite()
        Dim folder = Program.NewFolder()
        Program.Run(folder, "create-database", "t.db")
        ' The ';' inside 'x;y' must not split the script. Only the select prints rows, so the
        ' create and insert add nothing to the expected output.
        Dim r = Program.Run(folder, "exec", "t.db", "create table exec_s(a int, b text); insert into exec_s values(1, 'x;y'); select * from exec_s")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal({"a b", "1 x;y"}, Rows(r.Output))
        ' A second exec on the same file still sees the row, so the script's changes stayed in
        ' t.db.
        Assert.Equal({"a b", "1 x;y"}, Rows(Program.Run(folder, "exec", "t.db", "select * from exec_s").Output))

        ' A table named as a decimal number is one name, not a schema and a name.
        Program.Run(folder, "exec", "t.db", "create table ""15.62""(a int); insert into ""15.62"" values(1)")
        ' A command that is only a quoted-free table name prints that table's rows, here header a
        ' and the single row 1.
        Assert.Equal({"a", "1"}, Rows(Program.Run(folder, "exec", "t.db", "15.62").Output))
    End Sub

    <Fact>
    Public Sub ExecRunsAScriptWithDelimiterOnMariaDb()
        Dim folder = Program.NewFolder()
        ' The server database is shared between runs, so both objects are dropped before the
        ' script runs. The output of this cleanup is not checked.
        Program.Run(folder, "exec", Program.MariaDb, "DROP PROCEDURE IF EXISTS exec_p; DROP TABLE IF EXISTS exec_m", "-NoWarnings")
        ' DELIMITER $$ switches the terminator so the semicolons inside the procedure body stay
        ' part of CREATE PROCEDURE, and DELIMITER ; switches back. The # comment after CALL holds
        ' a ';' that must not start a statement. "it's" in double quotes checks that quote form.
        File.WriteAllText(Path.Combine(folder, "s.sql"), String.Join(vbLf,
            "DROP TABLE IF EXISTS exec_m;", "CREATE TABLE exec_m(a int, s varchar(10));",
            "DELIMITER $$", "CREATE PROCEDURE exec_p()", "BEGIN", "  INSERT INTO exec_m VALUES(1, 'x;y');", "  INSERT INTO exec_m VALUES(2, ""it's"");", "END$$", "DELIMITER ;",
            "CALL exec_p(); # runs both inserts;", "SELECT a, s FROM exec_m ORDER BY a;", "SELECT count(*) AS n FROM exec_m;"))
        Dim r = Program.Run(folder, "exec", Program.MariaDb, "s.sql")
        ' The table was dropped at the start of the test, so the script's own DROP IF EXISTS makes
        ' the server send an Unknown table note, yet the exit code stays 0. The rows 1 and 2 prove
        ' the procedure body ran as one statement.
        Assert.Equal(0, r.ExitCode)
        ' The note of the server is printed first.
        Assert.Equal({"Unknown table 'gsqltest.exec_m'", "a s", "1 x;y", "2 it's", "n", "2"}, Rows(r.Output))
    End Sub

    <Fact>
    Public Sub ExecRunsAScriptWithDollarQuotesOnPostgreSql()
        Dim folder = Program.NewFolder()
        ' The $body$ quotes keep the body's semicolons, the one in 'x;y' and the one in the notice
        ' text from splitting the script. E'it\'s' checks the backslash escape of an E-string.
        File.WriteAllText(Path.Combine(folder, "s.sql"), String.Join(vbLf,
            "DROP TABLE IF EXISTS exec_pg;", "CREATE TABLE exec_pg(a int, s varchar(10));",
            "CREATE OR REPLACE FUNCTION exec_pgf(x int) RETURNS int AS $body$", "BEGIN", "  INSERT INTO exec_pg VALUES(x, 'x;y');",
            "  RAISE NOTICE 'added %;', x;", "  RETURN x;", "END", "$body$ LANGUAGE plpgsql;",
            "SELECT exec_pgf(1) AS r;", "INSERT INTO exec_pg VALUES(2, E'it\'s');", "SELECT a, s FROM exec_pg ORDER BY a;"))
        Dim r = Program.Run(folder, "exec", Program.PostgreSql, "s.sql")
        ' Whether the DROP reports a skipped table depends on earlier runs, so that notice is
        ' removed before comparing. The function's own notice must come through whole as "added
        ' 1;".
        Assert.Equal(0, r.ExitCode)
        ' The notice is printed; a single value is a row, not a cursor name.
        Assert.Equal({"added 1;", "r", "1", "a s", "1 x;y", "2 it's"}, Rows(r.Output.Replace("table ""exec_pg"" does not exist, skipping", "")))
    End Sub

    <Theory>
    <InlineData("-CSV")>
    <InlineData("-HTM")>
    <InlineData("-XML")>
    <InlineData("-JSON")>
    Public Sub ExecWritesEachOutputFormat(format As String)
        Dim folder = NewSQLite()
        ' out.txt has the same extension for every case, so the format option alone decides the
        ' content. -Title gives the page title the HTML template uses.
        Dim r = Program.Run(folder, "exec", "t.db", "select id, name from exec_t order by id", "out.txt", format, "-Title=T")
        Assert.Equal(0, r.ExitCode)
        Dim text = File.ReadAllText(Path.Combine(folder, "out.txt"))
        Select Case format
            Case "-CSV"
                ' Numbers stay bare while the text column and its header are quoted, with an inner
                ' quote doubled. The trailing empty item in the Join makes every line end with the
                ' platform newline, the last one included.
                Assert.Equal(String.Join(Environment.NewLine, "id,""name""", "1,""a<b""", "2,""c""""d""", ""), text)
            Case "-HTM"
                ' The default template holds the title and the table.
                Assert.Matches("(?s)^<!DOCTYPE html>.*<title>T</title>.*<body>\s*<table>.*</table>\s*</body>\s*</html>\s*$", text)
                ' Only the table is parsed as XML: the cut runs from "<table>" through the 8
                ' characters of "</table>". The parse succeeds only if a<b was escaped. Value
                ' joins a row's cell texts, so the header row reads "idname".
                Dim start = text.IndexOf("<table>", StringComparison.Ordinal)
                Dim table = XElement.Parse(text.Substring(start, text.IndexOf("</table>", StringComparison.Ordinal) + 8 - start))
                Assert.Equal({"idname", "1a<b", "2c""d"}, table.Elements("tr").Select(Function(e) e.Value).ToArray())
            Case "-XML"
                ' Parsing succeeds only if both names were escaped. Each row element holds one
                ' child element per column, named after that column.
                Dim xml = XDocument.Parse(text)
                Assert.Equal("table", xml.Root.Name.LocalName)
                Assert.Equal({"a<b", "c""d"}, xml.Root.Elements("row").Select(Function(e) e.Element("name").Value).ToArray())
            Case "-JSON"
                ' The JSON is an array with one object per row. id stays a number and name a
                ' string, with its quote escaped.
                Using json = JsonDocument.Parse(text)
                    Assert.Equal(2, json.RootElement.GetArrayLength())
                    Assert.Equal(1, json.RootElement(0).GetProperty("id").GetInt32())
                    Assert.Equal("c""d", json.RootElement(1).GetProperty("name").GetString())
                End Using
        End Select
    End Sub

    <Fact>
    Public Sub ExecWritesPostgreSqlDatesAndTimesAsJsonStrings()
        ' The reader expects the provider's DateTime and TimeSpan values for date and time.
        Dim r = Program.Run(Program.NewFolder(), "exec", Program.PostgreSql, "select date '2024-01-02' as d, time '03:04:05' as t", "-JSON")
        Assert.Equal(0, r.ExitCode)
        ' With no output file the JSON goes to the console. The date is matched by its start, so
        ' any time part after it passes. The time must read exactly hh:mm:ss.
        Using json = JsonDocument.Parse(r.Output)
            Assert.StartsWith("2024-01-02", json.RootElement(0).GetProperty("d").GetString())
            Assert.Equal("03:04:05", json.RootElement(0).GetProperty("t").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub ExecToFilesWritesAFilePerRowAndNeedsAnOutputName()
        Dim folder = NewSQLite()
        ' The fn values f1 and f2, with the .txt extension of the output name, give the file
        ' names. Each file holds only the row's name value, with no header and no line end, since
        ' ReadAllText must equal the bare value.
        Dim r = Program.Run(folder, "exec", "t.db", "select 'f' || id as fn, name from exec_t", "fn.txt", "-ToFiles")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("a<b", File.ReadAllText(Path.Combine(folder, "f1.txt")))
        Assert.Equal("c""d", File.ReadAllText(Path.Combine(folder, "f2.txt")))
        Dim noName = Program.Run(folder, "exec", "t.db", "select 'f' || id as fn, name from exec_t", "-ToFiles")
        ' Without an output name, -ToFiles gives exit code 2 and a message about the output file
        ' name.
        Assert.Equal(2, noName.ExitCode)
        Assert.Contains("output file name", noName.Output)
    End Sub

    <Fact>
    Public Sub ExecRunsATaskListWhoseHeaderStartsWithFileName()
        Dim folder = NewSQLite()
        File.WriteAllText(Path.Combine(folder, "q.sql"), "select name from exec_t where id = @id")
        ' Each row after the header names a SQL file and gives @id for it. Rows run in list order,
        ' so id 2 prints before id 1, each with its own header.
        File.WriteAllText(Path.Combine(folder, "list.txt"), "FileName,id" & vbLf & "q.sql,2" & vbLf & "q.sql,1" & vbLf)
        Dim r = Program.Run(folder, "exec", "t.db", "@list.txt")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal({"name", "c""d", "name", "a<b"}, Rows(r.Output))
    End Sub

    <Fact>
    Public Sub ExecPreparePrintsTheQueryWithSetValues()
        Dim folder = NewSQLite()
        ' -Set lists values separated by ';', and -Prepare prints the query with them put in
        ' place. The number 2 is written bare, and the text it's is quoted with its quote doubled
        ' as 'it''s'.
        Dim r = Program.Run(folder, "exec", "t.db", "select * from exec_t where id = @id and name = @name", "-Set=id=2;name=it's", "-Prepare")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("select * from exec_t where id = 2 and name = 'it''s'", r.Output.Trim())
        ' With a PostgreSQL connection the :name form is the one replaced, and the text x becomes
        ' 'x'.
        Dim pg = Program.Run(folder, "exec", Program.PostgreSql, "select :a as a", "-Set=a=x", "-Prepare")
        Assert.Equal("select 'x' as a", pg.Output.Trim())
        ' Parameters parted by a comma alone are each replaced.
        Assert.Equal("select 1,2", Program.Run(folder, "exec", "t.db", "select @a,@b", "-Set=a=1;b=2", "-Prepare").Output.Trim())
        Assert.Equal("select 1,2", Program.Run(folder, "exec", Program.PostgreSql, "select :a,:b", "-Set=a=1;b=2", "-Prepare").Output.Trim())
    End Sub

    <Fact>
    Public Sub ExecParsePrintsEachSplitCommand()
        Dim folder = Program.NewFolder()
        ' The first line has the '-- print' form, which -Parse shows as an internal command rather
        ' than SQL. The ';' inside the insert's string does not split the statement. Each command
        ' prints without its terminator.
        File.WriteAllText(Path.Combine(folder, "s.sql"), String.Join(vbLf, "-- print Start;", "create table exec_x(a int);", "insert into exec_x values(';');"))
        Dim r = Program.Run(folder, "exec", "t.db", "s.sql", "-Parse")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal({"-- Internal Command Start", "Start", "-- Internal Command End",
                      "-- Command Start", "create table exec_x(a int)", "-- Command End",
                      "-- Command Start", "insert into exec_x values(';')", "-- Command End"},
                     r.Output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The database file must still be absent, because -Parse only splits and prints the
        ' script.
        Assert.False(File.Exists(Path.Combine(folder, "t.db")))
    End Sub

    <Fact>
    Public Sub ExecFromFilesInsertsARowPerFile()
        Dim folder = NewSQLite()
        Directory.CreateDirectory(Path.Combine(folder, "in"))
        File.WriteAllText(Path.Combine(folder, "in", "one.txt"), "it's")
        File.WriteAllText(Path.Combine(folder, "in", "two.txt"), "2")
        ' Only the two .txt files match the mask; skip.csv checks that other files are left out.
        File.WriteAllText(Path.Combine(folder, "in", "skip.csv"), "x")
        Program.Run(folder, "exec", "t.db", "create table exec_files(fn text, body text)")
        ' @filename takes each file's name without its extension and @text its content, giving one
        ' insert per matching file.
        Dim r = Program.Run(folder, "exec", "t.db", "insert into exec_files(fn, body) values(@filename, @text)", "-FromFiles=in/*.txt")
        Assert.Equal(0, r.ExitCode)
        ' The rows are ordered by fn, so one comes before two. -NoHeaders drops the header line,
        ' and text values are quoted in the CSV output.
        Assert.Equal({"""one"",""it's""", """two"",""2"""}, Rows(Program.Run(folder, "exec", "t.db", "select fn, body from exec_files order by fn", "-CSV", "-NoHeaders").Output))
        ' With -FromFiles, a command that uses none of the file parameters gives exit code 2.
        Dim noMarker = Program.Run(folder, "exec", "t.db", "insert into exec_files(fn) values('x')", "-FromFiles=in/*.txt")
        Assert.Equal(2, noMarker.ExitCode)
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    <InlineData("postgresql")>
    Public Sub ExecFailingStatementPrintsTheMessageAndExits4(server As String)
        Dim folder = Program.NewFolder()
        ' SQLite is given by a file name in the test folder, the servers by connection strings
        ' from Program.
        Dim connection = If(server = "mariadb", Program.MariaDb, If(server = "postgresql", Program.PostgreSql, "t.db"))
        If server = "sqlite" Then Program.Run(folder, "create-database", "t.db")
        Dim r = Program.Run(folder, "exec", connection, "select a from exec_nosuch")
        ' All three servers share exit code 4 and a message that names the missing table.
        Assert.Equal(4, r.ExitCode)
        Assert.Contains("exec_nosuch", r.Output)
    End Sub

End Class
