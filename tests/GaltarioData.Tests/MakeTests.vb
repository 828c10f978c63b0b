Imports System.IO
Imports Xunit

''' <summary>
''' The make and import jobs: INSERT, UPDATE, DELETE, MERGE and Knex scripts from a CSV file or a
''' query, procedure and SQL-code calls per row, and import into SQLite, MariaDB and PostgreSQL.
''' </summary>
Public Class MakeTests

    ''' <summary>Runs SQL that must succeed.</summary>
    Private Shared Sub Exec(folder As String, connection As String, sql As String)
        Dim r = Program.Run(folder, "exec", connection, sql)
        ' The output is the failure message, so a failing setup statement shows the server's
        ' error.
        Assert.True(r.ExitCode = 0, r.Output)
    End Sub

    ''' <summary>Writes a small CSV file into the folder.</summary>
    Private Shared Sub Csv(folder As String, fileName As String, ParamArray lines() As String)
        ' WriteAllLines ends each line with the platform newline. The first line given is the
        ' header.
        File.WriteAllLines(Path.Combine(folder, fileName), lines)
    End Sub

    <Fact>
    Public Sub InsertWritesARowEachAndTheTotalsWithPrintTotals()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        Exec(folder, db, "CREATE TABLE make_ins (id INT NOT NULL PRIMARY KEY, name TEXT NOT NULL, price REAL)")
        ' Row 2 has an empty price and a name with a quote, so the test can check how empty values
        ' and quotes are written.
        Csv(folder, "make_ins.csv", "id,name,price", "1,Apple,1.5", "2,O'Brien,")

        Dim r = Program.Run(folder, "make", db, "make_ins.csv", "-PrintTotals")
        Assert.Equal(0, r.ExitCode)
        ' Without -Table, the target is the table named like the CSV file, make_ins.
        Assert.Contains("INSERT INTO ""make_ins"" (""id"", ""name"", ""price"") VALUES (1, 'Apple', 1.5);", r.Output)
        ' The empty price is left out of the column list instead of being written as NULL, and
        ' O'Brien has its quote doubled.
        Assert.Contains("INSERT INTO ""make_ins"" (""id"", ""name"") VALUES (2, 'O''Brien');", r.Output)
        Assert.Contains("Processed 2 insert records", r.Output)

        ' Without -PrintTotals, into a file.
        Assert.Equal(0, Program.Run(folder, "make", db, "make_ins.csv", "out.sql").ExitCode)
        ' With an output file the script goes to the file, and the totals line never appears
        ' there.
        Dim script = File.ReadAllText(Path.Combine(folder, "out.sql"))
        Assert.Contains("VALUES (2, 'O''Brien');", script)
        Assert.DoesNotContain("Processed", script)
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteFindRowsByTheTableKeyOrByKeyFields()
        Dim folder = Program.NewFolder()
        Dim pg = Program.PostgreSql
        ' The table sits on the shared server, so each run drops it and makes it again.
        Exec(folder, pg, "DROP TABLE IF EXISTS make_upd; CREATE TABLE make_upd (id INT NOT NULL PRIMARY KEY, name VARCHAR(20) NOT NULL, qty INT)")
        Csv(folder, "make_upd.csv", "id,name,qty", "1,A,5", "2,B,")

        Dim update = Program.Run(folder, "make", pg, "make_upd.csv", "-Update")
        Assert.Equal(0, update.ExitCode)
        ' -Update finds each row by the primary key id. Here the empty qty is written as NULL in
        ' SET, unlike INSERT, and names carry the public schema.
        Assert.Contains("UPDATE ""public"".""make_upd"" SET ""name"" = 'A', ""qty"" = 5 WHERE ""id"" = 1;", update.Output)
        Assert.Contains("UPDATE ""public"".""make_upd"" SET ""name"" = 'B', ""qty"" = NULL WHERE ""id"" = 2;", update.Output)
        ' -KeyFields=name moves name into WHERE and puts id into SET in its place.
        Assert.Contains("SET ""id"" = 1, ""qty"" = 5 WHERE ""name"" = 'A';", Program.Run(folder, "make", pg, "make_upd.csv", "-Update", "-KeyFields=name").Output)

        Dim delete = Program.Run(folder, "make", pg, "make_upd.csv", "-Delete")
        Assert.Contains("DELETE FROM ""public"".""make_upd"" WHERE ""id"" = 1;", delete.Output)
        Assert.Contains("DELETE FROM ""public"".""make_upd"" WHERE ""id"" = 2;", delete.Output)
        ' Two key fields are joined with AND, and the empty qty is matched with IS NULL.
        Assert.Contains("DELETE FROM ""public"".""make_upd"" WHERE ""name"" = 'B' AND ""qty"" IS NULL;", Program.Run(folder, "make", pg, "make_upd.csv", "-Delete", "-KeyFields=name,qty").Output)

        ' A key that is not in the data takes its -Set value.
        Csv(folder, "names.csv", "name", "A")
        ' names.csv has no id column, so -Table names the target and -Set=id=5 gives the key for
        ' each row.
        Dim given = Program.Run(folder, "make", pg, "names.csv", "-Table=make_upd", "-Delete", "-Set=id=5")
        Assert.Contains("DELETE FROM ""public"".""make_upd"" WHERE ""id"" = 5;", given.Output)
    End Sub

    <Theory>
    <InlineData("sqlite", "INSERT INTO ""make_mrg"" (""id"") SELECT s.""id""")>
    <InlineData("mariadb", "INSERT INTO `gsqltest`.`make_mrg` (`id`) SELECT s.`id`")>
    <InlineData("postgresql", "(SELECT 3::integer AS ""id"", NULL::integer AS ""qty"") s")>
    Public Sub MergeUpdatesAndInsertsInTheDialectOfEachServer(server As String, dialect As String)
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection(server, folder)
        ' Dropping the table first lets each run start from the single row 1.
        Exec(folder, db, "DROP TABLE IF EXISTS make_mrg")
        Exec(folder, db, "CREATE TABLE make_mrg (id INT NOT NULL PRIMARY KEY, qty INT NOT NULL DEFAULT 0)")
        Exec(folder, db, "INSERT INTO make_mrg (id, qty) VALUES (1, 1)")
        ' Row 3 has nothing to update: its one update column is NULL and not nullable. Row 4
        ' holds the long text marker, so its column keeps the default.
        Csv(folder, "make_mrg.csv", "id,qty", "1,7", "3,", "4,<...>")

        Dim make = Program.Run(folder, "make", db, "make_mrg.csv", "-Merge")
        Assert.Equal(0, make.ExitCode)
        Assert.Contains(dialect, make.Output)
        ' Row 3 has nothing to update, so no UPDATE with an empty SET list may appear.
        Assert.DoesNotContain("SET  WHERE", make.Output)

        ' import runs the merge: row 1 gets qty 7, and rows 3 and 4 are inserted with the default
        ' qty 0.
        Dim import = Program.Run(folder, "import", db, "make_mrg.csv", "-Merge")
        Assert.True(import.ExitCode = 0, import.Output)
        Dim rows = Program.Run(folder, "exec", db, "SELECT id, qty FROM make_mrg ORDER BY id", "-csv").Output
        ' The -csv output puts the platform newline between rows.
        Assert.Contains("1,7" & Environment.NewLine & "3,0" & Environment.NewLine & "4,0", rows)
    End Sub

    <Fact>
    Public Sub KnexWritesASeedThatDeletesByKeyAndInserts()
        Dim folder = Program.NewFolder()
        Dim my = Program.MariaDb
        Exec(folder, my, "DROP TABLE IF EXISTS make_knx; CREATE TABLE make_knx (id INT NOT NULL PRIMARY KEY, name VARCHAR(20))")
        Csv(folder, "make_knx.csv", "id,name", "1,A", "2,")

        ' With no output file the seed is printed with an import line, which the .js case below
        ' leaves out.
        Dim ts = Program.Run(folder, "make", my, "make_knx.csv", "-Knex")
        Assert.Equal(0, ts.ExitCode)
        Assert.Contains("import { Knex } from 'knex';", ts.Output)
        Assert.Contains("  // await knex('make_knx').truncate();", ts.Output)
        ' Existing rows are deleted by key with whereIn over the ids 1 and 2. The truncate line
        ' stays as a comment.
        Assert.Contains("  await knex('make_knx').del().whereIn('id', [1, 2]);", ts.Output)
        ' Row 2's empty name is left out of its object instead of being written as null.
        Assert.Contains("    { id: 1, name: ""A"" }," & Environment.NewLine & "    { id: 2 },", ts.Output)

        ' A .js output file gets JavaScript; -Truncate empties the table instead.
        Assert.Equal(0, Program.Run(folder, "make", my, "make_knx.csv", "seed.js", "-Knex", "-Truncate").ExitCode)
        ' The .js extension gives an exports.seed function. With -Truncate, truncate replaces the
        ' keyed delete.
        Dim js = File.ReadAllText(Path.Combine(folder, "seed.js"))
        Assert.Contains("exports.seed = function (knex) {", js)
        Assert.Contains("    .truncate()", js)
        Assert.DoesNotContain("import", js)
    End Sub

    <Fact>
    Public Sub KnexClosesEachKeyFilterAndReadsLongTypeNames()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        ' The primary key spans a and b, and b defaults to 0.
        Exec(folder, db, "CREATE TABLE make_kc (a INT NOT NULL, b INT NOT NULL DEFAULT 0, name TEXT, PRIMARY KEY (a, b))")
        Csv(folder, "make_kc.csv", "a,b,name", "1,0,x", "2,5,y")
        Dim r = Program.Run(folder, "make", db, "make_kc.csv", "-Knex")
        ' Each key filter is its own orWhere object, and the chain closes with a semicolon. Row
        ' 1's filter holds only a: 1, without its b of 0, while row 2's holds both columns.
        Assert.Contains("    .orWhere({ a: 1 })" & Environment.NewLine & "    .orWhere({ a: 2, b: 5 });", r.Output)

        ' A driver type name longer than the trace column is read as any other.
        Dim pg = Program.PostgreSql
        Exec(folder, pg, "DROP TABLE IF EXISTS make_lsn; CREATE TABLE make_lsn (id INT NOT NULL PRIMARY KEY, l TEXT)")
        ' The conn::query form reads the source from a query on the same server, and -Table names
        ' the target. The slash in the pg_lsn value is written escaped as \/.
        r = Program.Run(folder, "make", pg, pg & "::SELECT 1 AS id, '0/16B3748'::pg_lsn AS l", "-Table=make_lsn", "-Knex")
        Assert.True(r.ExitCode = 0, r.Output)
        Assert.Contains("{ id: 1, l: ""0\/16B3748"" }", r.Output)
    End Sub

    <Fact>
    Public Sub AQueryOnTheTargetConnectionIsTheSource()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        ' Row 2 has a NULL name.
        Exec(folder, db, "CREATE TABLE make_src (id INT NOT NULL PRIMARY KEY, name TEXT); INSERT INTO make_src VALUES (1, 'a'), (2, NULL)")
        Exec(folder, db, "CREATE TABLE make_dst (name TEXT, rownum INT)")

        ' A plain query names its table; conn::query takes -Table.
        Dim plain = Program.Run(folder, "make", db, "SELECT id, name FROM make_src ORDER BY id", "-Update")
        Assert.Equal(0, plain.ExitCode)
        Assert.Contains("UPDATE ""make_src"" SET ""name"" = 'a' WHERE ""id"" = 1;", plain.Output)
        ' The NULL name from the source is written as NULL in SET.
        Assert.Contains("UPDATE ""make_src"" SET ""name"" = NULL WHERE ""id"" = 2;", plain.Output)
        ' A function in the field list does not hide the table.
        Assert.Contains("INSERT INTO ""make_src"" (""id"") VALUES (2);", Program.Run(folder, "make", db, "SELECT MAX(id) AS id FROM make_src").Output)

        ' A rownum column with no source column numbers the rows from zero.
        Dim r = Program.Run(folder, "make", db, "test.db::SELECT name FROM make_src ORDER BY id", "-Table=make_dst")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("INSERT INTO ""make_dst"" (""name"", ""rownum"") VALUES ('a', 0);", r.Output)
        ' Row 2's NULL name is left out entirely, so only rownum 1 remains. rownum counts 0, 1 in
        ' row order.
        Assert.Contains("INSERT INTO ""make_dst"" (""rownum"") VALUES (1);", r.Output)
    End Sub

    <Theory>
    <InlineData("mariadb", "CREATE PROCEDURE make_proc(IN p_id INT, IN p_name VARCHAR(20)) INSERT INTO make_pt (id, name) VALUES (p_id, p_name)", "CALL gsqltest.make_proc(7, 'O''Neil');")>
    <InlineData("postgresql", "CREATE PROCEDURE make_proc(p_id INT, p_name VARCHAR) LANGUAGE SQL AS $$ INSERT INTO make_pt (id, name) VALUES (p_id, p_name) $$", "CALL public.make_proc(7::integer, 'O''Neil'::character varying);")>
    Public Sub AProcedureTableMakesOneCallPerRow(server As String, createProcedure As String, call7 As String)
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection(server, folder)
        Exec(folder, db, "DROP TABLE IF EXISTS make_pt; CREATE TABLE make_pt (id INT NOT NULL PRIMARY KEY, name VARCHAR(20))")
        Exec(folder, db, "DROP PROCEDURE IF EXISTS make_proc")
        ' The CSV header names the procedure's parameters p_id and p_name.
        Exec(folder, db, createProcedure)
        Csv(folder, "calls.csv", "p_id,p_name", "7,O'Neil", "8,Kiwi")

        ' Since -Table names a procedure, each row becomes one CALL. MariaDB qualifies the call
        ' with the database name, and PostgreSQL adds type casts.
        Dim r = Program.Run(folder, "make", db, "calls.csv", "-Table=make_proc")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains(call7, r.Output)

        ' Import runs the calls.
        Assert.Equal(0, Program.Run(folder, "import", db, "calls.csv", "-Table=make_proc").ExitCode)
        ' The procedure ran once per row, and the quote in O'Neil survives in the table.
        Assert.Contains("7,""O'Neil""" & Environment.NewLine & "8,""Kiwi""", Program.Run(folder, "exec", db, "SELECT id, name FROM make_pt ORDER BY id", "-csv").Output)
    End Sub

    <Theory>
    <InlineData("sqlite", "@")>
    <InlineData("postgresql", ":")>
    Public Sub SqlCodeTableMakesTheCodeOncePerRow(server As String, prefix As String)
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection(server, folder)
        Csv(folder, "code.csv", "id,name", "7,O'Neil", "8,")

        ' Here -Table holds SQL code whose parameters use the server's prefix. Each row gives one
        ' copy with its values filled in, the empty name becoming NULL. make_code is never
        ' created, because make only writes the code.
        Dim r = Program.Run(folder, "make", db, "code.csv", $"-Table=INSERT INTO make_code (id, name) VALUES ({prefix}id, {prefix}name)")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("INSERT INTO make_code (id, name) VALUES (7, 'O''Neil');", r.Output)
        Assert.Contains("INSERT INTO make_code (id, name) VALUES (8, NULL);", r.Output)

        ' A name ending in "go" is no batch separator: the command keeps its terminator.
        Csv(folder, "go.csv", "codigo,price", "A1,5")
        ' The name codigo ends in the letters go, yet the UPDATE must keep its semicolon.
        r = Program.Run(folder, "make", db, "go.csv", $"-Table=UPDATE make_code SET price = {prefix}price WHERE codigo = {prefix}codigo")
        Assert.Contains("UPDATE make_code SET price = 5 WHERE codigo = 'A1';", r.Output)
    End Sub

    <Fact>
    Public Sub NoTableNameExitsWithThree()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        ' The query has no FROM table and there is no -Table, so no target exists. make exits with
        ' 3 and only the TableRequired message.
        Dim r = Program.Run(folder, "make", db, "SELECT 1 AS id")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal(Galtario.Data.My.Resources.TableRequired, r.Output.Trim())

        ' With no input at all there is nothing to make, and no error.
        Exec(folder, db, "CREATE TABLE make_none (id INT)")
        ' With only -Table and no input, make gives exit code 0 and empty output.
        r = Program.Run(folder, "make", db, "-Table=make_none")
        Assert.True(r.ExitCode = 0 AndAlso r.Output = "", r.Output)
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    <InlineData("postgresql")>
    Public Sub ImportWritesTheRowsAndABrokenConstraintCommitsNothing(server As String)
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection(server, folder)
        Exec(folder, db, "DROP TABLE IF EXISTS make_imp")
        Exec(folder, db, "CREATE TABLE make_imp (id INT NOT NULL PRIMARY KEY, name VARCHAR(20) NOT NULL)")
        Csv(folder, "make_imp.csv", "id,name", "1,A", "2,B")

        ' Unlike make, import runs the inserts against the database.
        Dim r = Program.Run(folder, "import", db, "make_imp.csv")
        Assert.True(r.ExitCode = 0, r.Output)
        ' Only the tail of the CSV output is compared, so any header lines before it do not
        ' matter.
        Dim expected = "1,""A""" & Environment.NewLine & "2,""B""" & Environment.NewLine
        Assert.EndsWith(expected, Program.Run(folder, "exec", db, "SELECT id, name FROM make_imp ORDER BY id", "-csv").Output)

        ' Row 1 is there already: the import stops and row 5 is not kept either.
        Csv(folder, "broken.csv", "id,name", "5,E", "1,Again")
        ' Row 5 is inserted first, then row 1 breaks the primary key. The run exits with 4, and
        ' the table must still end with rows 1 and 2 only, so nothing of this import is kept.
        Assert.Equal(4, Program.Run(folder, "import", db, "broken.csv", "-Table=make_imp").ExitCode)
        Assert.EndsWith(expected, Program.Run(folder, "exec", db, "SELECT id, name FROM make_imp ORDER BY id", "-csv").Output)
    End Sub

    <Fact>
    Public Sub AnotherConnectionOrADatabaseTaskListNeedsTheEnterpriseEdition()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        Exec(folder, db, "CREATE TABLE make_ent (id INT)")
        ' Two sources are rejected with exit code 3 and the enterprise message: a query on another
        ' connection, and a task list read from a database query.
        For Each source In {"other.db::SELECT 1 AS id", "@test.db::SELECT 'a.csv' AS input"}
            Dim r = Program.Run(folder, "make", db, source, "-Table=make_ent")
            Assert.Equal(3, r.ExitCode)
            Assert.Equal(Galtario.Data.My.Resources.EnterpriseEditionRequired, r.Output.Trim())
        Next
    End Sub

    <Fact>
    Public Sub QuoteOptionsSetTheQuotesOfNames()
        Dim folder = Program.NewFolder()
        Dim db = Program.Connection("sqlite", folder)
        Exec(folder, db, "CREATE TABLE make_q (id INT NOT NULL PRIMARY KEY, name TEXT)")
        Csv(folder, "make_q.csv", "id,name", "1,A")

        ' With # as the quote, both sides of the table name get #. An empty column quote leaves
        ' column names bare.
        Dim insert = Program.Run(folder, "make", db, "make_q.csv", "-ObjectNameQuote=#", "-ColumnNameQuote=")
        Assert.Contains("INSERT INTO #make_q# (id, name) VALUES (1, 'A');", insert.Output)
        ' The opening bracket [ closes with ], and the backquote goes on both sides. The merge
        ' applies these quotes in UPDATE and in the join alike.
        Dim merge = Program.Run(folder, "make", db, "make_q.csv", "-Merge", "-ObjectNameQuote=[", "-ColumnNameQuote=`")
        Assert.Contains("UPDATE [make_q] SET `name` = 'A' WHERE `id` = 1;", merge.Output)
        Assert.Contains("LEFT OUTER JOIN [make_q] t ON t.`id` = s.`id`", merge.Output)
    End Sub

End Class
