Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.ScriptParsers
Imports Xunit

''' <summary>
''' The rules of the script splitters exec runs before each server: where quotes, comments,
''' blocks and each dialect's terminators end a command or not. Internal (print) commands are
''' shown with a leading "!".
''' </summary>
Public Class ScriptParserTests

    Private Shared ReadOnly Lf As String = vbLf

    ''' <summary>
    ''' Each command becomes its text, with a leading "!" when IsInternal is set. CRLF is turned
    ''' into LF so the text compares equal to values built by Lines on any platform. For example, an
    ''' internal command whose text is "Step 1" becomes "!Step 1".
    ''' </summary>
    Private Shared Function Texts(commands As IList(Of DbExecuteCommand)) As String()
        Return commands.Select(Function(c) If(c.IsInternal, "!", "") & c.CommandText.Replace(vbCrLf, vbLf)).ToArray()
    End Function

    ''' <summary>
    ''' Joins with a bare LF, so test scripts and multi-line expected commands use the same line
    ''' ending that Texts leaves in place.
    ''' </summary>
    Private Shared Function Lines(ParamArray parts() As String) As String
        Return String.Join(vbLf, parts)
    End Function

    <Fact>
    Public Sub SqlServerSplitsAtGoLinesOnlyAndKeepsBatchesWhole()
        ' "-- print Step 1;" becomes the internal "Step 1", losing both its prefix and its ";". A
        ' lowercase "go" line splits too. The "-- only a comment" batch yields no command, so five
        ' commands come out.
        Dim script = Lines("-- print Step 1;", "CREATE TABLE t(a int)", "go",
                           "insert into t values(1); insert into t values(2)", "GO",
                           "select 'x", "GO", "y' as [GO] /* ", "GO */", "GO", "-- only a comment", "GO", "USE db")
        Assert.Equal({"!Step 1", "CREATE TABLE t(a int)", "insert into t values(1); insert into t values(2)",
                      Lines("select 'x", "GO", "y' as [GO] /* ", "GO */"), "USE db"},
                     Texts(DbSqlScriptParser.ParseSqlServerScriptToCommands(script, "GO", "-- print")))
        ' A batch that is only a USE statement is flagged through IsUse.
        Assert.True(DbSqlScriptParser.ParseSqlServerScriptToCommands("USE db", "GO", "-- print")(0).IsUse)
    End Sub

    <Fact>
    Public Sub OracleEndsPlSqlOnlyAtSlashLines()
        ' "prompt" turns into an internal command. Plain statements end at ";", which is dropped.
        ' A begin/end block and a create-procedure run on, past their inner semicolons, until a
        ' line holding only "/". Inside q'[...]', the ";" is part of the literal.
        Dim script = Lines("prompt Creating", "create table t(a int);", "insert into t values(1);",
                           "begin", "  insert into t values(2);", "end;", "/",
                           "create or replace procedure p as begin null; end;", "/",
                           "select q'[a;b]' from dual;")
        ' Commands ended by "/" keep their own final ";", while commands ended by ";" lose it.
        Assert.Equal({"!Creating", "create table t(a int)", "insert into t values(1)",
                      Lines("begin", "  insert into t values(2);", "end;"),
                      "create or replace procedure p as begin null; end;", "select q'[a;b]' from dual"},
                     Texts(DbSqlScriptParser.ParseOracleScriptToCommands(script)))
    End Sub

    <Fact>
    Public Sub Db2FollowsTerminatorDirectivesAndBlocks()
        ' The directive lines produce no command. Under "@", the procedure's inner ";" does not
        ' end it. After the switch back to ";", the semicolon after "values(1)" stays inside the
        ' begin atomic block. "begin transaction" opens no block and ends at its ";".
        Dim script = Lines("--#SET TERMINATOR @", "create procedure p() begin insert into t values(1); end@",
                           "--#SET TERMINATOR ;", "create trigger tr after insert on t for each row begin atomic insert into u values(1); end;",
                           "begin transaction;", "select 1 from sysibm.sysdummy1;")
        ' No line starts with "echo", so no internal command appears.
        Assert.Equal({"create procedure p() begin insert into t values(1); end",
                      "create trigger tr after insert on t for each row begin atomic insert into u values(1); end",
                      "begin transaction", "select 1 from sysibm.sysdummy1"},
                     Texts(DbSqlScriptParser.ParseDb2ScriptToCommands(script, ";", "echo")))
    End Sub

    <Fact>
    Public Sub MySqlFollowsDelimiterEscapesAndComments()
        ' After DELIMITER $$, only "$$" ends a statement. Semicolons do not end a statement in
        ' these places: after \' in a string, inside "" or ``, after "#", and in "END IF". "--1"
        ' has no space after the dashes, so its ";" ends the statement. The "-- h;" line yields
        ' nothing. IF(...) used as a function opens no block.
        Dim script = Lines("DELIMITER $$", "CREATE PROCEDURE p() BEGIN SELECT 1; END$$", "DELIMITER ;",
                           "select 'a\';b', ""c;d"", `e;f`; # g;", "select 1 --1;",
                           "/*!40101 SET NAMES utf8 */;", "-- h;", "CREATE PROCEDURE q() BEGIN IF 1 THEN SELECT 1; END IF; END;",
                           "select if(1, 2, 3);")
        Assert.Equal({"CREATE PROCEDURE p() BEGIN SELECT 1; END", "select 'a\';b', ""c;d"", `e;f`",
                      "select 1 --1", "/*!40101 SET NAMES utf8 */",
                      "CREATE PROCEDURE q() BEGIN IF 1 THEN SELECT 1; END IF; END", "select if(1, 2, 3)"},
                     Texts(DbSqlScriptParser.ParseMySqlScriptToCommands(script, ";", "-- print")))
    End Sub

    <Fact>
    Public Sub PostgreSqlKnowsDollarQuotesEscapeStringsAndNestedComments()
        Dim script = Lines("create function f() returns int as $$ begin return 1; end $$ language plpgsql;",
                           "create function g() returns text as $body$ select ';$$' $body$ language sql;",
                           "select E'a\';b', $1; /* c /* d; */ e; */ select 2;",
                           "create rule r as on insert to t do also (insert into u values(1); insert into v values(2));",
                           "create function h() returns int language sql begin atomic select 1; end;")
        ' The nested comment between "select E'a\';b', $1;" and "select 2;" leaves only these two
        ' commands.
        Assert.Equal({"create function f() returns int as $$ begin return 1; end $$ language plpgsql",
                      "create function g() returns text as $body$ select ';$$' $body$ language sql",
                      "select E'a\';b', $1", "select 2",
                      "create rule r as on insert to t do also (insert into u values(1); insert into v values(2))",
                      "create function h() returns int language sql begin atomic select 1; end"},
                     Texts(DbSqlScriptParser.ParsePostgreSqlScriptToCommands(script, ";", "-- print")))
    End Sub

    <Fact>
    Public Sub SQLiteRunsTriggersToTheirEndAndKnowsItsNameQuotes()
        ' The case expression's "end;" does not close the trigger, which runs to its own "end;".
        ' The "a;b" name, [c;d] and `e;f` hold their ";". "-- print done;" becomes "!done", "--
        ' x;" is dropped, and the last "select 2" is kept without a terminator.
        Dim script = Lines("create trigger tr after insert on t begin insert into u values(1); select case when 1 then 2 end; end;",
                           "select 1 as ""a;b"", 2 as [c;d], 3 as `e;f`, 'g;h';", "-- print done;", "-- x;", "select 2")
        Assert.Equal({"create trigger tr after insert on t begin insert into u values(1); select case when 1 then 2 end; end",
                      "select 1 as ""a;b"", 2 as [c;d], 3 as `e;f`, 'g;h'", "!done", "select 2"},
                     Texts(DbSqlScriptParser.ParseSQLiteScriptToCommands(script, ";", "-- print")))
    End Sub

    ''' <summary>
    ''' The standard splitter is given "GO" as its terminator and "[" as a name-opening character.
    ''' Because a terminator counts only on its own line, "as go" stays in the first statement.
    ''' </summary>
    <Fact>
    Public Sub OtherDialectsEndStatementsByTheirOwnRules()
        ' NuoDB bodies end with END_PROCEDURE.
        Assert.Equal({"create procedure p() as var x = 1; insert into t values(x); end_procedure", "select 1 from dual"},
                     Texts(DbSqlScriptParser.ParseNuoDbScriptToCommands(
                         Lines("create procedure p() as var x = 1; insert into t values(x); end_procedure;", "select 1 from dual;"), ";", "-- print")))
        ' SQL Server Compact: ";" and GO lines, [] names.
        Assert.Equal({"create table t(a int)", "insert into t values(1)", "select [a;b] from t"},
                     Texts(DbSqlScriptParser.ParseSqlServerCeScriptToCommands(
                         Lines("create table t(a int);", "insert into t values(1)", "GO", "select [a;b] from t"), ";", "-- print")))
        ' Snowflake: backslash escapes, // comments, BEGIN blocks but not BEGIN TRANSACTION.
        Assert.Equal({"select 'a\';b'", "begin transaction", Lines("begin", "  let x := 1;", "end")},
                     Texts(DbSqlScriptParser.ParseSnowflakeScriptToCommands(
                         Lines("select 'a\';b'; // c;", "begin transaction;", "begin", "  let x := 1;", "end;"), ";", "-- print")))
        ' Standard: a word terminator counts only on its own line.
        Assert.Equal({"select 1 as go", "select [a;b]"},
                     Texts(DbSqlScriptParser.ParseStandardScriptToCommands(
                         Lines("select 1 as go", "GO", "select [a;b]"), "GO", {"["c}, "-- print")))
    End Sub

End Class
