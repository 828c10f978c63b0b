Namespace DbCore

    ''' <summary>
    ''' Splits a script into the commands DbSqlConnect runs one at a time, following the rules of
    ''' each server's own script tool. Quoted text and comments never end a command. A print line
    ''' (the server's ScriptPrintCommand at the start of a command) becomes an internal command
    ''' that carries only its message. Blank and comment-only commands are dropped, and commands
    ''' lose their terminator and surrounding blanks.
    ''' </summary>
    Friend NotInheritable Class DbSqlScriptParser

        Private Sub New()
        End Sub

        Private Shared ReadOnly LineBreaks() As Char = {ControlChars.Cr, ControlChars.Lf}

#Region " Dialects "

        ''' <summary>
        ''' sqlcmd rules: the script is cut into batches at lines holding only the batch terminator
        ''' (GO, in any case), and each batch runs whole, semicolons included. Print lines at the
        ''' start of a batch become internal commands.
        ''' </summary>
        Friend Shared Function ParseSqlServerScriptToCommands(query As String, scriptBatchTerminator As String,
                                                              scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Dim commands As New List(Of ScriptParsers.DbExecuteCommand)
            If String.IsNullOrEmpty(query) Then Return commands

            Dim terminator = If(String.IsNullOrEmpty(scriptBatchTerminator), "GO", scriptBatchTerminator)
            ' The batch parser sees a closing "]" only when it is listed with the openers.
            Dim parser As New ScriptParsers.DbSqlScriptBatchParser(query, terminator, {"["c, "]"c, """"c})
            Dim batch = parser.GetNextCommand()
            Do While batch IsNot Nothing
                AddBatch(commands, batch, scriptPrintCommand)
                batch = parser.GetNextCommand()
            Loop
            Return commands
        End Function

        ''' <summary>
        ''' SQL*Plus rules: statements end with ";" or with a line holding only "/". PL/SQL (blocks
        ''' starting with DECLARE or BEGIN, and CREATE PROCEDURE, FUNCTION, PACKAGE, TRIGGER, TYPE,
        ''' LIBRARY or JAVA) ends only at the "/" line and keeps its final "END;". q'[...]' quotes
        ''' are known, and PROMPT lines become internal commands.
        ''' </summary>
        Friend Shared Function ParseOracleScriptToCommands(query As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .PrintCommand = "prompt",
                .AlternativeQuotes = True,
                .SlashLines = True,
                .BlockKinds = {"PROCEDURE", "FUNCTION", "PACKAGE", "TRIGGER", "TYPE", "LIBRARY", "JAVA"},
                .BlockStart = Function(words) words(0) = "DECLARE" OrElse words(0) = "BEGIN"})
        End Function

        ''' <summary>
        ''' DB2 command line processor rules: statements end with the terminator, which a
        ''' "--#SET TERMINATOR x" line changes. With ";", CREATE PROCEDURE, FUNCTION or TRIGGER
        ''' and BEGIN ... END blocks run to their matching END.
        ''' </summary>
        Friend Shared Function ParseDb2ScriptToCommands(query As String, scriptBatchTerminator As String,
                                                        scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .TerminatorDirective = True,
                .BlockKinds = {"PROCEDURE", "FUNCTION", "TRIGGER"},
                .BlockStart = AddressOf IsAnonymousBlock})
        End Function

        ''' <summary>
        ''' mysql client rules: statements end with the delimiter, which a DELIMITER line changes.
        ''' Strings take backslash escapes in ' and ", names are quoted with `, "#" and "-- " start
        ''' comments, and /*! ... */ is code. With ";", CREATE PROCEDURE, FUNCTION, TRIGGER or
        ''' EVENT and the compound statements BEGIN NOT ATOMIC, IF, CASE, LOOP, WHILE and REPEAT
        ''' run to their matching END.
        ''' </summary>
        Friend Shared Function ParseMySqlScriptToCommands(query As String, scriptBatchTerminator As String,
                                                          scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .StringQuotes = "'""",
                .IdentifierQuotes = "`",
                .BackslashEscapes = True,
                .HashComments = True,
                .DashCommentNeedsBlank = True,
                .ExecutableComments = True,
                .DelimiterCommand = True,
                .BlockKinds = {"PROCEDURE", "FUNCTION", "TRIGGER", "EVENT"},
                .BlockStart = Function(words) words(0) = "BEGIN" AndAlso words.Count > 1 AndAlso words(1) = "NOT" OrElse
                                              Array.IndexOf(CompoundStatementWords, words(0)) >= 0})
        End Function

        ''' <summary>
        ''' psql rules: statements end with ";" outside parentheses. Dollar quotes ($$ or $tag$),
        ''' E'...' strings with backslash escapes and nested block comments are known, and CREATE
        ''' FUNCTION or PROCEDURE with a BEGIN ATOMIC body runs to its matching END.
        ''' </summary>
        Friend Shared Function ParsePostgreSqlScriptToCommands(query As String, scriptBatchTerminator As String,
                                                               scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .EscapeStringPrefix = True,
                .DollarQuotes = True,
                .DollarQuoteTags = True,
                .NestedComments = True,
                .ParenthesesNest = True,
                .BlockKinds = {"FUNCTION", "PROCEDURE"}})
        End Function

        ''' <summary>
        ''' Statements end with ";". Names are quoted with " or `, and CREATE PROCEDURE, FUNCTION or
        ''' TRIGGER runs until its END_PROCEDURE, END_FUNCTION or END_TRIGGER.
        ''' </summary>
        Friend Shared Function ParseNuoDbScriptToCommands(query As String, scriptBatchTerminator As String,
                                                          scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .IdentifierQuotes = """`",
                .EndWords = True,
                .BlockKinds = {"PROCEDURE", "FUNCTION", "TRIGGER"}})
        End Function

        ''' <summary>
        ''' SQL Server Compact runs one statement per command: statements end with ";" and also at
        ''' lines holding only GO. Names are quoted with [] or ".
        ''' </summary>
        Friend Shared Function ParseSqlServerCeScriptToCommands(query As String, scriptBatchTerminator As String,
                                                                scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .IdentifierQuotes = "[""",
                .GoLines = True})
        End Function

        ''' <summary>
        ''' sqlite3 rules: statements end with ";". Names are quoted with ", [], or `, and CREATE
        ''' TRIGGER ... BEGIN ... END runs to its matching END.
        ''' </summary>
        Friend Shared Function ParseSQLiteScriptToCommands(query As String, scriptBatchTerminator As String,
                                                           scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .IdentifierQuotes = """[`",
                .BlockKinds = {"TRIGGER"}})
        End Function

        ''' <summary>
        ''' SnowSQL rules: statements end with ";". Strings take backslash escapes, $$ quotes hold
        ''' procedure bodies, "//" starts a comment, and DECLARE ... BEGIN ... END or BEGIN ... END
        ''' blocks (not BEGIN TRANSACTION) and CREATE PROCEDURE or FUNCTION run to their matching
        ''' END.
        ''' </summary>
        Friend Shared Function ParseSnowflakeScriptToCommands(query As String, scriptBatchTerminator As String,
                                                              scriptPrintCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = scriptBatchTerminator,
                .PrintCommand = scriptPrintCommand,
                .BackslashEscapes = True,
                .DollarQuotes = True,
                .SlashSlashComments = True,
                .BlockKinds = {"PROCEDURE", "FUNCTION"},
                .BlockStart = Function(words) words(0) = "DECLARE" OrElse IsAnonymousBlock(words)})
        End Function

        ''' <summary>
        ''' Plain rules for the other servers: statements end with the terminator (a word
        ''' terminator such as GO only on a line of its own), strings use ' and names the given
        ''' quote characters ("[" closes with "]").
        ''' </summary>
        Friend Shared Function ParseStandardScriptToCommands(query As String, terminator As String, quoteChars As Char(),
                                                             printCommand As String) As IList(Of ScriptParsers.DbExecuteCommand)
            Return Parse(query, New ScriptDialect With {
                .Terminator = terminator,
                .PrintCommand = printCommand,
                .IdentifierQuotes = If(quoteChars Is Nothing, String.Empty, New String(quoteChars))})
        End Function

        ''' <summary>
        ''' Words that open a compound statement when they start it (MariaDB runs these outside
        ''' stored programs).
        ''' </summary>
        Private Shared ReadOnly CompoundStatementWords() As String = {"IF", "CASE", "LOOP", "WHILE", "REPEAT"}

        ''' <summary>
        ''' BEGIN opens a block unless it stands alone or starts a transaction.
        ''' </summary>
        Private Shared Function IsAnonymousBlock(words As IList(Of String)) As Boolean
            If words(0) <> "BEGIN" OrElse words.Count < 2 Then Return False
            Select Case words(1)
                Case "TRANSACTION", "TRAN", "WORK", "NAME" : Return False
            End Select
            Return True
        End Function

#End Region

#Region " Commands "

        Private Shared Function Parse(query As String, dialect As ScriptDialect) As IList(Of ScriptParsers.DbExecuteCommand)
            If String.IsNullOrEmpty(query) Then Return New List(Of ScriptParsers.DbExecuteCommand)
            Return New ScriptScanner(query, dialect).Parse()
        End Function

        ''' <summary>
        ''' Print lines leading the batch become internal commands; the rest runs as one command
        ''' unless only blanks and comments are left. Comments before the code stay, as SQL Server
        ''' keeps them with a procedure's text.
        ''' </summary>
        Private Shared Sub AddBatch(commands As IList(Of ScriptParsers.DbExecuteCommand), batch As String, printCommand As String)
            Dim position = 0
            Do
                Do While position < batch.Length AndAlso Char.IsWhiteSpace(batch(position))
                    position += 1
                Loop
                If position >= batch.Length Then Return
                Dim lineEnd = batch.IndexOfAny(LineBreaks, position)
                If lineEnd < 0 Then lineEnd = batch.Length
                Dim message As String = Nothing
                If Not TryGetPrintMessage(batch.Substring(position, lineEnd - position), printCommand, ";", message) Then Exit Do
                AddInternal(commands, message)
                position = lineEnd
            Loop
            Dim text = batch.Substring(position)
            If Not IsBlank(text) Then AddCommand(commands, text)
        End Sub

        ''' <summary>
        ''' True if line starts with the print command followed by a blank or nothing. The message
        ''' is the rest of the line without one trailing terminator, e.g. "-- print Table created;"
        ''' gives "Table created". The command is matched without case, as PROMPT and ECHO are.
        ''' </summary>
        Private Shared Function TryGetPrintMessage(line As String, printCommand As String, terminator As String,
                                                   ByRef message As String) As Boolean
            If String.IsNullOrEmpty(printCommand) OrElse Not line.StartsWith(printCommand, StringComparison.OrdinalIgnoreCase) Then Return False
            If line.Length > printCommand.Length AndAlso Not Char.IsWhiteSpace(line(printCommand.Length)) Then Return False
            message = line.Substring(printCommand.Length).Trim()
            If Not String.IsNullOrEmpty(terminator) AndAlso message.EndsWith(terminator, StringComparison.Ordinal) Then
                message = message.Substring(0, message.Length - terminator.Length).TrimEnd()
            End If
            Return True
        End Function

        ''' <summary>
        ''' True if the text holds nothing but blanks, "--" comments and block comments.
        ''' </summary>
        Private Shared Function IsBlank(text As String) As Boolean
            Dim i = 0
            Do While i < text.Length
                Dim c = text(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "-"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "-"c Then
                    i = text.IndexOfAny(LineBreaks, i)
                    If i < 0 Then Return True
                ElseIf c = "/"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "*"c Then
                    i = text.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    If i < 0 Then Return True
                    i += 2
                Else
                    Return False
                End If
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Adds the trimmed text. A one-line USE command is marked, so the caller can follow the
        ''' database change.
        ''' </summary>
        Private Shared Sub AddCommand(commands As IList(Of ScriptParsers.DbExecuteCommand), text As String)
            text = text.Trim()
            If text.Length = 0 Then Return
            Dim isUse = text.Length > 4 AndAlso text.StartsWith("USE", StringComparison.OrdinalIgnoreCase) AndAlso
                Char.IsWhiteSpace(text(3)) AndAlso text.IndexOfAny(LineBreaks) < 0
            commands.Add(New ScriptParsers.DbExecuteCommand With {.CommandText = text, .IsUse = isUse})
        End Sub

        Private Shared Sub AddInternal(commands As IList(Of ScriptParsers.DbExecuteCommand), message As String)
            commands.Add(New ScriptParsers.DbExecuteCommand With {.CommandText = message, .IsInternal = True})
        End Sub

#End Region

#Region " Scanner "

        ''' <summary>
        ''' The script rules of one server, read by ScriptScanner.
        ''' </summary>
        Private NotInheritable Class ScriptDialect
            ''' <summary> Statement terminator; Nothing or empty means ";". </summary>
            Friend Terminator As String
            Friend PrintCommand As String
            ''' <summary> Characters that open a string, closed by the same character. </summary>
            Friend StringQuotes As String = "'"
            ''' <summary> Characters that open a quoted name; "[" is closed by "]". </summary>
            Friend IdentifierQuotes As String = """"
            ''' <summary> A backslash escapes the next character in strings. </summary>
            Friend BackslashEscapes As Boolean
            ''' <summary> E'...' strings take backslash escapes. </summary>
            Friend EscapeStringPrefix As Boolean
            ''' <summary> q'[...]' strings, with any closing character. </summary>
            Friend AlternativeQuotes As Boolean
            ''' <summary> $$...$$ strings. </summary>
            Friend DollarQuotes As Boolean
            ''' <summary> $tag$...$tag$ strings too. </summary>
            Friend DollarQuoteTags As Boolean
            Friend HashComments As Boolean
            Friend SlashSlashComments As Boolean
            ''' <summary> "--" starts a comment only when a blank or the end follows. </summary>
            Friend DashCommentNeedsBlank As Boolean
            Friend NestedComments As Boolean
            ''' <summary> /*! ... */ is code, not a comment. </summary>
            Friend ExecutableComments As Boolean
            ''' <summary> DELIMITER lines change the terminator. </summary>
            Friend DelimiterCommand As Boolean
            ''' <summary> --#SET TERMINATOR lines change the terminator. </summary>
            Friend TerminatorDirective As Boolean
            ''' <summary> A line holding only "/" ends a statement; blocks end only there. </summary>
            Friend SlashLines As Boolean
            ''' <summary> A line holding only GO ends a statement too. </summary>
            Friend GoLines As Boolean
            ''' <summary> The terminator does not count inside parentheses. </summary>
            Friend ParenthesesNest As Boolean
            ''' <summary> Blocks end with END_PROCEDURE, END_FUNCTION or END_TRIGGER, not END. </summary>
            Friend EndWords As Boolean
            ''' <summary> CREATE statements of these kinds may hold terminators in a block body. </summary>
            Friend BlockKinds As String()
            ''' <summary> Given the first words (upper case), True if the statement is a block. </summary>
            Friend BlockStart As Func(Of IList(Of String), Boolean)
        End Class

        ''' <summary>
        ''' Reads a script once, left to right. Between statements it looks for print lines and
        ''' terminator directives; inside a statement it skips quoted text and comments whole and
        ''' counts block openers (BEGIN, CASE, and IF, LOOP, WHILE, REPEAT or FOR where a statement
        ''' may start) against END, so a terminator inside a block body does not end the statement.
        ''' </summary>
        Private NotInheritable Class ScriptScanner
            ''' <summary> The first words of a statement kept to recognise blocks. </summary>
            Private Const MaxWords As Integer = 8
            ''' <summary> After these tokens, IF, LOOP, WHILE, REPEAT and FOR open a statement. </summary>
            Private Shared ReadOnly StatementStarters As New HashSet(Of String)(StringComparer.Ordinal) From {
                ";", ":", "BEGIN", "THEN", "ELSE", "DO", "LOOP", "REPEAT", "ROW", "ATOMIC"}
            ''' <summary> CREATE statements naming one of these first are never blocks. </summary>
            Private Shared ReadOnly CreateStopWords As New HashSet(Of String)(StringComparer.Ordinal) From {
                "TABLE", "VIEW", "INDEX", "SEQUENCE", "SCHEMA", "DATABASE", "USER", "ROLE", "SYNONYM"}

            Private ReadOnly Script As String
            Private ReadOnly Dialect As ScriptDialect
            Private ReadOnly Commands As New List(Of ScriptParsers.DbExecuteCommand)
            Private Terminator As String
            ''' <summary> A terminator made of letters, such as GO, counts only on a line of its own. </summary>
            Private IsWordTerminator As Boolean
            Private Position As Integer
            ''' <summary> Only blanks since the last line break. </summary>
            Private LineStart As Boolean = True

            ' The statement being read. StatementStart is -1 between statements.
            Private StatementStart As Integer = -1
            Private ReadOnly Words As New List(Of String)
            Private PreviousToken As String
            Private Depth As Integer
            Private Parentheses As Integer
            Private DeclarePending As Boolean
            Private BodyEnded As Boolean

            Friend Sub New(script As String, dialect As ScriptDialect)
                Me.Script = script
                Me.Dialect = dialect
                SetTerminator(If(String.IsNullOrEmpty(dialect.Terminator), ";", dialect.Terminator))
            End Sub

            Private Sub SetTerminator(value As String)
                Terminator = value
                IsWordTerminator = True
                For Each c In value
                    If Not Char.IsLetter(c) Then IsWordTerminator = False
                Next
            End Sub

            Friend Function Parse() As List(Of ScriptParsers.DbExecuteCommand)
                Do While Position < Script.Length
                    Dim c = Script(Position)
                    If c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                        LineStart = True
                        Position += 1
                        Continue Do
                    End If
                    If Char.IsWhiteSpace(c) Then
                        Position += 1
                        Continue Do
                    End If
                    If StatementStart < 0 AndAlso ReadDirective() Then Continue Do
                    If LineStart AndAlso ReadTerminatorLine() Then Continue Do
                    LineStart = False
                    If SkipComment() Then Continue Do
                    If IsTerminatorHere() Then
                        EndStatement(Position)
                        Position += Terminator.Length
                        Continue Do
                    End If
                    If StatementStart < 0 Then StatementStart = Position
                    ReadToken()
                Loop
                EndStatement(Script.Length)
                Return Commands
            End Function

            Private Sub EndStatement(endIndex As Integer)
                If StatementStart >= 0 Then AddCommand(Commands, Script.Substring(StatementStart, endIndex - StatementStart))
                StatementStart = -1
                Words.Clear()
                PreviousToken = Nothing
                Depth = 0
                Parentheses = 0
                DeclarePending = False
                BodyEnded = False
            End Sub

            ''' <summary>
            ''' Between statements: print lines, DELIMITER lines and --#SET TERMINATOR lines, each
            ''' read to the end of its line.
            ''' </summary>
            Private Function ReadDirective() As Boolean
                Dim line = RestOfLine(Position)
                Dim message As String = Nothing
                If TryGetPrintMessage(line, Dialect.PrintCommand, If(IsWordTerminator, Nothing, Terminator), message) Then
                    AddInternal(Commands, message)
                ElseIf Dialect.DelimiterCommand AndAlso LineStart AndAlso line.Length > 9 AndAlso
                        line.StartsWith("DELIMITER", StringComparison.OrdinalIgnoreCase) AndAlso Char.IsWhiteSpace(line(9)) Then
                    Dim value = FirstToken(line.Substring(9))
                    If value.Length > 0 Then SetTerminator(value)
                ElseIf Dialect.TerminatorDirective AndAlso line.StartsWith("--#SET", StringComparison.OrdinalIgnoreCase) Then
                    ' Other --#SET options are settings of the command line processor: the line is
                    ' dropped like a comment.
                    Dim options = line.Substring(6).Trim()
                    If options.StartsWith("TERMINATOR", StringComparison.OrdinalIgnoreCase) Then
                        Dim value = FirstToken(options.Substring(10))
                        If value.Length > 0 Then SetTerminator(value)
                    End If
                Else
                    Return False
                End If
                Position = LineEnd(Position)
                Return True
            End Function

            ''' <summary>
            ''' At the start of a line: "/" alone (SQL*Plus), or a word terminator alone, ends the
            ''' statement whatever blocks are open.
            ''' </summary>
            Private Function ReadTerminatorLine() As Boolean
                Dim line = RestOfLine(Position).TrimEnd()
                If Dialect.SlashLines AndAlso line = "/" OrElse
                    IsWordTerminator AndAlso String.Equals(line, Terminator, StringComparison.OrdinalIgnoreCase) OrElse
                    Dialect.GoLines AndAlso String.Equals(line, "GO", StringComparison.OrdinalIgnoreCase) Then
                    EndStatement(Position)
                    Position = LineEnd(Position)
                    Return True
                End If
                Return False
            End Function

            Private Function SkipComment() As Boolean
                Dim c = Script(Position)
                Dim nextChar = CharAt(Position + 1)
                If c = "-"c AndAlso nextChar = "-"c AndAlso
                    (Not Dialect.DashCommentNeedsBlank OrElse Position + 2 >= Script.Length OrElse Char.IsWhiteSpace(Script(Position + 2))) OrElse
                    c = "#"c AndAlso Dialect.HashComments OrElse
                    c = "/"c AndAlso nextChar = "/"c AndAlso Dialect.SlashSlashComments Then
                    Position = LineEnd(Position)
                    Return True
                End If
                If c = "/"c AndAlso nextChar = "*"c AndAlso Not (Dialect.ExecutableComments AndAlso CharAt(Position + 2) = "!"c) Then
                    Position = BlockCommentEnd(Position)
                    Return True
                End If
                Return False
            End Function

            Private Function IsTerminatorHere() As Boolean
                If IsWordTerminator OrElse Not IsTerminatorAt(Position) Then Return False
                If StatementStart < 0 Then Return True
                If Dialect.ParenthesesNest AndAlso Parentheses > 0 Then Return False
                Return Not IsInBlock()
            End Function

            Private Function IsTerminatorAt(index As Integer) As Boolean
                Return index + Terminator.Length <= Script.Length AndAlso
                    String.CompareOrdinal(Script, index, Terminator, 0, Terminator.Length) = 0
            End Function

            ''' <summary>
            ''' True while a block statement has not reached its end. A DELIMITER other than ";"
            ''' is the script's own mark for block ends, so blocks are not counted then.
            ''' </summary>
            Private Function IsInBlock() As Boolean
                If Words.Count = 0 Then Return False
                Dim isBlock = IsCreateOf(Dialect.BlockKinds) OrElse
                    Dialect.BlockStart IsNot Nothing AndAlso Dialect.BlockStart.Invoke(Words)
                If Not isBlock Then Return False
                If Dialect.SlashLines Then Return True
                If Terminator <> ";" Then Return False
                If Dialect.EndWords Then Return Not BodyEnded
                Return Depth > 0
            End Function

            ''' <summary>
            ''' CREATE [OR REPLACE, DEFINER = ..., ...] followed by one of the kinds before any word
            ''' that names a table-like object.
            ''' </summary>
            Private Function IsCreateOf(kinds As String()) As Boolean
                If kinds Is Nothing OrElse Words(0) <> "CREATE" Then Return False
                For i = 1 To Words.Count - 1
                    If Array.IndexOf(kinds, Words(i)) >= 0 Then Return True
                    If CreateStopWords.Contains(Words(i)) Then Return False
                Next
                Return False
            End Function

            ''' <summary>
            ''' Reads one token of a statement: a quoted text, a word or a single character.
            ''' </summary>
            Private Sub ReadToken()
                Dim c = Script(Position)
                If Dialect.StringQuotes.IndexOf(c) >= 0 Then
                    Position = QuotedEnd(Position + 1, c, Dialect.BackslashEscapes)
                    PreviousToken = "'"
                ElseIf Dialect.IdentifierQuotes.IndexOf(c) >= 0 Then
                    Position = QuotedEnd(Position + 1, If(c = "["c, "]"c, c), False)
                    PreviousToken = """"
                ElseIf Dialect.AlternativeQuotes AndAlso ReadAlternativeQuote() Then
                    PreviousToken = "'"
                ElseIf Dialect.EscapeStringPrefix AndAlso (c = "E"c OrElse c = "e"c) AndAlso CharAt(Position + 1) = "'"c Then
                    Position = QuotedEnd(Position + 2, "'"c, True)
                    PreviousToken = "'"
                ElseIf Dialect.DollarQuotes AndAlso c = "$"c AndAlso ReadDollarQuote() Then
                    PreviousToken = "'"
                ElseIf c = "/"c AndAlso CharAt(Position + 1) = "*"c Then
                    ' An executable comment: code to the server, opaque here.
                    Position = BlockCommentEnd(Position)
                    PreviousToken = "*/"
                ElseIf IsWordChar(c) Then
                    Dim i = Position + 1
                    ' A DELIMITER such as $$ may follow a word directly, as in END$$.
                    Do While i < Script.Length AndAlso IsWordChar(Script(i)) AndAlso Not (Terminator <> ";" AndAlso Not IsWordTerminator AndAlso IsTerminatorAt(i))
                        i += 1
                    Loop
                    Dim word = Script.Substring(Position, i - Position).ToUpperInvariant()
                    Position = i
                    AddWord(word)
                Else
                    If c = "("c Then Parentheses += 1
                    If c = ")"c AndAlso Parentheses > 0 Then Parentheses -= 1
                    PreviousToken = c.ToString()
                    Position += 1
                End If
            End Sub

            ''' <summary>
            ''' Keeps the first words and counts block openers and ends.
            ''' </summary>
            Private Sub AddWord(word As String)
                If Words.Count < MaxWords Then Words.Add(word)
                Select Case word
                    Case "BEGIN"
                        ' The BEGIN after a leading DECLARE section continues the block DECLARE
                        ' opened.
                        If DeclarePending AndAlso Depth = 1 Then
                            DeclarePending = False
                        Else
                            Depth += 1
                        End If
                    Case "CASE"
                        If PreviousToken <> "END" Then Depth += 1
                    Case "IF"
                        ' After THEN or ELSE of a CASE expression, IF(a, b, c) is the MySQL
                        ' function; the statement is IF ... THEN.
                        If IsStatementStart() AndAlso Not (IsBranchStart() AndAlso IsFunctionCall(Position, "THEN")) Then Depth += 1
                    Case "REPEAT"
                        If IsStatementStart() AndAlso Not (IsBranchStart() AndAlso IsFunctionCall(Position, Nothing)) Then Depth += 1
                    Case "LOOP", "WHILE", "FOR"
                        If IsStatementStart() Then Depth += 1
                    Case "END"
                        If Depth > 0 Then Depth -= 1
                    Case "DECLARE"
                        If Words.Count = 1 Then
                            Depth += 1
                            DeclarePending = True
                        End If
                    Case "END_PROCEDURE", "END_FUNCTION", "END_TRIGGER"
                        BodyEnded = True
                End Select
                PreviousToken = word
            End Sub

            Private Function IsStatementStart() As Boolean
                Return PreviousToken Is Nothing OrElse StatementStarters.Contains(PreviousToken)
            End Function

            Private Function IsBranchStart() As Boolean
                Return PreviousToken = "THEN" OrElse PreviousToken = "ELSE"
            End Function

            ''' <summary>
            ''' True if "(" follows the word at index and, when statementWord is given, that word
            ''' does not follow the closing ")". IF (a > b) THEN is a statement, IF(a, b, c) a
            ''' function.
            ''' </summary>
            Private Function IsFunctionCall(index As Integer, statementWord As String) As Boolean
                index = SkipBlanks(index)
                If CharAt(index) <> "("c Then Return False
                If statementWord Is Nothing Then Return True
                Dim level = 0
                Do While index < Script.Length
                    Dim c = Script(index)
                    If c = "("c Then
                        level += 1
                    ElseIf c = ")"c Then
                        level -= 1
                        If level = 0 Then Exit Do
                    ElseIf Dialect.StringQuotes.IndexOf(c) >= 0 Then
                        index = QuotedEnd(index + 1, c, Dialect.BackslashEscapes) - 1
                    ElseIf Dialect.IdentifierQuotes.IndexOf(c) >= 0 Then
                        index = QuotedEnd(index + 1, If(c = "["c, "]"c, c), False) - 1
                    End If
                    index += 1
                Loop
                index = SkipBlanks(index + 1)
                Return Not (index + statementWord.Length <= Script.Length AndAlso
                    String.Compare(Script, index, statementWord, 0, statementWord.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                    Not IsWordChar(CharAt(index + statementWord.Length)))
            End Function

            Private Function IsWordChar(c As Char) As Boolean
                Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c AndAlso Not Dialect.HashComments
            End Function

            ''' <summary>
            ''' Index after the closing quote, or the end of the script. A doubled closing quote
            ''' is part of the text.
            ''' </summary>
            Private Function QuotedEnd(start As Integer, closing As Char, backslashEscapes As Boolean) As Integer
                Dim i = start
                Do While i < Script.Length
                    Dim c = Script(i)
                    If backslashEscapes AndAlso c = "\"c Then
                        i += 2
                    ElseIf c = closing Then
                        If CharAt(i + 1) <> closing Then Return i + 1
                        i += 2
                    Else
                        i += 1
                    End If
                Loop
                Return Script.Length
            End Function

            ''' <summary>
            ''' Oracle q'x...x' and nq'x...x' strings, where x closes with its pair: ], }, ) or >.
            ''' </summary>
            Private Function ReadAlternativeQuote() As Boolean
                Dim i = Position
                If (Script(i) = "n"c OrElse Script(i) = "N"c) AndAlso (CharAt(i + 1) = "q"c OrElse CharAt(i + 1) = "Q"c) Then i += 1
                If Not (Script(i) = "q"c OrElse Script(i) = "Q"c) OrElse CharAt(i + 1) <> "'"c OrElse i + 2 >= Script.Length Then Return False
                Dim closing = Script(i + 2)
                Select Case closing
                    Case "["c : closing = "]"c
                    Case "{"c : closing = "}"c
                    Case "("c : closing = ")"c
                    Case "<"c : closing = ">"c
                End Select
                Dim close = Script.IndexOf(closing & "'", i + 3, StringComparison.Ordinal)
                Position = If(close < 0, Script.Length, close + 2)
                Return True
            End Function

            ''' <summary>
            ''' $$...$$, and $tag$...$tag$ where tags are allowed. $1 is a parameter, not a quote.
            ''' </summary>
            Private Function ReadDollarQuote() As Boolean
                Dim tagEnd As Integer
                Dim nextChar = CharAt(Position + 1)
                If nextChar = "$"c Then
                    tagEnd = Position + 1
                ElseIf Dialect.DollarQuoteTags AndAlso (Char.IsLetter(nextChar) OrElse nextChar = "_"c) Then
                    tagEnd = Position + 2
                    Do While tagEnd < Script.Length AndAlso (Char.IsLetterOrDigit(Script(tagEnd)) OrElse Script(tagEnd) = "_"c)
                        tagEnd += 1
                    Loop
                    If CharAt(tagEnd) <> "$"c Then Return False
                Else
                    Return False
                End If
                Dim tag = Script.Substring(Position, tagEnd - Position + 1)
                Dim close = Script.IndexOf(tag, tagEnd + 1, StringComparison.Ordinal)
                Position = If(close < 0, Script.Length, close + tag.Length)
                Return True
            End Function

            ''' <summary>
            ''' Index after the comment starting at start, or the end of the script.
            ''' </summary>
            Private Function BlockCommentEnd(start As Integer) As Integer
                Dim level = 0
                Dim i = start
                Do While i < Script.Length - 1
                    If Script(i) = "/"c AndAlso Script(i + 1) = "*"c AndAlso (level = 0 OrElse Dialect.NestedComments) Then
                        level += 1
                        i += 2
                    ElseIf Script(i) = "*"c AndAlso Script(i + 1) = "/"c Then
                        level -= 1
                        i += 2
                        If level = 0 Then Return i
                    Else
                        i += 1
                    End If
                Loop
                Return Script.Length
            End Function

            Private Function CharAt(index As Integer) As Char
                Return If(index >= 0 AndAlso index < Script.Length, Script(index), ChrW(0))
            End Function

            Private Function SkipBlanks(index As Integer) As Integer
                Do While index < Script.Length AndAlso Char.IsWhiteSpace(Script(index))
                    index += 1
                Loop
                Return index
            End Function

            Private Function LineEnd(index As Integer) As Integer
                Dim i = Script.IndexOfAny(LineBreaks, Math.Min(index, Script.Length))
                Return If(i < 0, Script.Length, i)
            End Function

            Private Function RestOfLine(index As Integer) As String
                Return Script.Substring(index, LineEnd(index) - index)
            End Function

            Private Shared Function FirstToken(text As String) As String
                text = text.Trim()
                Dim blank = 0
                Do While blank < text.Length AndAlso Not Char.IsWhiteSpace(text(blank))
                    blank += 1
                Loop
                Return text.Substring(0, blank)
            End Function
        End Class

#End Region

    End Class

End Namespace
