' Splits SQL command text into CommandTextToken values, and offers shared helpers that read dotted
' names and matching parentheses from such a list. GetTokens parses only when the text differs
' from the last text parsed. Parse then walks from one stop character to the next, with Start
' marking where the pending text begins and Last marking the current stop character. AddToken and
' AddFinishedToken move that pending text into Tokens, and string literals, quoted or bracketed
' names and line comments are kept whole. The shared helpers work only on a token list and return
' positions within it.
Imports System.Collections.Generic

Namespace SqlHelper.Core
Friend Class CommandTextTokenizer
    ' The characters that can end a token.
    ' Common special characters that are typed by an SQL programmer.
    Friend Shared ReadOnly StopCharacters As String = vbCr + vbLf + vbTab + " '""`,.[](){}<>+-*/\=;!?|"
    Private Shared ReadOnly SearchChars As Char() = StopCharacters.ToCharArray()
    ' The White Space characters that can separate tokens.
    Private Shared ReadOnly WhiteSpaceChars As Char() = New Char() {ChrW(13), ChrW(10), ChrW(9), " "c}
    ' The End of Line characters that can end a line comment.
    Private Shared ReadOnly LineEndChars As Char() = New Char() {ChrW(13), ChrW(10)}
    ' The tokens being tokenized.
    Private ReadOnly Tokens As New System.Collections.Generic.List(Of CommandTextToken)()

    ''' <summary>
    ''' Text of the last parse; GetTokens compares against it to decide whether to parse again.
    ''' </summary>
    Private CommandText As String
    ''' <summary>
    ''' Holds the first delimiter seen: double quote, backtick, or ']' for brackets. It is set only
    ''' while it still holds the default Char, and GetTokens never resets it, so it keeps the first
    ''' delimiter from any text this instance has parsed.
    ''' </summary>
    Private _DelimiterChar As Char
    ''' <summary>
    ''' Start is the index where the pending token text begins; Last is the index of the stop
    ''' character being handled.
    ''' </summary>
    Private Start As Integer
    Private Last As Integer

    ''' <summary>
    ''' Falls back to a double quote when no quoted or bracketed name has been seen, since
    ''' _DelimiterChar then still holds the default Char value.
    ''' </summary>
    Friend ReadOnly Property DelimitedChar() As Char
        Get
            If _DelimiterChar = Nothing Then
                DelimitedChar = """"c
            Else
                DelimitedChar = _DelimiterChar
            End If
        End Get
    End Property

    ''' <summary>
    ''' The comparison is ordinal, so text that differs only by case is parsed again. The list
    ''' returned is Tokens itself, so a later call with different text clears and refills the list
    ''' an earlier caller holds. With Nothing on the first call the texts already match, so nothing
    ''' is parsed and the empty list is returned.
    ''' </summary>
    Friend Function GetTokens(ByVal commandText As String) As IList(Of CommandTextToken)
        If Not String.Equals(Me.CommandText, commandText, System.StringComparison.Ordinal) Then
            Me.Tokens.Clear()
            Me.Start = 0
            Me.CommandText = commandText
            Me.Parse()
        End If
        Return Me.Tokens
    End Function

    ''' <summary>
    ''' Adds the pending text up to and including the character at Last, then moves Start past it.
    ''' This emits a stop character alone, or closes a string or name that began at Start. When
    ''' Start is already past Last nothing is added, which is how a merged operator avoids a second
    ''' token.
    ''' </summary>
    Private Sub AddFinishedToken()
        If (Start <= Last) Then
            Tokens.Add(New CommandTextToken(CommandText.Substring(Start, Last - Start + 1)))
        End If
        Start = Last + 1
    End Sub

    ' Adds a new token to the list of Tokens.
    Private Sub AddToken()
        ' Takes the pending text before the stop character, excluding it, and leaves Start on that
        ' character so a following AddFinishedToken can emit it alone; empty pending text adds
        ' nothing.
        If (Start < Last) Then
            Tokens.Add(New CommandTextToken(CommandText.Substring(Start, Last - Start)))
        End If
        Start = Last
    End Sub

    Private Sub Parse()
        If Not String.IsNullOrEmpty(Me.CommandText) Then
            Dim c As String = Me.CommandText
            Dim lastIndex As Integer = c.Length - 1
            ' Move to first non-white space character.
            Do While (c.IndexOfAny(WhiteSpaceChars, Start) = Start)
                Start += 1
            Loop
            ' For text of only white space Start ends at the text length, so the search below
            ' returns -1 and nothing is added. inString and inDelimiter record that Last was sent
            ' to a closing quote rather than to the next stop character.
            Dim inString As Boolean = False
            Dim inDelimiter As Boolean = False
            ' This will be the next occurence of a character that can end a token.
            Last = c.IndexOfAny(SearchChars, Start)
            ' Parse the commandText into tokens.
            Do While Last >= 0
                ' What is the stopping character?
                Select Case c(Last)
                    ' White space ends the pending token and flags the latest token as white
                    ' spaced, even one emitted earlier such as a comma; the space itself never
                    ' becomes a token.
                    Case ControlChars.Tab, ControlChars.Lf, " "c
                        AddToken()
                        ' Current Token is White Spaced.
                        Tokens(Tokens.Count - 1).WhiteSpaced = True
                        Start = Last + 1
                        Last = c.IndexOfAny(SearchChars, Last + 1)
                    Case ControlChars.Cr
                        AddToken()
                        ' Current Token is White Spaced.
                        Tokens(Tokens.Count - 1).WhiteSpaced = True
                        ' A CR followed by LF moves Start past both; the search still stops on
                        ' that LF, whose case then adds nothing and only sets the flag again.
                        If (Last < lastIndex AndAlso c(Last + 1) = ControlChars.Lf) Then
                            Start = Last + 2
                        Else
                            Start = Last + 1
                        End If
                        Last = c.IndexOfAny(SearchChars, Last + 1)
                    Case "'"c
                        If inString Then
                            ' Look for repeated character (escaped character).
                            If (Last < lastIndex AndAlso c(Last + 1) = "'"c) Then
                                ' A doubled quote is an escaped quote inside the literal, so the
                                ' search jumps past the pair; 'it''s' stays one token.
                                Last = c.IndexOf("'"c, Last + 2)
                            Else
                                ' The closing quote ends the literal, and AddFinishedToken emits
                                ' everything from the opening quote, or its N prefix, through this
                                ' quote.
                                inString = False
                                AddFinishedToken()
                                Last = c.IndexOfAny(SearchChars, Last + 1)
                            End If
                        Else
                            ' When the pending text is the single letter N or n, it is not split
                            ' off, so a prefix such as N'abc' stays at the front of the string
                            ' token.
                            If Start <> Last - 1 OrElse (c(Start) <> "N"c AndAlso c(Start) <> "n"c) Then
                                AddToken()
                            End If
                            inString = True
                            ' If no closing quote follows, Last becomes -1, the loop ends and the
                            ' final AddFinishedToken makes the rest of the text one token; an
                            ' unclosed name behaves the same way.
                            Last = c.IndexOf("'"c, Last + 1)
                        End If
                    Case "["c
                        AddToken()
                        inDelimiter = True
                        ' Inside brackets only ']' is sought, so spaces, dots and quotes within
                        ' [my table] do not split the name.
                        Last = c.IndexOf("]"c, Last + 1)
                        If (_DelimiterChar = Nothing) Then
                            _DelimiterChar = "]"c
                        End If
                    Case """"c, "]"c, "`"c
                        ' What is the delimit character?
                        If inDelimiter Then
                            ' Two closing characters in a row, such as ]], are an escaped
                            ' character inside the name and are skipped together.
                            If Last < lastIndex AndAlso c(Last + 1) = c(Last) Then
                                Last = c.IndexOf(c(Last), Last + 2)
                            Else
                                inDelimiter = False
                                AddFinishedToken()
                                Last = c.IndexOfAny(SearchChars, Last + 1)
                            End If
                        Else
                            ' A ']' with no open name is emitted as a token of its own.
                            If (c(Last) = "]"c) Then
                                AddToken()
                                AddFinishedToken()
                                Last = c.IndexOfAny(SearchChars, Last + 1)
                            Else
                                AddToken()
                                inDelimiter = True
                                Last = c.IndexOf(c(Last), Last + 1)
                                ' Start is at the opening delimiter, so " and ` names each store
                                ' the character actually used.
                                If (_DelimiterChar = Nothing) Then
                                    _DelimiterChar = c(Start)
                                End If
                            End If
                        End If
                    Case "-"c
                        AddToken()
                        ' Is the current token a comment?
                        If (Last < lastIndex AndAlso c(Last + 1) = "-"c) Then
                            ' A line comment runs to the next CR or LF, and the comment, dashes
                            ' included, is kept as one token. With no line end left the loop
                            ' stops, and the final AddFinishedToken takes the comment to the end
                            ' of the text.
                            Last = c.IndexOfAny(LineEndChars, Last + 1)
                            If (Last < 0) Then
                                Exit Do
                            Else
                                AddToken()
                                ' A CR LF pair after the comment is skipped as one line end.
                                If (Last < lastIndex AndAlso c(Last + 1) = ControlChars.Lf) Then
                                    Last += 1
                                End If
                                Start = Last + 1
                                Last = c.IndexOfAny(SearchChars, Last + 1)
                            End If
                        Else
                            ' A single '-' becomes its own token.
                            AddFinishedToken()
                            Last = c.IndexOfAny(SearchChars, Last + 1)
                        End If
                    Case ">"c
                        AddToken()
                        ' White space adds no token, so the last token is the previous operator
                        ' when only white space lies between them. A '<' or '=' followed by '>'
                        ' becomes '<>' or '=>', and Start moves past '>' so AddFinishedToken adds
                        ' nothing more.
                        If (Tokens.Count > 0 AndAlso (Tokens(Tokens.Count - 1).Value = "<" OrElse Tokens(Tokens.Count - 1).Value = "=")) Then
                            Tokens(Tokens.Count - 1).Value &= c(Last)
                            Start = Last + 1
                        End If
                        AddFinishedToken()
                        Last = c.IndexOfAny(SearchChars, Last + 1)
                    Case "="c
                        AddToken()
                        ' In the same way '<=', '>=' and '!=' are built onto the previous token,
                        ' so a>=b gives a, >= and b, and '< =' also gives '<='.
                        If (Tokens.Count > 0 AndAlso (Tokens(Tokens.Count - 1).Value = "<" OrElse Tokens(Tokens.Count - 1).Value = ">" OrElse Tokens(Tokens.Count - 1).Value = "!")) Then
                            Tokens(Tokens.Count - 1).Value &= c(Last)
                            Start = Last + 1
                        End If
                        AddFinishedToken()
                        Last = c.IndexOfAny(SearchChars, Last + 1)
                    Case "."c
                        ' A dot after pending digits stays inside the token, so 1.5 remains one
                        ' number, while dbo.t gives dbo, . and t. In 1.2.3 the second dot finds
                        ' the pending 1.2 is not all digits and splits there.
                        If (Not CurrentTokenIsNumber()) Then
                            AddToken()
                            AddFinishedToken()
                            Last = c.IndexOfAny(SearchChars, Last + 1)
                        Else
                            Last = c.IndexOfAny(SearchChars, Last + 1)
                        End If
                    Case Else
                        ' Every other stop character, such as a comma, parenthesis or semicolon,
                        ' becomes a token of its own.
                        AddToken()
                        AddFinishedToken()
                        Last = c.IndexOfAny(SearchChars, Last + 1)
                End Select
            Loop
            ' Text after the last stop character, or an unclosed string, name or comment, becomes
            ' the final token.
            Last = lastIndex
            AddFinishedToken()
        End If
    End Sub

    ''' <summary>
    ''' True only when there is pending text and each of its characters is a digit; Char.IsDigit
    ''' also accepts other Unicode decimal digits.
    ''' </summary>
    Private Function CurrentTokenIsNumber() As Boolean
        If (Start < Last) Then
            For i As Integer = Start To Last - 1
                If Not Char.IsDigit(CommandText(i)) Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ' parses a string for the terms of a column name.
    ' handles prefixes and periods (within the column or object names)
    Friend Shared Function GetColumn(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
        Dim temp As Integer = 0
        Return CommandTextTokenizer.GetColumn(tokens, index, temp)
    End Function

    ''' <summary>
    ''' Skips '.' and name pairs while a name still follows the dot, and sets newIndex to the token
    ''' after what was read. Without dots the first token is returned; with dots the last part is
    ''' returned, so t . col gives col. Before '(' with no dots the name is returned and newIndex
    ''' stays on '('. With dots, as in a . f ( x ), the part before the last dot, a, is returned and
    ''' newIndex moves past the matching ')'. Past the list it returns Nothing and leaves newIndex
    ''' unchanged.
    ''' </summary>
    Friend Shared Function GetColumn(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer) As String
        If (index >= tokens.Count) Then
            Return Nothing
        Else

            newIndex = index + 1
            Do While (newIndex < (tokens.Count - 1) AndAlso tokens(newIndex).Value = ".")
                newIndex = newIndex + 2
            Loop

            If newIndex < tokens.Count AndAlso tokens(newIndex).Value = "(" Then
                If newIndex = index + 1 Then
                    Return tokens(index).Value
                Else

                    Dim name As String = tokens(newIndex - 3).Value
                    Dim c As Integer = 1
                    newIndex = newIndex + 1
                    ' c counts open parentheses; the loop stops after the ')' that brings it to
                    ' zero, or at the end of the list.
                    Do While (newIndex < tokens.Count AndAlso c > 0)
                        Select Case tokens(newIndex).Value
                            Case "("
                                c += 1
                            Case ")"
                                c -= 1
                        End Select
                        newIndex = newIndex + 1
                    Loop
                    Return name
                End If
            Else
                If newIndex = index + 1 Then
                    Return tokens(index).Value
                Else
                    Return tokens(newIndex - 1).Value
                End If
            End If
        End If
    End Function

    ' parses a string for the terms of an object name.
    ' handles prefixes and periods (within the database, owner or object names)
    Friend Shared Function GetObject(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
        ' Both public overloads accept either '.' or '\' between name parts.
        Dim temp As Integer = 0
        Return CommandTextTokenizer.GetObject(tokens, index, temp, "\")
    End Function

    Friend Shared Function GetObject(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer) As String
        Return CommandTextTokenizer.GetObject(tokens, index, newIndex, "\")
    End Function

    ' parses a string for the terms of an object name.
    ' handles prefixes and periods (within the database, owner or object names)
    ' supports an alternate separator in addition to '.', such as '\'
    Private Shared Function GetObject(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer, ByVal secondSeparator As String) As String
        ' Returns the whole multi-part name by appending each token from index to just before
        ' newIndex, separators included, so db . dbo . [t] gives db.dbo.[t] without spaces;
        ' newIndex is -1 when index is past the list.
        newIndex = CommandTextTokenizer.GetNextTermIndex(tokens, index, secondSeparator)
        If (newIndex = -1) Then
            Return Nothing
        ElseIf (newIndex = index + 1) Then
            Return tokens(index).Value
        Else
            Dim result As New System.Text.StringBuilder()
            For i As Integer = index To newIndex - 1
                result.Append(tokens(i).Value)
            Next
            Return result.ToString()
        End If
    End Function

    Friend Shared Function GetNextTermIndex(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As Integer
        ' Passing '.' as the second separator makes '.' the only separator here.
        Return CommandTextTokenizer.GetNextTermIndex(tokens, index, ".")
    End Function

    ''' <summary>
    ''' Each separator is skipped together with the name after it, but only while a token follows,
    ''' so a trailing '.' is not consumed. A single name gives index + 1, and -1 means index was
    ''' past the list.
    ''' </summary>
    Private Shared Function GetNextTermIndex(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer, ByVal secondSeparator As String) As Integer
        If index >= tokens.Count Then
            Return -1
        End If

        index += 1
        Do While (index < (tokens.Count - 1) AndAlso (tokens(index).Value = "." OrElse tokens(index).Value = secondSeparator))
            index += 2
        Loop
        Return index
    End Function

    ' returns the index of the closing bracket
    Friend Shared Function GetClosingBracketIndex(ByVal tokens As IList(Of CommandTextToken), ByVal index As Integer) As Integer
        ' A token other than '(' is returned unchanged; otherwise nesting is counted and the index
        ' of the matching ')' is returned. The loop never examines the final token, so with no
        ' earlier match the result is the last index.
        If tokens(index).Value <> "(" Then
            Return index
        End If
        Dim bracketCount As Integer = 1
        index += 1
        Do While (index < (tokens.Count - 1))
            Select Case tokens(index).Value
                Case ")"
                    bracketCount -= 1
                    If bracketCount = 0 Then
                        Exit Do
                    End If
                Case "("
                    bracketCount += 1
            End Select
            index += 1
        Loop
        Return index
    End Function

End Class
End Namespace
