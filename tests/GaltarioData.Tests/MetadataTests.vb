Imports System.IO
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.gsqlcmd
Imports Xunit

''' <summary>
''' The metadata jobs on SQLite, MariaDB and PostgreSQL: exec of a table or routine by name,
''' make-table-select and get-schema, and the object loading they rest on.
''' </summary>
Public Class MetadataTests

    ''' <summary>
    ''' Makes the table conn_m (an identity key, a text column with a default holding a quote, a
    ''' decimal) and the view conn_mv with two rows, and returns the connection.
    ''' </summary>
    Private Shared Function MakeTable(server As String, folder As String) As String
        ' For SQLite, Program.Connection returns the bare file name test.db, which resolves
        ' against the folder because each run uses that folder as its working directory.
        Dim c = Program.Connection(server, folder)
        ' Each server gets its own identity type. SQLite needs no keyword, because an INTEGER
        ' PRIMARY KEY column takes row ids by itself.
        Dim id = If(server = "mariadb", "int auto_increment", If(server = "postgresql", "serial", "integer"))
        ' The view is dropped before the table it reads from, so reruns against the shared MariaDB
        ' and PostgreSQL databases start clean. The second insert gives no name, so that row gets
        ' the default it's, and the rows get ids 1 and 2.
        Dim r = Program.Run(folder, "exec", c,
            "DROP VIEW IF EXISTS conn_mv; DROP TABLE IF EXISTS conn_m; " &
            $"CREATE TABLE conn_m (id {id} NOT NULL PRIMARY KEY, name varchar(20) DEFAULT 'it''s', amount decimal(10,2)); " &
            "INSERT INTO conn_m (name, amount) VALUES ('a', 2.5); INSERT INTO conn_m (amount) VALUES (NULL); " &
            "CREATE VIEW conn_mv AS SELECT id, name FROM conn_m")
        ' The output is the failure message, so a rejected script shows the server's error.
        Assert.True(r.ExitCode = 0, r.Output)
        Return c
    End Function

    ''' <summary>
    ''' CR and LF are split separately and empty entries dropped, so CRLF output yields no blank
    ''' lines. Trailing spaces are trimmed so padding never breaks a comparison.
    ''' </summary>
    Private Shared Function Lines(output As String) As String()
        Return output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd()).ToArray()
    End Function

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    <InlineData("postgresql")>
    Public Sub ExecOfATableNamePrintsItsRows(server As String)
        Dim folder = Program.NewFolder()
        Dim c = MakeTable(server, folder)
        ' A bare table name instead of SQL prints the table. In the CSV, text is quoted and
        ' numbers are not, so the NULL amount of row 2 leaves an empty last field.
        Dim r = Program.Run(folder, "exec", c, "conn_m", "-csv")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal({"id,""name"",amount", "1,""a"",2.5", "2,""it's"","}, Lines(r.Output))
        ' The view shows only the two columns it selects, with the same values.
        Dim view = Program.Run(folder, "exec", c, "conn_mv", "-csv")
        Assert.Equal({"id,""name""", "1,""a""", "2,""it's"""}, Lines(view.Output))
    End Sub

    <Theory>
    <InlineData("mariadb", "CREATE PROCEDURE conn_mp(IN a int, IN b varchar(20)) SELECT a + 1 AS a1, b AS b1")>
    <InlineData("postgresql", "CREATE FUNCTION conn_mp(a int, b text) RETURNS TABLE (a1 int, b1 text) AS 'SELECT a + 1, b' LANGUAGE sql")>
    Public Sub ExecOfARoutineNameCallsItWithTheSetValues(server As String, create As String)
        Dim folder = Program.NewFolder()
        Dim c = Program.Connection(server, folder)
        ' The PostgreSQL drop names the argument types because a function there is identified by
        ' its signature.
        Dim drop = If(server = "mariadb", "DROP PROCEDURE IF EXISTS conn_mp", "DROP FUNCTION IF EXISTS conn_mp(int, text)")
        Assert.Equal(0, Program.Run(folder, "exec", c, drop & ";" & vbLf & create).ExitCode)

        ' -Set passes the named values to the routine. a=41 comes back as 42 through a + 1, and b
        ' returns its quote unchanged.
        Dim r = Program.Run(folder, "exec", c, "conn_mp", "-Set=a=41;b=it's", "-csv")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal({"a1,""b1""", "42,""it's"""}, Lines(r.Output))
    End Sub

    <Theory>
    <InlineData("sqlite", """conn_m""", """")>
    <InlineData("mariadb", "`gsqltest`.`conn_m`", "`")>
    <InlineData("postgresql", """public"".""conn_m""", """")>
    Public Sub MakeTableSelectPrintsEveryColumn(server As String, table As String, quote As String)
        Dim folder = Program.NewFolder()
        Dim c = MakeTable(server, folder)
        ' The expected output puts one column per line with a comma after all but the last. The
        ' FROM name is quoted and qualified per server: the database on MariaDB, the schema on
        ' PostgreSQL, nothing on SQLite.
        Dim r = Program.Run(folder, "make-table-select", c, "conn_m")
        Assert.Equal(0, r.ExitCode)
        Dim q = Function(name As String) quote & name & quote
        Assert.Equal({"SELECT", "    " & q("id") & ",", "    " & q("name") & ",", "    " & q("amount"), "FROM", "    " & table}, Lines(r.Output))

        Dim missing = Program.Run(folder, "make-table-select", c, "conn_nosuch")
        ' An unknown table gives exit code 3 and a single message line.
        Assert.Equal(3, missing.ExitCode)
        Assert.Equal("Table not found: conn_nosuch", missing.Output.Trim())
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    <InlineData("postgresql")>
    Public Sub GetSchemaPrintsTheProvidersCollections(server As String)
        Dim folder = Program.NewFolder()
        Dim c = MakeTable(server, folder)
        ' Other tables may share the database, so the test only requires that a row names conn_m.
        Dim tables = Program.Run(folder, "get-schema", c, "Tables", "-csv")
        Assert.Equal(0, tables.ExitCode)
        Assert.Contains(Lines(tables.Output), Function(l) l.Contains("""conn_m"""))

        ' A SELECT over a collection picks its fields. The three conn_m rows are its three
        ' columns; the view's columns carry conn_mv and do not match.
        Dim columns = Program.Run(folder, "get-schema", c, "SELECT TABLE_NAME FROM Columns", "-csv")
        Assert.Equal(0, columns.ExitCode)
        Dim rows = Lines(columns.Output)
        Assert.Equal("""TABLE_NAME""", rows(0), ignoreCase:=True)
        Assert.Equal(3, rows.Count(Function(l) l = """conn_m"""))
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    <InlineData("postgresql")>
    Public Sub LoadObjectReadsTheFieldsOfTablesAndViews(server As String)
        Dim folder = Program.NewFolder()
        Dim provider As DbProvider = Nothing
        Dim connectionString As String = Nothing
        Dim c = MakeTable(server, folder)
        ' The SQLite file name is made absolute because this test process does not run in the
        ' folder.
        SqlExec.ParseConnectionString(If(server = "sqlite", Path.Combine(folder, c), c), provider, connectionString, True)
        Dim connection As New DbObjectConnection(provider.ProviderName, connectionString)

        Dim info As New DbObjectInfo
        Dim fields As New List(Of DbFieldInfo)
        Assert.True(DatabaseLoader.LoadObject(connection, Nothing, "conn_m", info, fields, New List(Of DbParameterInfo)))
        Assert.Equal(DbObjectTypeKind.Table, info.ObjectType.TypeKind)
        ' Fields come back in declaration order.
        Assert.Equal({"id", "name", "amount"}, fields.Select(Function(f) f.Name))
        ' id is key, identity and not nullable. name is none of these and is nullable, with the
        ' length 20 of varchar(20).
        Assert.True(fields(0).IsPrimaryKey AndAlso fields(0).IsIdentity AndAlso Not fields(0).IsNullable)
        Assert.False(fields(1).IsPrimaryKey OrElse fields(1).IsIdentity OrElse Not fields(1).IsNullable)
        Assert.Equal(20, fields(1).MaxLength)
        ' The default as the catalog gives it, as SQL text: PostgreSQL adds a cast.
        Assert.StartsWith("'it''s'", fields(1).ColumnDefault)
        ' decimal(10,2) gives precision 10 and scale 2.
        Assert.Equal((10, 2), (fields(2).Precision.Value, fields(2).Scale.Value))
        If server = "sqlite" Then Assert.Null(fields(2).ColumnDefault)

        Dim view As New DbObjectInfo
        ' The same list is reused, and afterwards it holds only the view's two columns, so
        ' LoadObject replaces the fields rather than adding to them.
        Assert.True(DatabaseLoader.LoadObject(connection, Nothing, "conn_mv", view, fields, New List(Of DbParameterInfo)))
        Assert.Equal(DbObjectTypeKind.View, view.ObjectType.TypeKind)
        Assert.Equal({"id", "name"}, fields.Select(Function(f) f.Name))
    End Sub

    <Fact>
    Public Sub CatalogTypeNamesMapToKinds()
        ' Surrounding spaces and letter case are ignored. Text naming no kind, such as "1", and
        ' Nothing both give Unknown.
        Assert.Equal(DbObjectTypeKind.Table, DbObjectTypes.GetTypeKind("BASE TABLE"))
        Assert.Equal(DbObjectTypeKind.View, DbObjectTypes.GetTypeKind(" SYSTEM VIEW "))
        Assert.Equal(DbObjectTypeKind.Function, DbObjectTypes.GetTypeKind("FUNCTION_SCALAR"))
        Assert.Equal(DbObjectTypeKind.Procedure, DbObjectTypes.GetTypeKind("procedure"))
        Assert.Equal(DbObjectTypeKind.FunctionImport, DbObjectTypes.GetTypeKind("FunctionImport"))
        Assert.Equal(DbObjectTypeKind.Unknown, DbObjectTypes.GetTypeKind("1"))
        Assert.Equal(DbObjectTypeKind.Unknown, DbObjectTypes.GetTypeKind(Nothing))
        ' The name of each of these kinds maps back to the same kind.
        For Each kind In {DbObjectTypeKind.Table, DbObjectTypeKind.View, DbObjectTypeKind.Function, DbObjectTypeKind.EntitySet}
            Assert.Equal(kind, DbObjectTypes.GetTypeKind(DbObjectTypeKindExtensions.Name(kind)))
        Next
        Assert.True(DbObjectTypes.IsDbUpdatableView("VIEW"))
        Assert.False(DbObjectTypes.IsDbUpdatableView("BASE TABLE"))
    End Sub

End Class
