Imports System.Globalization
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.QueryBuilders
Imports Galtario.gsqlcmd
Imports Xunit

''' <summary>
''' The rules make's builders rest on: SQL literals by column type and server, quoted names, and
''' which columns and rows the insert, update, delete and merge commands take.
''' </summary>
Public Class QueryBuilderRuleTests

    ''' <summary>A new server of the name, so no test changes the shared ones.</summary>
    Private Shared Function NewServer(name As String) As DbServer
        Select Case name
            Case "PostgreSQL"
                Return New DbServerPostgreSQL()
            Case "MySQL"
                Return New DbServerMySQL()
            Case Else
                Return New DbServerSQLite()
        End Select
    End Function

    ''' <summary>A table column of the server's type.</summary>
    Private Shared Function Column(server As DbServer, name As String, dataType As String, Optional key As Boolean = False, Optional nullable As Boolean = True, Optional identity As Boolean = False, Optional columnDefault As String = Nothing) As IDbQueryBuilderField
        Return New DbFieldInfo With {.Name = name, .DataType = dataType, .IsPrimaryKey = key, .IsNullable = nullable, .IsIdentity = identity, .ColumnDefault = columnDefault,
                                     .DataTypeProperties = server.DataTypes.GetDataTypeProperties(dataType)}
    End Function

    ''' <summary>The data column of each name, in order.</summary>
    Private Shared Function DataColumns(ParamArray names() As String) As IDictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To names.Length - 1
            d(names(i)) = i
        Next
        Return d
    End Function

    <Theory>
    <InlineData("PostgreSQL", "true", "'a\b'")>
    <InlineData("MySQL", "1", "'a\\b'")>
    <InlineData("SQLite", "1", "'a\b'")>
    Public Sub ValuesAreWrittenByTheColumnTypeAndTheServer(serverName As String, trueValue As String, backslash As String)
        Dim server = NewServer(serverName)
        Dim text = server.DataTypes.GetDataTypeProperties(DbExcelType.String)
        Dim number = server.DataTypes.GetDataTypeProperties(DbExcelType.Integer)
        Dim real = server.DataTypes.GetDataTypeProperties(DbExcelType.Double)
        Assert.Equal("'O''Brien'", DbSqlValueHelper.FormatSqlValue("O'Brien", text, True))
        Assert.Equal(backslash, DbSqlValueHelper.FormatSqlValue("a\b", text, True))
        ' A missing text is NULL, or empty where the column takes no NULL.
        Assert.Equal("NULL", DbSqlValueHelper.FormatSqlValue(Nothing, text, True))
        Assert.Equal("''", DbSqlValueHelper.FormatSqlValue(Nothing, text, False))
        ' A number column takes a text that is no number as text, and a blank as NULL.
        Assert.Equal("'abc'", DbSqlValueHelper.FormatSqlValue("abc", number, True))
        Assert.Equal("NULL", DbSqlValueHelper.FormatSqlValue("  ", number, True))
        ' Numbers are read in the given culture and written with a point.
        Assert.Equal("1.5", DbSqlValueHelper.FormatSqlValue("1,5", real, True, CultureInfo.GetCultureInfo("de-DE")))
        Assert.Equal("1.5", DbSqlValueHelper.FormatSqlValue(1.5D, real, True))
        Assert.Equal(trueValue, DbSqlValueHelper.FormatSqlValue(True, server.DataTypes.GetDataTypeProperties(DbExcelType.Boolean), True))
        Assert.Equal("'2020-01-02'", DbSqlValueHelper.FormatSqlValue(New Date(2020, 1, 2, 3, 4, 5), server.DataTypes.GetDataTypeProperties("date"), True))
    End Sub

    <Fact>
    Public Sub NamesAreQuotedOnceWithTheirQuotesDoubled()
        Dim pg = NewServer("PostgreSQL")
        Assert.Equal("""public"".""a""""b""", pg.GetCanonicObject("public", "a""b"))
        Assert.Equal("""public"".""make t""", pg.GetCanonicObject("""public"".""make t"""))
        Assert.Equal("public.make_t", pg.GetQueryObject("public", "make_t"))
        Assert.Equal("`a``b`", NewServer("MySQL").GetCanonicObject(Nothing, "a`b"))
        Assert.Equal("[dbo].[a]]b]", New DbServerSqlServer().GetCanonicObject("dbo", "a]b"))
        ' SQLite has no schemas: a dotted name is one name.
        Assert.Equal("""a.b""", NewServer("SQLite").GetCanonicObject("a.b"))
        ' A format of other quotes puts them on both sides as they are.
        pg.ObjectNameFormat = "#{0}#"
        Assert.Equal("#public#.#t#", pg.GetCanonicObject("public", "t"))
    End Sub

    <Fact>
    Public Sub InsertLeavesOutNullsIdentityAndLongText()
        Dim server = NewServer("SQLite")
        Dim fields = {Column(server, "id", "INTEGER", key:=True, identity:=True), Column(server, "name", "TEXT", nullable:=False),
                      Column(server, "note", "TEXT"), Column(server, "qty", "INT")}
        Dim data(,) As Object = {{"id", "name", "note", "qty"}, {"1", "A", Nothing, "<...>"}}
        Dim plain As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id", "name", "note", "qty"), Nothing, Nothing, False, Nothing)
        Assert.Equal("INSERT INTO ""t"" (""name"") VALUES ('A');", plain.GetInsertQuery(data, 1, 1).Trim())

        Dim all As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id", "name", "note", "qty"), Nothing, Nothing, True, Nothing) With {.InsertNulls = True}
        Assert.Equal("INSERT INTO ""t"" (""id"", ""name"", ""note"") VALUES (1, 'A', NULL);", all.GetInsertQuery(data, 1, 1).Trim())
    End Sub

    <Fact>
    Public Sub UpdateSetsOnlyWhatItMayAndDeleteTakesGivenKeyValues()
        Dim server = NewServer("PostgreSQL")
        Dim fields = {Column(server, "id", "integer", key:=True, nullable:=False), Column(server, "name", "character varying", nullable:=False),
                      Column(server, "qty", "integer"), Column(server, "num", "integer", nullable:=False)}
        Dim builder As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id", "name", "qty", "num"), Nothing, Nothing, False, Nothing)
        ' NULL is set only where the column takes it; with nothing to set there is no update.
        Dim data(,) As Object = {{"id", "name", "qty", "num"}, {"1", "A", Nothing, Nothing}}
        Assert.Equal("UPDATE ""t"" SET ""name"" = 'A', ""qty"" = NULL WHERE ""id"" = 1;", builder.GetUpdateQuery(data, 1, Nothing, 0, 1).Trim())
        Dim numOnly As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id", "num"), Nothing, Nothing, False, Nothing)
        Assert.Null(numOnly.GetUpdateQuery(New Object(,) {{"id", "num"}, {"1", Nothing}}, 1, Nothing, 0, 1))

        ' A key given as a value, and a NULL key value.
        Dim given As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("name"), Nothing, New Dictionary(Of String, Object) From {{"id", "5"}}, False, Nothing)
        Assert.Equal("DELETE FROM ""t"" WHERE ""id"" = 5;", given.GetDeleteQuery(New Object(,) {{"name"}, {"A"}}, 1, 1).Trim())
        Dim byQty As New DbQueryBuilderTableSave(server, "t", {Column(server, "qty", "integer", key:=True)}, DataColumns("qty"), Nothing, Nothing, False, Nothing)
        Assert.Equal("DELETE FROM ""t"" WHERE ""qty"" IS NULL;", byQty.GetDeleteQuery(New Object(,) {{"qty"}, {Nothing}}, 1, 1).Trim())
    End Sub

    <Fact>
    Public Sub MergeUpdatesOnlyWhatItCanSetAndLetsDefaultsFillNulls()
        Dim server = NewServer("PostgreSQL")
        Dim fields = {Column(server, "id", "integer", key:=True, nullable:=False), Column(server, "qty", "integer", nullable:=False, columnDefault:="0")}
        Dim merge As New DbQueryBuilderTableMerge(server, "public", "t", fields, DataColumns("id", "qty"), Nothing, False, Nothing)
        Dim data(,) As Object = {{"id", "qty"}, {"3", Nothing}, {"4", "5"}, {Nothing, "6"}}

        ' Row 3 has nothing to set: only the insert, without the NULL column.
        Dim row3 = merge.GetInsertQuery(data, 1, 1)
        Assert.DoesNotContain("UPDATE", row3)
        Assert.StartsWith("INSERT INTO ""public"".""t"" (""id"") SELECT s.""id"" FROM ( SELECT s.""id"", s.""qty"" FROM (SELECT 3::integer AS ""id"", NULL::integer AS ""qty"") s", row3)

        Dim row4 = merge.GetInsertQuery(data, 2, 2)
        Assert.StartsWith("UPDATE ""public"".""t"" SET ""qty"" = 5 WHERE ""id"" = 4;", row4)
        Assert.Contains("LEFT OUTER JOIN ""public"".""t"" t ON t.""id"" = s.""id"" WHERE t.""id"" IS NULL", row4)

        ' A row without its key is left out.
        Assert.Null(merge.GetInsertQuery(data, 3, 3))
    End Sub

    <Fact>
    Public Sub GenerateCodeCapsTheRowsAndNamesTheOperationInTheTotals()
        Dim server = NewServer("SQLite")
        Dim fields = {Column(server, "id", "INT", key:=True, nullable:=False)}
        Dim data(,) As Object = {{"id", "1", "2", "3"}}
        Dim capped As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id"), Nothing, Nothing, False, Nothing) With {.InverseArray = True}
        Make.GenerateCode(capped, Make.MakeOperations.Delete, data, 2, server)
        Dim script = capped.Query()
        Assert.Contains("DELETE FROM ""t"" WHERE ""id"" = 2;", script)
        Assert.DoesNotContain("= 3", script)
        Assert.Contains("-- print Processed 2 delete records;", script)

        ' No limit takes every row; no total format writes no totals.
        server.PrintTotalFormat = Nothing
        Dim all As New DbQueryBuilderTableSave(server, "t", fields, DataColumns("id"), Nothing, Nothing, False, Nothing) With {.InverseArray = True}
        Make.GenerateCode(all, Make.MakeOperations.Insert, data, 0, server)
        script = all.Query()
        Assert.Contains("VALUES (3);", script)
        Assert.DoesNotContain("Processed", script)
    End Sub

End Class
