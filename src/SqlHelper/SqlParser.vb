Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Galtario.Data.SqlHelper.Core

Namespace SqlHelper
Friend NotInheritable Class SqlParser

#Region "Constructor"

    Private Sub New()

    End Sub

#End Region

#Region "Query object formatter"

    Friend Shared Function GetQueryObjectFromCommandText(ByVal commandText As String) As String
        Dim objectType As String = Nothing
        Return GetQueryObjectFromCommandText(commandText, objectType)
    End Function

    Friend Shared Function GetQueryObjectFromCommandText(ByVal commandText As String, ByRef objectType As String) As String
        Dim tokens As IList(Of CommandTextToken) = Nothing
        Return GetQueryObjectFromCommandText(commandText, objectType, tokens)
    End Function

    Friend Shared Function GetQueryObjectFromCommandText(ByVal commandText As String, ByRef objectType As String, ByRef tokens As IList(Of CommandTextToken)) As String
        If String.IsNullOrEmpty(commandText) Then
            Return Nothing
        End If

        If HttpParser.StartsAsUrl(commandText) Then
            'When the command text is an URL, it is also its query object and
            'it can not be parsed. In simpler words, 'the URL is the query
            'object'. Just return null
            objectType = "HTTP"
            Return Nothing
        End If

        Dim tokenizer As New CommandTextTokenizer()
        tokens = tokenizer.GetTokens(commandText)

        If tokens.Count = 0 Then
            Return Nothing
        End If

        Dim result As String = Nothing
        If tokens.Count = 1 Then
            'It is a pure query object
            objectType = "VIEW"
            result = tokens(0).Value
            If result.Chars(result.Length - 1) <> tokenizer.DelimitedChar Then
                result = NameParser.GetQueryObject(tokens(0).Value, tokenizer.DelimitedChar)
            End If
            Return result
        End If

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "SELECT"
                objectType = "VIEW"
                result = SqlParser.GetSelectObjectFromCommandText(tokens, tokenizer.DelimitedChar, objectType)
                Return result
            Case "EXEC", "EXECUTE"
                result = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"
            Case "BEGIN"
                result = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"
            Case "CALL"
                result = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"
            Case "{"
                '{CALL object}
                If tokens.Count > 3 AndAlso tokens(1).Value.ToUpperInvariant() = "CALL" Then
                    result = CommandTextTokenizer.GetObject(tokens, 2)
                End If
                objectType = "PROCEDURE"
            Case "DECLARE"
                objectType = "CODE"
                Return Nothing
            Case "INSERT"
                result = CommandTextTokenizer.GetObject(tokens, 1)
                If String.Equals(result, "INTO", StringComparison.OrdinalIgnoreCase) Then
                    result = CommandTextTokenizer.GetObject(tokens, 2)
                End If
                objectType = "INSERT"
            Case "UPDATE"
                Dim index As Integer = 1
                SqlParser.SkipTop(tokens, index)
                result = CommandTextTokenizer.GetObject(tokens, index)
                objectType = "UPDATE"
            Case "DELETE"
                If SqlParser.StartsAsUrl(tokens, 1) Then
                    objectType = "HTTP"
                    Return Nothing
                Else
                    Dim index As Integer = 1
                    SqlParser.SkipTop(tokens, index)
                    result = CommandTextTokenizer.GetObject(tokens, index)
                    If String.Equals(result, "FROM", StringComparison.OrdinalIgnoreCase) Then
                        result = CommandTextTokenizer.GetObject(tokens, index + 1)
                    End If
                    objectType = "DELETE"
                End If
            Case "MERGE"
                If SqlParser.StartsAsUrl(tokens, 1) Then
                    objectType = "HTTP"
                    Return Nothing
                Else
                    objectType = "CODE"
                    Return Nothing
                End If
            Case "GET", "POST", "PUT", "PATCH"
                objectType = "HTTP"
                Return Nothing
            Case Else
                result = CommandTextTokenizer.GetObject(tokens, 0)
                If Not String.Equals(commandText.Trim(), result) Then
                    If SqlParser.StartsAsUrl(tokens, 0) Then
                        objectType = "HTTP"
                        Return Nothing
                    ElseIf SqlParser.IsObjectWithRestrictions(tokens, 0) Then
                        ' Example: BaseView, x=1
                        objectType = "VIEW"
                        Return SqlParser.GetRestOfTokens(tokens, 0)
                    Else
                        Return Nothing
                    End If
                Else
                    objectType = "VIEW"
                End If
        End Select
        result = NameParser.GetQueryObject(result, tokenizer.DelimitedChar)
        Return result
    End Function

    Friend Shared Function GetSelectObjectFromCommandText(ByVal tokens As IList(Of CommandTextToken), ByVal delimitedChar As Char, ByRef objectType As String) As String
        Dim state As Integer = 0
        Dim commaCount As Integer = 1
        Dim inBraces As Boolean = False
        Dim parsedResult As String = Nothing

        For i As Integer = 0 To tokens.Count - 1
            Select Case tokens(i).Value
                Case "("
                    If state = 0 Then
                        inBraces = True
                    End If
                    i = CommandTextTokenizer.GetClosingBracketIndex(tokens, i)
                    Continue For
                Case ","
                    If state = 0 Then
                        commaCount += 1
                    ElseIf state = 2 Then
                        ' Reached the WHERE clause. This means that the query
                        ' object contains conditions.
                        Return Nothing
                    Else
                        ' Just skip it as the commas inside the parenthesis
                        ' and functions have been skipped by the above case
                    End If
            End Select

            Select Case tokens(i).Value.ToUpperInvariant()
                Case "FROM"
                    ' Check if there are more items and the next one is not a '('
                    '  select json_value(@json,'$.customerUid') as uid into #codebook

                    ' In this case, the query object name is not "select".
                    Dim sourceIndex As Integer = i + 1
                    If sourceIndex = tokens.Count Then
                        ' the command text ends with the "from" token. This
                        ' indicates an invalid command text.
                        Return Nothing
                    End If

                    If tokens(sourceIndex).Value = "(" Then
                        ' SELECT '1' FROM (
                        Return Nothing
                    End If

                    ' Check the source part
                    If sourceIndex = tokens.Count - 1 Then
                        ' This is the last token from a valid command text.
                        parsedResult = tokens(sourceIndex).Value
                        If parsedResult.Chars(parsedResult.Length - 1) <> delimitedChar Then
                            If state = 0 Then state = 1
                            Exit For
                        Else
                            Return parsedResult
                        End If
                    End If

                    Dim result As String
                    If SqlParser.StartsAsUrl(tokens, sourceIndex) Then
                        result = SqlParser.GetNonQuotedUrl(tokens, sourceIndex)
                        Return result
                    End If

                    ' For SQL statements that probably select a view with conditions
                    ' 09.2019
                    ' Example: select ID, Name from ProductsView as t, where t.ID = 5
                    If SqlParser.IsObjectWithRestrictions(tokens, sourceIndex) Then
                        Return SqlParser.GetRestOfTokens(tokens, sourceIndex)
                    End If

                    If state <> 0 Then
                        Return Nothing
                    Else
                        state = 1
                    End If
                    parsedResult = CommandTextTokenizer.GetObject(tokens, i + 1, i)
                    If i < tokens.Count AndAlso tokens(i).Value = "(" Then
                        ' Schema.Function(Field) as Object
                        objectType = "FUNCTION"
                        If String.Equals(tokens(sourceIndex).Value, "TABLE", StringComparison.OrdinalIgnoreCase) Then
                            sourceIndex = i + 1
                            parsedResult = CommandTextTokenizer.GetObject(tokens, sourceIndex, sourceIndex)
                        End If
                        ' Skip to closing bracket
                        i = CommandTextTokenizer.GetClosingBracketIndex(tokens, i)
                        Continue For
                    End If
                    i -= 1
                Case "JOIN"
                    ' Reached the JOIN clause before the WHERE clause.
                    ' This means that the query object contains joins.
                    Return Nothing
                Case "WHERE"
                    ' Do not get out of the loop. Maybe the object name is
                    ' a table-valued function and the parameters will include
                    ' Select statements with commas
                    state = 2
                Case "GROUP"
                    ' Reached the GROUP clause before the WHERE clause.
                    ' This means that the query object contains grouping.
                    Return Nothing
                Case "ORDER"
                    state = 3
                Case "UNION"
                    ' Reached the UNION clause before the WHERE clause.
                    ' This means that the query object returns multiple datasets.
                    Return Nothing
            End Select
        Next
        If state = 0 OrElse (state = 1 AndAlso (String.Equals(parsedResult, "DUAL", StringComparison.OrdinalIgnoreCase) OrElse
                                                String.Equals(parsedResult, "SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase))) Then
            ' No 'FROM' keyword. It is a query object without
            ' parameters. The code could detect if it is a function-
            ' based view. However, most of the functions do not
            ' take parameters so checking if the token is a function
            ' is irrelevant
            If commaCount = 1 Then
                If inBraces Then
                    ' This is a function call. Example:
                    ' SELECT dbo.MyFunction(@p0, @p1) as MyAlias
                    parsedResult = CommandTextTokenizer.GetObject(tokens, 1)
                    objectType = "FUNCTION"
                End If
            End If
        End If
        parsedResult = NameParser.GetQueryObject(parsedResult, delimitedChar)
        Return parsedResult
    End Function

    Private Shared Function StartsAsUrl(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As Boolean
        If index + 3 > tokens.Count Then
            Return False
        End If

        Dim token As CommandTextToken = tokens(index)
        If (token.Value = "https:" OrElse token.Value = "http:") AndAlso
                tokens(index + 1).Value = "/" AndAlso tokens(index + 2).Value = "/" AndAlso
                    Not token.WhiteSpaced AndAlso Not tokens(index + 1).WhiteSpaced AndAlso
                        Not tokens(index + 2).WhiteSpaced Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function IsObjectWithRestrictions(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As Boolean
        ' Example:
        ' SELECT "PER".* FROM R_PER_ALL_PEOPLE_F "PER" , R_PER_ALL_ASSIGNMENTS_F "ASG" WHERE "PER".PERSON_ID >= 180
        ' CURRENT_PRD o, [BO_STATUS] st WHERE o.prd_nid = CompetitorPeriod.prd_nid AND st.sta_nid = o.sta_nid AND

        If tokens(index + 1).Value <> "," Then
            Return False
        End If

        ' Expects a list of objects delimitted with ','
        Dim somethingFound As Boolean = True

        'Count the thing/, thing/ patterns. Only tables are accepted
        Dim thingCount As Integer = 1
        Dim commaCount As Integer = 1
        Dim lastIsComma As Boolean = False

        For i As Integer = index + 2 To tokens.Count - 1
            If tokens(i).Value = "," Then
                lastIsComma = False
            Else
                If lastIsComma AndAlso tokens(i).Value <> "," AndAlso
                        Not tokens(i - 1).Value.EndsWith("$'", StringComparison.Ordinal) Then
                    somethingFound = False
                    Exit For
                Else
                    lastIsComma = True
                End If
            End If
        Next

        If somethingFound Then
            If commaCount = 2 AndAlso thingCount = 1 Then
                ' Commma found. This is not an object with restrictions. It
                ' is a datatable. Example:
                ' SELECT c, d, e FROM T
                Return False
            End If
            Return True
        End If

        Return False
    End Function

    Private Shared Function GetRestOfTokens(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
        Dim result As New StringBuilder()
        For i As Integer = index To tokens.Count - 1
            result.Append(tokens(i).Value)
        Next
        Return result.ToString()
    End Function

    Private Shared Function GetNonQuotedUrl(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
        Dim result As New StringBuilder()
        For i As Integer = index To tokens.Count - 1
            result.Append(tokens(i).Value)
            If tokens(i).WhiteSpaced Then
                Exit For
            End If
        Next
        Return result.ToString()
    End Function

    ' UPDATE TOP(5) ...
    Private Shared Sub SkipTop(ByVal tokens As IList(Of CommandTextToken), ByRef index As Integer)
        If index + 2 < tokens.Count AndAlso tokens(index).Value.ToUpperInvariant() = "TOP" Then
            If tokens(index + 1).Value <> "(" Then
                index += 2
            ElseIf index + 4 < tokens.Count AndAlso tokens(index + 3).Value = ")" Then
                ' TOP(5)
                index += 4
            End If
        End If
    End Sub

#End Region

#Region "Actual parameter and key finder"

    Friend Shared Sub ExtractActualParameterValues(ByVal commandText As String, ByVal values As IDictionary(Of String, String))
        If values Is Nothing Then
            Throw New ArgumentNullException(NameOf(values))
        End If
        If String.IsNullOrEmpty(commandText) Then
            Return
        End If

        ' Read tokens
        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
        If tokens.Count = 0 Then
            Return
        End If

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "SELECT"
                SqlParser.ParseWhereValues(tokens, values)
            Case "EXEC", "EXECUTE"
                SqlParser.ParseParameterValues(tokens, values)
            Case "BEGIN"
                SqlParser.ParseParameterValues(tokens, values)
            Case "CALL"
                SqlParser.ParseParameterValues(tokens, values)
            Case "{"
                SqlParser.ParseParameterValues(tokens, values)
        End Select
    End Sub

    Private Shared Sub ParseWhereValues(ByVal tokens As IList(Of CommandTextToken), ByVal values As IDictionary(Of String, String))
        ' Scan tokens to find the 'WHERE' clause. In some cases there is no 'WHERE' clause but the command is a proc call,
        ' for example "SELECT LoadUser(@p0, @p1)" or "SELECT TOP 1 proc_FindUser(@p)
        Dim whereFoundIndex As Integer = 0
        Dim firstIndexInFrom As Integer = 0
        For i As Integer = 0 To tokens.Count - 1
            Dim token As String = tokens(i).Value
            If token = "(" Then
                If firstIndexInFrom = 0 Then
                    ' SELECT TOP 1 proc_UserFind(@x, @z) FROM ...
                    '                        ^
                    firstIndexInFrom = i
                End If
            ElseIf token.Length = 5 AndAlso token.ToUpperInvariant() = "WHERE" Then
                whereFoundIndex = i + 1
                Exit For
            End If
        Next

        If whereFoundIndex = 0 Then
            If firstIndexInFrom > 0 Then
                ParseParameterValues(tokens, values)
                ParsePostgreSqlValues(values)
            End If
            Return
        End If

        While whereFoundIndex > 0 AndAlso whereFoundIndex + 2 < tokens.Count
            Dim fieldName As String = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, whereFoundIndex, whereFoundIndex))
            ' Before extracting the literal value, determine if there is an
            ' operator other than =, >, <, >=, <= or <> in the form of
            ' ([Schema].)[Object].[Name]
            ' SELECT * FROM [SCHEMA].PRODUCTS WHERE ID = @i
            Select Case tokens(whereFoundIndex).Value
                Case "="
                    whereFoundIndex += 1
                    values(fieldName) = GetWhereValue(tokens, whereFoundIndex)
                    whereFoundIndex += 1
                Case ">", "<", ">=", "<=", "<>", "!="
                    values(fieldName) = tokens(whereFoundIndex).Value & tokens(whereFoundIndex + 1).Value
                    whereFoundIndex += 2
                Case Else
                    ' Not standard condition. Check some operators like
                    ' IS NULL or IS NOT NULL and IN (p1, p2, ...)
                    Dim testString As String = tokens(whereFoundIndex).Value.ToUpperInvariant()
                    Select Case testString
                        Case "IS"
                            ' SELECT * FROM P WHERE ID IS [NOT] NULL
                            ' SELECT * FROM P WHERE ID IS NULL AND etc.
                            ' Literal 'IS' could be unavailable in very short commands
                            If whereFoundIndex + 1 < tokens.Count AndAlso
                               tokens(whereFoundIndex + 1).Value.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                                values(fieldName) = "IS NULL"
                                whereFoundIndex += 2
                            ElseIf whereFoundIndex + 1 < tokens.Count AndAlso
                                   tokens(whereFoundIndex + 1).Value.Equals("NOT", StringComparison.OrdinalIgnoreCase) AndAlso
                                   tokens(whereFoundIndex + 2).Value.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                                values(fieldName) = "IS NOT NULL"
                                whereFoundIndex += 3
                            Else
                                ' Not recognized syntax
                                Exit While
                            End If
                        Case "IN"
                            ' Check if the next is a "("
                            If tokens(whereFoundIndex + 1).Value <> "(" Then
                                Exit While
                            End If
                            Dim sb As New StringBuilder("IN (")
                            For i As Integer = whereFoundIndex + 2 To tokens.Count - 1
                                sb.Append(tokens(i).Value)
                                If tokens(i).Value = ")" Then
                                    whereFoundIndex = i + 1
                                    Exit For
                                End If
                            Next
                            values(fieldName) = sb.ToString()
                        Case "BETWEEN"
                            ' SELECT * FROM PRODUCT WHERE ID BETWEEN 3 AND 5
                            If whereFoundIndex + 3 < tokens.Count Then
                                values(fieldName) = tokens(whereFoundIndex).Value & " " &
                                                tokens(whereFoundIndex + 1).Value & " " &
                                                tokens(whereFoundIndex + 2).Value & " " &
                                                tokens(whereFoundIndex + 3).Value
                                whereFoundIndex += 4
                            Else
                                ' set to empty so no parameters can be
                                ' generated from this object
                                values.Clear()
                                Exit While
                            End If
                        Case Else
                            ' Unknown, stop processing possible input
                            Exit While
                    End Select
            End Select

            If whereFoundIndex >= tokens.Count Then
                Exit While
            End If
            Dim testToken As String = tokens(whereFoundIndex).Value.ToUpperInvariant()
            If testToken <> "AND" AndAlso testToken <> "OR" Then
                Exit While
            End If
            whereFoundIndex += 1
        End While
    End Sub

    Private Shared Function GetWhereValue(ByVal tokens As IList(Of CommandTextToken), ByRef index As Integer) As String
        Dim inValue As String = tokens(index).Value
        If String.IsNullOrEmpty(inValue) Then
            Return inValue
        End If

        ' Check if it is a date value
        If inValue(0) = "#"c AndAlso index + 4 < tokens.Count AndAlso tokens(index + 1).Value = "-" AndAlso tokens(index + 3).Value = "-" Then
            ' date
            Dim v As String = tokens(index + 4).Value
            If v.EndsWith("#", StringComparison.Ordinal) Then
                inValue = tokens(index).Value & tokens(index + 1).Value & tokens(index + 2).Value & tokens(index + 3).Value & tokens(index + 4).Value
                index += 4
            ElseIf index + 5 < tokens.Count AndAlso tokens(index + 5).Value.EndsWith("#", StringComparison.Ordinal) Then
                ' datetime
                inValue = tokens(index).Value & tokens(index + 1).Value & tokens(index + 2).Value &
                   tokens(index + 3).Value & tokens(index + 4).Value & " " & tokens(index + 5).Value
                index += 5
            End If
        End If

        Return inValue
    End Function

    Private Shared Sub ParseParameterValues(ByVal tokens As IList(Of CommandTextToken), ByVal values As IDictionary(Of String, String))
        ' Now check the statement type. Probably this method will be called
        ' for EXEC, CALL and {CALL} statements
        Dim index As Integer
        Dim paramNum As Integer

        Dim firstTokenInStatement As String = tokens(0).Value.ToUpperInvariant()

        Select Case firstTokenInStatement
            Case "EXEC", "EXECUTE"
                index = CommandTextTokenizer.GetNextTermIndex(tokens, 1)
            Case "BEGIN", "CALL", "{", "SELECT"
                While index < tokens.Count AndAlso tokens(index).Value <> "("
                    ' MSSQL EXECUTE sp_getapplock @Resource = '...'
                    index += 1
                End While

                If index + 1 >= tokens.Count OrElse tokens(index).Value <> "(" Then
                    ' There aren't tokens left
                    Return
                End If

                ' EXEC PROC (p) vs SELECT * FROM TABLE (DB.GetList(x))
                '                           ^    ^
                '   index - 1 --------------+    +-- index
                If String.Equals(tokens(index - 1).Value, "TABLE", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(tokens(0).Value, "SELECT", StringComparison.OrdinalIgnoreCase) Then
                    index += 1
                    While index < tokens.Count AndAlso tokens(index).Value <> "("
                        index += 1
                    End While
                    If index + 1 >= tokens.Count OrElse tokens(index).Value <> "(" Then
                        ' There aren't tokens left
                        Return
                    End If
                End If

                If tokens(index + 1).Value = ")" Then
                    ' Not a parameter. SP call, without parameters
                    Return
                End If
                index += 1
            Case Else
                Return
        End Select

        ' MSSQL EXEC sp_xxx par1; MYSQL CALL sp_xxx(par1)
        '                  ^                 ^
        If index < tokens.Count Then
            paramNum = 0
            While index > 0
                paramNum += 1
                If index + 2 < tokens.Count AndAlso (tokens(index + 1).Value = "=" OrElse tokens(index + 1).Value = "=>") Then
                    ' In MSSQL exec: it is of the form @param=value, 
                    ' in MYSQL exec it is @param=>value
                    values(GetParameterName(tokens(index).Value)) = tokens(index + 2).Value
                    index += 3
                ElseIf index + 5 < tokens.Count AndAlso tokens(index + 1).Value = "(" AndAlso tokens(index + 5).Value = ")" AndAlso
                    String.Equals(tokens(index).Value, "CAST", StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(tokens(index + 3).Value, "AS", StringComparison.OrdinalIgnoreCase) Then

                    ' Compound assignment. Example:
                    ' EXEC dbo.LoadData p0 = CAST(@_p0 AS INT), p1 = CAST(@_p1 AS INT) 
                    values(paramNum.ToString("G", CultureInfo.InvariantCulture)) = tokens(index + 2).Value
                    index += 6
                Else
                    values(paramNum.ToString("G", CultureInfo.InvariantCulture)) = tokens(index).Value
                    index += 1
                End If
                ' Skip the delimered comma
                If index + 1 < tokens.Count AndAlso tokens(index).Value = "," Then
                    ' MSSQL EXEC sp_xxx par1, par;   mysql call sp_xxx(par1, par2)
                    '                         ^                      ^
                    index += 1
                Else
                    Exit While
                End If
            End While
        End If
    End Sub

    Private Shared Function GetParameterName(ByVal name As String) As String
        ' Removes double quotes and square brackets
        If name.StartsWith("""", StringComparison.Ordinal) AndAlso name.EndsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2).Replace("""""", """")
        ElseIf name.StartsWith("@", StringComparison.Ordinal) Then
            Return name.Substring(1)
        Else
            Return name
        End If
    End Function

    Private Shared Sub ParsePostgreSqlValues(ByVal values As IDictionary(Of String, String))
        ' Example
        ' IN 3 PROCESS @customerCreditLossAccountUid:=@customerCreditLossAccountUid,@invoicedCustomerUid:=@invoicedCustomerUid
        ' OUT 'customerCreditLossAccountUid',3 PROCESS @customerCreditLossAccountUid,@invoicedCustomerUid
        ' IN 3 PROCESS @customerCreditLossAccountUid:='...', @invoicedCustomerUid:='...'
        ' OUT customerCreditLossAccountUid, invoicedCustomerUid PROCESS '...', '...'
        Dim items() As KeyValuePair(Of String, String) = values.ToArray()
        For Each kvp As KeyValuePair(Of String, String) In items
            If kvp.Value Is Nothing Then
                Continue For
            End If

            Dim assignIndex As Integer = kvp.Value.IndexOf(":=", StringComparison.Ordinal)
            Dim castIndex As Integer = kvp.Value.IndexOf("::", StringComparison.Ordinal)

            ' The basic method to replace with an ordinary assignment
            If assignIndex < 0 AndAlso castIndex < 0 Then
                Continue For
            End If

            If castIndex > 0 AndAlso assignIndex > castIndex + 1 Then
                Continue For
            End If

            ' A postgre assign using a name and a cast? Example:
            ' @_p0:=p0::int, @_p1:=@p1::int
            Dim v As String = If(castIndex > 0, kvp.Value.Substring(0, castIndex), kvp.Value)
            If assignIndex > 0 Then
                values.Remove(kvp.Key)
                values(kvp.Value.Substring(0, assignIndex)) = v.Substring(assignIndex + 2).TrimStart()
            Else
                ' ... just a type-cast
                values(kvp.Key) = v
            End If
        Next
    End Sub

#End Region

#Region "Format Command Text"

    <SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")>
    Friend Shared Function FormatCommandText(ByVal commandText As String) As String
        If String.IsNullOrEmpty(commandText) Then
            Return commandText
        End If
        If commandText.StartsWith("SELECT", StringComparison.Ordinal) Then
            Return FormatSelectCommandText(commandText)
        End If

        If commandText.StartsWith("UPDATE", StringComparison.Ordinal) OrElse (commandText.StartsWith("ALTER", StringComparison.Ordinal) AndAlso commandText.IndexOf("UPDATE", StringComparison.Ordinal) > 0) Then
            Return FormatUpdateCommandText(commandText)
        End If
        Return commandText
    End Function

    <SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")>
    Private Shared Function FormatSelectCommandText(ByVal commandText As String) As String
        If String.IsNullOrEmpty(commandText) OrElse commandText.StartsWith("SELECT *") OrElse commandText.IndexOfAny(New Char() {ChrW(13), ChrW(10)}) > 0 Then
            Return commandText
        End If
        'SELECT, FROM, WHERE, ORDER BY, AND, fields
        commandText = commandText.Replace("SELECT ", vbCrLf & "SELECT" & vbCrLf & "    ").Replace(" FROM ", vbCrLf & "FROM" & vbCrLf & "    ").Replace(" WHERE ", vbCrLf & "WHERE" & vbCrLf & "    ").Replace(" ORDER BY ", vbCrLf & "ORDER BY" & vbCrLf & "    ").Replace(" AND ", vbCrLf & "    AND ").Replace(", t.", "," & vbCrLf & "    t.").Replace(", [", "," & vbCrLf & "    [").Replace(", """, "," & vbCrLf & "    """).Replace(", `", "," & vbCrLf & "    `").Replace(", CAST(", "," & vbCrLf & "    CAST(").Replace(", CONVERT(", "," & vbCrLf & "    CONVERT(").Replace(", VARCHAR(", "," & vbCrLf & "    VARCHAR(").Replace(", RAWTOHEX(", "," & vbCrLf & "    RAWTOHEX(").Replace(", VARCHAR_FORMAT(", "," & vbCrLf & "    VARCHAR_FORMAT(").Replace(", VARCHAR_FORMAT_BIT(", "," & vbCrLf & "    VARCHAR_FORMAT_BIT(").Replace(", 1.0*MIDNIGHT", "," & vbCrLf & "    1.0*MIDNIGHT").Replace(", BIN_TO_UUID(", "," & vbCrLf & "    BIN_TO_UUID(").Replace(", ST_AsText(", "," & vbCrLf & "    ST_AsText(").Replace(", TO_", "," & vbCrLf & "    TO_")
        Return commandText
    End Function

    <SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")>
    Private Shared Function FormatUpdateCommandText(ByVal commandText As String) As String
        If String.IsNullOrEmpty(commandText) OrElse commandText.IndexOf("INSERT ", 1, StringComparison.Ordinal) > 0 OrElse commandText.IndexOf("DELETE ", 1, StringComparison.Ordinal) > 0 Then
            Return commandText
        End If
        'UPDATE, SET, WHERE, AND, fields
        Dim sUpdate As Integer = 1
        Dim startText As String = Nothing
        If commandText.StartsWith("ALTER", StringComparison.Ordinal) Then
            sUpdate = commandText.IndexOf("UPDATE ", StringComparison.Ordinal)
            If sUpdate < 0 Then
                Return commandText
            End If
            startText = commandText.Substring(0, sUpdate).Replace(" NLS", vbCrLf & "    NLS")
            commandText = commandText.Substring(sUpdate)
            sUpdate = 0
        End If
        sUpdate = commandText.IndexOf("UPDATE ", sUpdate, StringComparison.Ordinal)
        If sUpdate > 0 Then
            Return commandText
        End If
        commandText = startText & commandText.Replace(" SET ", vbCrLf & "SET" & vbCrLf & "    ").Replace(" WHERE ", vbCrLf & "WHERE" & vbCrLf & "    ").Replace(" AND ", vbCrLf & "    AND ").Replace(", t.", "," & vbCrLf & "    t.").Replace(", [", "," & vbCrLf & "    [").Replace(", """, "," & vbCrLf & "    """).Replace(", `", "," & vbCrLf & "    `").Replace(", CAST(", "," & vbCrLf & "    CAST(").Replace(", CONVERT(", "," & vbCrLf & "    CONVERT(").Replace(", VARCHAR(", "," & vbCrLf & "    VARCHAR(").Replace(", RAWTOHEX(", "," & vbCrLf & "    RAWTOHEX(").Replace(", ST_AsText(", "," & vbCrLf & "    ST_AsText(").Replace(", TO_", "," & vbCrLf & "    TO_")
        Return commandText
    End Function

#End Region

#Region "Deprecated command text parsing"

    Friend Shared Sub ParseSelectFields(ByVal commandText As String, ByVal fields As ICollection(Of String))
        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)

        Dim fromIndex As Integer = 0
        SqlParser.ParseSelectFields(tokens, fields, False, fromIndex)
    End Sub

    Friend Shared Function IsSelect(ByVal tokens As IList(Of CommandTextToken)) As Boolean
        ' Expecting, at least
        ' SELECT count count(*) FROM table
        If tokens.Count < 4 Then
            Return False
        End If
        If tokens(0).Value.ToUpperInvariant() <> "SELECT" Then
            Return False
        End If
        Return True
    End Function

    <SuppressMessage("Microsoft.Usage", "CA1801")>
    <SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")>
    Friend Shared Sub ParseSelectFields(ByVal tokens As IList(Of CommandTextToken), ByVal fields As ICollection(Of String), ByVal keepSourceFields As Boolean, ByRef fromIndex As Integer)
        If tokens Is Nothing Then
            Throw New ArgumentNullException("tokens")
        End If
        If fields Is Nothing Then
            Throw New ArgumentNullException("fields")
        End If
        'At this moment, parse only statements with a 
        '"SELECT X, Y, Z FROM ..." form
        If tokens.Count < 4 OrElse tokens(0).Value.ToUpperInvariant() <> "SELECT" Then
            Return
        End If

        Dim index As Integer = 1
        index = If(tokens(index).Value.ToUpperInvariant() = "DISTINCT", 2, 1)

        ' Check to see if "index" points to the first name in the list
        While index < tokens.Count
            ' Ignore leading comment lines
            If tokens(index).Value.StartsWith("--", StringComparison.Ordinal) Then
                Do
                    index += 1
                Loop While index < tokens.Count AndAlso tokens(index).Value.StartsWith("--", StringComparison.Ordinal)

                If index = tokens.Count Then
                    Exit While
                End If

                If tokens(index).Value = "," Then
                    index += 1
                    Continue While
                End If

                ' Last comment before from
                If String.Equals(tokens(index).Value, "FROM", StringComparison.OrdinalIgnoreCase) Then
                    fromIndex = index
                    Exit Sub
                End If
            End If

            Dim nextName As String = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index, index))
            If index < 0 OrElse index >= tokens.Count Then
                ' The sql statement has not been parsed. Possible problem:
                ' Not SQL code
                ' malformed SQL code
                fields.Clear()
                Return
            End If

            Select Case tokens(index).Value
                Case ","
                    fields.Add(nextName)
                    index += 1
                    Continue While
                Case "="
                    ' Invalid statement
                    fields.Clear()
                    Return
                Case "("
                    ' SELECT NVL(column, 'NULL') FIELD_NAME
                    '            ^                  ^
                    ' SELECT CONVERT(VARCHAR(10), GETDATE(), 101) AS Date 
                    '                      ^                    ^
                    ' SELECT MAX(ID) FROM
                    '            ^  ^
                    Select Case nextName.ToUpperInvariant()
                        Case "DATEADD"
                        Case "CAST"
                        Case "CONVERT"
                        Case "RAWTOHEX"
                        Case "VARCHAR_FORMAT", "TIME_TO_SEC", "MIDNIGHT_SECONDS", "STASTEXT", "ST_ASTEXT", "BIN_TO_UUID"
                        Case "VARCHAR_FORMAT_BIT"
                    End Select

                    Dim level As Integer = 1
                    index += 1
                    While level > 0 AndAlso index < tokens.Count
                        Select Case tokens(index).Value
                            Case "("
                                level += 1
                            Case ")"
                                level -= 1
                        End Select
                        index += 1
                    End While
                    If level > 0 Then
                        ' Syntax error
                        fields.Clear()
                        Return
                    End If
                    If index >= tokens.Count Then
                        Exit While
                    End If

                    If String.Equals(tokens(index).Value, "/", StringComparison.Ordinal) AndAlso
                        String.Equals(tokens(index + 1).Value, "86400", StringComparison.Ordinal) Then
                        ' DateTime to DB-seconds 1970-01-01. "/86400","86400" 
                        index += 2
                    End If

                    If String.Equals(tokens(index).Value, "AS", StringComparison.OrdinalIgnoreCase) Then
                        index += 1
                    End If
                    Continue While
                Case "*"
                    index += 1
                    Continue While
                Case Else
                    Select Case tokens(index).Value.ToUpperInvariant()
                        Case "AS"
                            Dim sourceField As String
                            If keepSourceFields AndAlso index + 1 < tokens.Count Then
                                sourceField = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index + 1))
                                fields.Add(nextName & vbNullChar & sourceField)
                            Else
                                fields.Add(nextName)
                            End If

                            If index + 2 >= tokens.Count OrElse (tokens(index + 2).Value <> "," AndAlso Not tokens(index + 2).Value.StartsWith("--")) Then
                                Exit While
                            End If
                            ' SELECT MAX(field) AS alias, 
                            '       ^          ^  ^    ^
                            index += 3
                            Continue While
                        Case "FROM"
                            fields.Add(nextName)
                            fromIndex = index
                            Return
                        Case Else
                            Dim sourceField As String
                            If keepSourceFields Then
                                sourceField = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index))
                                fields.Add(nextName & vbNullChar & sourceField)
                            Else
                                fields.Add(nextName)
                            End If
                            If index + 1 >= tokens.Count OrElse (tokens(index + 1).Value <> "," AndAlso Not tokens(index + 1).Value.StartsWith("--")) Then
                                Exit While
                            End If
                            ' SELECT TBL.MiField1, 
                            '        ^     ^    ^
                            index += 2
                            Continue While
                    End Select
            End Select
        End While
    End Sub

    Friend Shared Sub ParseWhereAndOrderBy(ByVal tokens As IList(Of CommandTextToken), ByVal fromIndex As Integer, ByRef where As String, ByRef orderBy As String)
        If fromIndex < 0 OrElse fromIndex + 4 >= tokens.Count Then
            Return
        End If

        Dim whereFound As Boolean = False
        Dim orderFound As Boolean = False
        Dim whereSb As StringBuilder = Nothing
        Dim orderSb As StringBuilder = Nothing

        ' Start check from index
        ' ... FROM ...
        '      ^
        ' ... FROM (...) ... WHERE
        '          ^       ^
        ' ... FROM (...ORDER BY...) ... WHERE
        '                            ^       ^
        For i As Integer = fromIndex To tokens.Count - 1
            Select Case tokens(i).Value.ToUpperInvariant()
                Case "WHERE"
                    whereFound = True
                    whereSb = New StringBuilder()
                    Continue For
                Case "ORDER"
                    ' Check next token
                    ' SELECT ... FROM ... ORDER BY ...
                    '                         ^     ^
                    i += 1
                    If i = tokens.Count OrElse tokens(i).Value.ToUpperInvariant() <> "BY" Then
                        Return
                    End If
                    whereFound = False
                    orderFound = True
                    orderSb = New StringBuilder()
                    Continue For
                Case "HAVING"
                    Return
                Case "GROUP"
                    Return
                Case Else
                    If whereFound Then
                        whereSb.Append(tokens(i).Value)
                        whereSb.Append(" "c)
                    ElseIf orderFound Then
                        orderSb.Append(tokens(i).Value)
                        orderSb.Append(" "c)
                    End If
            End Select
        Next
        If whereSb?.Length > 0 Then
            where = whereSb.Remove(whereSb.Length - 1, 1).ToString()
        End If
        If orderSb?.Length > 0 Then
            orderBy = orderSb.Remove(orderSb.Length - 1, 1).ToString()
        End If
    End Sub

#End Region

#Region "ExecuteSqlCodeWithParameters"

    Friend Shared Function ExtractSqlCodeParameters(ByVal commandText As String, ByRef procedure As String, ByVal mappings As IDictionary(Of String, Object)) As Boolean
        If mappings Is Nothing Then
            Throw New ArgumentNullException(NameOf(mappings))
        End If
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If

        ' Read tokens
        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
        If tokens.Count = 0 Then
            Return False
        End If

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "EXEC", "EXECUTE"
                Return ExtractSqlCodeExecParameters(tokens, procedure, mappings)
            Case "BEGIN"
                Return ExtractSqlCodeExecParameters(tokens, procedure, mappings)
            Case "CALL"
                Return ExtractSqlCodeExecParameters(tokens, procedure, mappings)
            Case "{"
                Return ExtractSqlCodeExecParameters(tokens, procedure, mappings)
            Case "INSERT", "UPDATE", "DELETE", "MERGE"
                Return ExtractSqlCodeTableParameters(tokens, procedure, mappings)
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function ExtractSqlCodeExecParameters(ByVal tokens As IList(Of CommandTextToken), ByRef procedure As String, ByVal mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "EXEC", "EXECUTE"
                procedure = CommandTextTokenizer.GetObject(tokens, 1)
                index = CommandTextTokenizer.GetNextTermIndex(tokens, 1)
            Case "BEGIN", "CALL", "{"
                index = 1
                If tokens(0).Value = "{" Then
                    If tokens(1).Value.ToUpperInvariant() = "CALL" Then
                        index = 2
                    Else
                        Return False
                    End If
                End If
                procedure = CommandTextTokenizer.GetObject(tokens, index, index)
                If index >= tokens.Count OrElse tokens(index).Value <> "(" Then
                    procedure = Nothing
                    Return False
                End If
                index += 1
            Case Else
                Return False
        End Select

        ' EXEC [dbo].[put]
        ' @p0,
        ' @p1
        If index >= tokens.Count Then
            ' This is the last token from a valid command text.
            Return True
        End If

        Dim paramNum As Integer
        paramNum = 0
        While index > 0
            paramNum += 1
            Dim firstChar As Char
            If index + 2 < tokens.Count AndAlso (tokens(index + 1).Value = "=" OrElse tokens(index + 1).Value = "=>") Then
                ' In MSSQL exec: it is of the form @param=value, 
                ' in MYSQL exec it is @param=>value
                firstChar = tokens(index + 2).Value.Chars(0)
                If firstChar = ":"c OrElse firstChar = "@"c Then
                    mappings(tokens(index + 2).Value) = GetParameterName(tokens(index).Value)
                End If
                index += 3
            Else
                ' Inline parameter
                firstChar = tokens(index).Value.Chars(0)
                If firstChar = """"c OrElse firstChar = ":"c OrElse firstChar = "@"c Then
                    ' EXEC [dbo].[put] @p0, @p1
                    '                  ^    ^
                    mappings(tokens(index).Value) = paramNum
                End If
                index += 1
            End If
            ' Skip the delimited comma
            If index + 1 >= tokens.Count OrElse tokens(index).Value <> "," Then
                ' No more tokens, or no more parameters
                Return True
            End If

            ' MSSQL EXEC sp_xxx par1, par2, ...;
            '                         ^
            index += 1
        End While

        Return True
    End Function

    Private Shared Function ExtractSqlCodeTableParameters(ByVal tokens As IList(Of CommandTextToken), ByRef table As String, ByVal mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer = 1
        Dim statement As String = tokens(0).Value.ToUpperInvariant()
        Select Case statement
            Case "INSERT", "MERGE"
                ' From here:
                ' INSERT INTO CUSTOMERS (FIRST_NAME,LAST_NAME)
                '                       ^
                ' to here
                ' INSERT INTO CUSTOMERS (FIRST_NAME,LAST_NAME)
                '                            VALUES 
                '                            (@FirstName,@LastName)
                ' MERGE INTO equipments
                ' USING     (VALUES (1, 'Apple', 'MacBook Pro')) as src(equipment_id, name, description)
                '                ^
                If tokens(index).Value.ToUpperInvariant() = "INTO" Then
                    index += 1
                End If
                ' Jump to delimited table name
            Case "UPDATE"
                ' From here:
                ' UPDATE CUSTOMERS SET 
                '      ^
                ' to here
                ' UPDATE CUSTOMER SET 
                '        FIRST_NAME = @FirstName, LAST_NAME = @LastName
                ' Jump to delimited table name
            Case "DELETE"
                ' From here:
                ' DELETE FROM CUSTOMER
                '             ^
                ' to here
                ' DELETE FROM CUSTOMER
                '               WHERE ID=@id AND NAME=@name
                If tokens(index).Value.ToUpperInvariant() = "FROM" Then
                    index += 1
                End If
                ' Jump to delimited table name
            Case Else
                Return False
        End Select

        table = CommandTextTokenizer.GetObject(tokens, index)
        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)

        If statement = "UPDATE" OrElse statement = "DELETE" Then
            While index < tokens.Count
                Dim firstChar As Char = tokens(index).Value.Chars(0)
                If firstChar = ":"c OrElse firstChar = "@"c Then
                    ' Check if it is named o positional parameter: positional must
                    ' be preceded by ':=' and not ':='
                    If tokens(index - 1).Value = "=" AndAlso tokens(index - 2).Value <> ")" Then
                        mappings(tokens(index).Value) = NameParser.RemoveNameBrackets(CommandTextTokenizer.GetColumn(tokens, index - 2))
                    Else
                        mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                    End If
                End If
                index += 1
            End While
        Else
            While index < tokens.Count
                Dim firstChar As Char = tokens(index).Value.Chars(0)
                If firstChar = ":"c OrElse firstChar = "@"c Then
                    mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                End If
                index += 1
            End While
        End If

        Return True
    End Function

    <Obsolete>
    Private Shared Function ExtractSqlCodeUpdateParameters(ByVal tokens As IList(Of CommandTextToken), ByRef table As String, ByVal mappings As IDictionary(Of String, Object)) As Boolean
        ' UPDATE ([dbo].)[TABLE]
        ' SET [FIELD1] = @field1,
        '     [FIELD2]=:field2,
        '     [FIELD3] = MD5(@field3),
        '     [FIELD4]=?,
        '     [FIELD5]
        ' WHERE [FIELD6]=:field6 AND [FIELD7]=:field7
        ' [RETURNING ...]

        Dim index As Integer = 1
        table = CommandTextTokenizer.GetObject(tokens, index)
        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)
        ExtractSqlCodePairParameters(tokens, index, mappings)

        Return True
    End Function

    <Obsolete>
    Private Shared Function ExtractSqlCodeDeleteParameters(ByVal tokens As IList(Of CommandTextToken), ByRef table As String, ByVal mappings As IDictionary(Of String, Object)) As Boolean
        ' DELETE ([FROM] ([dbo].)[TABLE]
        ' WHERE [FIELD6]=:field6 AND [FIELD7]=:field7
        ' [RETURNING ...]

        Dim index As Integer = 1
        If tokens(index).Value.ToUpperInvariant() = "FROM" Then
            index += 1
        End If
        table = CommandTextTokenizer.GetObject(tokens, index)
        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)
        ExtractSqlCodePairParameters(tokens, index, mappings)

        Return True
    End Function

    Private Shared Sub ExtractSqlCodePairParameters(ByVal tokens As IList(Of CommandTextToken), ByRef index As Integer, ByVal mappings As IDictionary(Of String, Object))
        Dim firstChar As Char
        While index < tokens.Count
            firstChar = tokens(index).Value.Chars(0)
            If firstChar = ":"c OrElse firstChar = "@"c Then
                ' Check if it is named o positional parameter: positional must
                ' be preceded by ':=' and not ':='
                If tokens(index - 1).Value = "=" AndAlso tokens(index - 2).Value <> ")" Then
                    mappings(tokens(index).Value) = NameParser.RemoveNameBrackets(
                        CommandTextTokenizer.GetColumn(tokens, index - 2))
                Else
                    mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                End If
            End If
            index += 1
        End While
    End Sub

    ' Detect TSQL-Postgres-MySql
    Friend Shared Function IsSqlCode(ByVal commandText As String) As Boolean
        Dim firstWord As String = Nothing
        Return IsSqlCode(commandText, firstWord)
    End Function

    <SuppressMessage("Microsoft.Usage", "CA1806")>
    Friend Shared Function IsSqlCode(ByVal commandText As String, ByRef firstWord As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If

        firstWord = CoreParser.GetFirstWord(commandText, 0)
        If String.IsNullOrEmpty(firstWord) Then
            ' commandText.Trim() = String.Empty
            Return False
        End If

        firstWord = firstWord.ToUpperInvariant()

        Dim slimCommandText As String
        Select Case firstWord
            Case "EXEC", "EXECUTE", "CALL"
                ' Microsoft T-SQL
                ' MySql procedure call 
                Return True
            Case "GRANT", "REVOKE", "DENY"
                ' Database security
                ' * grant
                ' * revoke
                ' * deny, etc
                Return True
            Case "SET", "DECLARE", "BEGIN"
                ' Microsoft T-SQL: Block of SQL code
                ' MySql variables: SET @var1 := (subquery)
                ' PostgreSql variables: SELECT @var1:=val
                Return True
            Case "SHOW"
                ' MySql. Display database structure
                Return True
            Case "CREATE", "ALTER", "DROP", "WITH", "INSERT", "UPDATE", "DELETE", "MERGE", "SELECT"
                slimCommandText = commandText
                If commandText.IndexOfAny(New Char() {ChrW(13), ChrW(10), ChrW(9)}) > 0 Then
                    Dim sb As New StringBuilder(slimCommandText)
                    slimCommandText = sb.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Replace(ChrW(9), " "c).ToString()
                End If

                Select Case firstWord
                    Case "CREATE", "ALTER", "DROP"
                        ' Database security: create user
                        ' PostgreSQL: CREATE ROLE foo WITH LOGIN NOCREATEDB NOCREATEROLE;
                        ' MySql: CREATE USER 'foo'@'localhost'  IDENTIFIED BY 'foo';
                        Return slimCommandText.IndexOf(" LOGIN ", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                            slimCommandText.IndexOf(" USER ", StringComparison.OrdinalIgnoreCase) > 0
                    Case "WITH" 'postgres variables: WITH var1 = (subquery)
                        slimCommandText = slimCommandText.ToUpperInvariant()
                        Return slimCommandText.IndexOf(" SELECT ", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" INSERT ", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" UPDATE ", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" DELETE ", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" MERGE ", StringComparison.Ordinal) > 0
                    Case "INSERT"
                        slimCommandText = slimCommandText.ToUpperInvariant()
                        Return slimCommandText.IndexOf(" VALUES ", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" VALUES(", StringComparison.Ordinal) > 0 OrElse
                            slimCommandText.IndexOf(" FROM ", StringComparison.Ordinal) > 0
                    Case "UPDATE"
                        Return slimCommandText.IndexOf(" SET ", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
                                                    slimCommandText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0
                    Case "DELETE"
                        ' DELETE FROM ... | WHERE ...
                        Return slimCommandText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0
                    Case "MERGE"
                        Return slimCommandText.IndexOf(" USING ", StringComparison.OrdinalIgnoreCase) > 0
                    Case "SELECT"
                        Dim fromIndex As Integer = slimCommandText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                        If fromIndex < 0 Then
                            Return False
                        End If
                        Dim fromObjectName As String = CoreParser.GetFirstWord(slimCommandText, fromIndex + 6)
                        If String.IsNullOrEmpty(fromObjectName) Then
                            Return False
                        End If
                        ' GetFirstWord stops at '/'.
                        If fromObjectName.IndexOfAny(New Char() {"/"c, "\"c}) > 0 Then
                            Return False
                        End If
                        Return True
                    Case Else
                        Return False
                End Select
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Generate SQL Query given parameterRegex and Values"

    Friend Shared Sub ExtractParameterNames(ByVal commandFormat As String, ByVal parameterRegex As Regex, ByVal parameterNames As IList(Of String))
        CoreParser.ExtractParameters(commandFormat, parameterRegex, parameterNames, Nothing, 2)
    End Sub

    Friend Shared Sub ExtractPrefixedParameterNames(ByVal commandFormat As String, ByVal parameterRegex As Regex, ByVal parameterNames As IList(Of String))
        CoreParser.ExtractParameters(commandFormat, parameterRegex, parameterNames, Nothing, 1)
    End Sub

    Friend Shared Sub ExtractActualParameterValues(ByVal commandFormat As String, ByVal parameterRegex As Regex, ByVal commandText As String, ByVal values As IDictionary(Of String, String))
        CoreParser.ExtractActualParameterValues(commandFormat, commandText, values, AddressOf CoreParser.GetValue, parameterRegex)
    End Sub

#End Region

#Region "DB CODE"

    Friend Shared Function ExpandDbCodeQuery(ByVal commandText As String, ByVal values As IDictionary(Of String, Object),
                                              ByVal valueConverter As Func(Of Object, String),
                                              ByVal parameterRegex As Regex) As String
        ' No action over empty values
        If String.IsNullOrEmpty(commandText) Then
            Return commandText
        End If

        ' If there aren't parameter names, just return.
        ' INSERT INTO ...;@p1name, @p2name = @p1value, @p2value;
        ' RESULT: INSERT INTO ... @p1name, @p2name;
        ' UPDATE ... SET sp1=@p1name, sp2=@p2name WHERE wp1=@w1name AND wp2=@w2name;@p1name, @p2name = @p1val, @p2val;
        ' RESULT: UPDATE ... SET sp1=val, sp2=val WHERE wp1=val AND wp2=val;

        If parameterRegex Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameterRegex))
        End If
        If values Is Nothing Then
            Throw New ArgumentNullException(NameOf(values))
        End If

        Dim matches As MatchCollection = parameterRegex.Matches(commandText)

        ' SELECT '1' FROM DUAL
        ' SELECT * FROM APP.PRODUCT WHERE PRODUCT_ID=$(Identifier)$

        If matches.Count = 0 Then
            Return commandText
        End If

        If valueConverter Is Nothing Then
            valueConverter = AddressOf CoreParser.GetSqlValue
        End If

        ' There are parameters. Extract the parameter names without delimitter
        ' characters
        Dim declares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim parameters As New List(Of String)()
        ' Handle recurrent matches as SELECT @p p, @p p 
        Dim unique As New HashSet(Of String)(StringComparer.Ordinal)

        For Each match As Match In matches
            Dim variableName As String = match.Groups(1).Value
            If declares.Contains(variableName) OrElse unique.Contains(variableName) Then
                Continue For
            End If
            If match.Groups(1).Index > 7 AndAlso CoreParser.EndsWithDeclare(commandText, match.Groups(1).Index - 1) Then
                '                                     DECLARE       :
                '                       123456789012345678901234567890
                ' /* ora */ DECLARE :count NUMBER;
                ' /* pgr */ DO $$DECLARE @p1 int;
                ' Detects DECLARE 'ident'
                '                         ^ ^
                declares.Add(variableName)
            Else
                parameters.Add(variableName)
                unique.Add(variableName)
            End If
        Next
        If parameters.Count = 0 Then
            Return commandText
        End If

        ' If the command is GRANT, DENY, REVOKE or a security CREATE...
        ' The values must be not converted to SQL values
        Dim tokens() As String = commandText.Split(New Char() {" "c, ChrW(13), ChrW(10), ChrW(9)}, 3, StringSplitOptions.RemoveEmptyEntries)
        Dim raw As Boolean = False
        If tokens.Length > 2 Then
            Select Case tokens(0).ToUpperInvariant()
                Case "GRANT", "REVOKE", "DENY"
                    ' grant | revoke
                    '       ^
                    raw = True
                Case "CREATE", "ALTER", "DROP"
                    ' CREATE ROLE
                    ' CREATE USER
                    Select Case tokens(1).ToUpperInvariant()
                        Case "ROLE", "USER"
                            ' role | user
                            '      ^
                            raw = True
                    End Select
            End Select
        End If

        Dim result As New StringBuilder(commandText)
        Dim value As Object = Nothing

        ' To prevent from named = @named parameters replace
        ' We exchanges named='xxx', by named=@=
        '                                    ^^
        parameters.Sort()

        For i As Integer = parameters.Count - 1 To 0 Step -1
            Dim parameter As String = parameters(i)
            Dim name As String = parameter.Replace("@", "").Replace(":", "")
            Dim find As String = parameter & "="
            Dim repl As String = parameter.Substring(0, parameter.Length - 1) & "@="

            ' Exchange named parameters (@par = @par, => @par@ = @par)
            '                                    ^            ^ ^ ^
            result = result.Replace(find, repl)

            If Not values.TryGetValue(name, value) OrElse value Is Nothing Then
                result = result.Replace(parameter, "NULL")
            ElseIf raw Then
                result = result.Replace(parameter, value.ToString())
            Else
                result = result.Replace(parameter, valueConverter.Invoke(value))
            End If

            result = result.Replace(repl, find)

        Next
        Return SqlParser.ReplaceSqlIsNull(result.ToString())
    End Function

    Friend Shared Function ReplaceSqlIsNull(ByVal command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If
        ' SELECT COALESCE(:fieldName, 'NULL') as fieldName FROM DUAL
        If command.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) Then
            Return command
        End If
        Dim idx As Integer = command.Length
        Dim look As String() = {"WHERE", "where", "Where", "FROM", "from", "From"}
        For Each sql As String In look
            Dim i As Integer = command.IndexOf(sql, StringComparison.Ordinal)

            ' Check that it is a WHERE keyword and not the field.name of a text value
            While i >= 0
                'oracle can specify 'NULL' as a value while update proc@_ = 'NULL'
                If (i - command.Substring(0, i).Replace("'", "").Length) Mod 2 <> 1 AndAlso i < idx Then
                    idx = i
                End If
                i = command.IndexOf(sql, i + 1, StringComparison.OrdinalIgnoreCase) 'i+1 MUST be i+1
            End While
        Next

        'here, the WHERE clause
        If idx = command.Length Then
            command = ReplaceEqualsNullWithIsNull(command)
        Else
            command = command.Substring(0, idx) & ReplaceEqualsNullWithIsNull(command.Substring(idx))
        End If

        ' For SQL & PostgreSQL Select commands:
        ' Postgre correct the type for empty or null selet values. Example: 
        '     SELECT to_type(null::varchar, 'YYYY')
        '     SELECT to_type(''::varchar, 'YYYY')
        ' For this reason, the 'IS NULL' must not be replaced to '= NULL' build
        ' strings. 
        If command.IndexOf("::", StringComparison.Ordinal) > 0 Then
            command = command.Replace("IS NULL::bigint", "IS NULL") _
                .Replace("IS NULL::integer", "IS NULL") _
                .Replace("IS NULL::int", "IS NULL") _
                .Replace("IS NULL::smallint", "IS NULL")
        End If
        Return command
    End Function

    Friend Shared Function ReplaceEqualsNullWithIsNull(ByVal command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        Dim index As Integer = command.IndexOf("= NULL", StringComparison.Ordinal)
        Dim init As Integer = 0
        If index < 0 Then
            Return command
        End If

        Dim stb As New StringBuilder()
        Do While index >= 0
            stb.Append(command.Substring(init, index - init))

            If (index - command.Substring(0, index).Replace("'", "").Length) Mod 2 = 1 Then
                'In this case, = NULL is a text value in the text.-
                stb.Append("= NULL")
            Else
                'Find for SET keyword
                Dim k As Integer = command.LastIndexOf("SET", index, StringComparison.OrdinalIgnoreCase)
                Dim isUpdate As Boolean = k >= 0

                ' Detected a SET token. If the sentence is correct, it must not be 
                ' part of other SQL layer (SELECT, etc)
                If isUpdate Then
                    For Each s As String In New String() {"WHERE", "FROM", "SELECT"}
                        If command.LastIndexOf(s, index, StringComparison.OrdinalIgnoreCase) > k Then
                            isUpdate = False
                            Exit For
                        End If
                    Next
                End If

                If isUpdate Then
                    stb.Append("= NULL")
                Else
                    stb.Append("IS NULL")
                End If
            End If

            init = index + "= NULL".Length
            index = command.IndexOf("= NULL", init, StringComparison.Ordinal)

        Loop
        If init < command.Length Then
            stb.Append(command.Substring(init))
        End If
        Return stb.ToString()
    End Function

#End Region

End Class
End Namespace
