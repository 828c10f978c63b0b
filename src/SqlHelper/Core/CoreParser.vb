' Finds, fills in and reads back named placeholders in SQL-like command text, raw name=value lists
' and URL lines, and renders .NET values as SQL, JSON, macro, raw or URL-escaped text. Three
' shared compiled regexes recognise {name = default}, @name and :name tokens, and the group
' numbers they produce (whole token, name, optional default) are what every extractor and expander
' reads. The Extract methods collect names and defaults from a format.
' ExtractActualParameterValues works the other way: it finds a format's literal fragments in an
' already expanded command and takes the text between them as the token values. The Expand methods
' substitute values through a caller-supplied converter such as GetSqlValue or GetJsonValue, and
' the class holds no state besides the regexes.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlHelper.Core

    ''' <summary>
    ''' CoreParser。
    ''' </summary>
    Friend NotInheritable Class CoreParser

        ' pattern.
#Region "pattern."

        ''' <summary>{parameterName = 123}</summary>
        Friend Const CurlyParameterPattern As String =
        "(?<d>{(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*)(?: *= *(?<value>[^}\r\n]*))?})"

        ''' <summary>
        ''' The patterns have no other capturing groups, so named groups are numbered in order of
        ''' appearance: here d is 1 and name is 2, and in the curly pattern d, name and value are 1,
        ''' 2 and 3. That is why callers read Groups(1), Groups(2) and Groups(3) and test
        ''' Groups.Count. In the curly pattern only spaces may surround '=', and the value runs to
        ''' the '}', trailing blanks included, so {id = 1 } gives the value 1 followed by a blank.
        ''' </summary>
        Friend Const AtParameterPattern As String =
        "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>@(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?=[^=\w]|$)"
        ' blank、(、(,)、(>)、(+)、(-)、(/)、(*)、(<)、(=)、(CR)、(LF)、(TAB)、(行頭)
        ' @1はparameter-name
        ' after @1 ( = は=で始る場合、判定を抑止するため)
        ' after @1 ( [^=\w] )、@1はparameter-nameなので英数字、(_)が続く場合は不一致。名前が部分一致している場合、短い名前は一致が失敗する場合があることに注意。

        Friend Const ColonParameterPattern As String =
        "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>:(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?=[^=\w]|$)"
        ' blank、(、(,)、(>)、(+)、(-)、(/)、(*)、(<)、(=)、(CR)、(LF)、(TAB)、(行頭)
        ' :1はparameter-name
        ' after :1 ( = は=で始る場合、判定を抑止するため)
        ' after :1 ( [^=\w] )、:1はparameter-nameなので英数字、(_)が続く場合は不一致。名前が部分一致している場合、短い名前は一致が失敗する場合があることに注意。

#End Region

        ' regex.
#Region "regex."

        ' instance is multithread-safe
        ' global cache.

        Friend Shared ReadOnly CurlyParameterRegex As Regex =
        New Regex(CurlyParameterPattern, RegexOptions.Compiled)

        Friend Shared ReadOnly AtParameterRegex As Regex =
        New Regex(AtParameterPattern, RegexOptions.Compiled)

        ''' <summary>
        ''' ExtractParameters is the one method here that consults this regex, as a fallback when no
        ''' regex is passed and the @ pattern finds nothing.
        ''' </summary>
        Friend Shared ReadOnly ColonParameterRegex As Regex =
        New Regex(ColonParameterPattern, RegexOptions.Compiled)

#End Region

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; every member is Shared.
        ''' </summary>
        Private Sub New()

        End Sub

        ' parameter
#Region "parameter"

        '# CurlyParameterRegex
        Friend Shared Sub ExtractCurlyParameterNames(ByVal commandFormat As String,
                                                     ByVal parameterNames As IList(Of String),
                                                     ByVal defaultValues As IDictionary(Of String, String))


            ' Index 2 makes the collected entries bare names, such as id from {id = 1}. Because
            ' the curly regex has a value group, defaults are recorded as well.
            ExtractParameters(commandFormat, CoreParser.CurlyParameterRegex,
                              parameterNames, defaultValues, 2)

        End Sub

        '# AtParameterRegex
        Friend Shared Sub ExtractAtParameterNames(ByVal commandFormat As String,
                                                  ByVal parameterNames As IList(Of String),
                                                  ByVal defaultValues As IDictionary(Of String, String))

            ' A match from the @ pattern has only groups 0 to 2, so ExtractParameters records
            ' names but never defaults here, even when defaultValues is given.
            ExtractParameters(commandFormat, CoreParser.AtParameterRegex,
                              parameterNames, defaultValues, 2)
        End Sub

        ''' <summary>
        ''' Collects each distinct parameter of commandFormat into parameterNames in first-seen
        ''' order, ignoring case and skipping variables introduced by DECLARE. regexIndex picks
        ''' which group is stored: 1 stores the whole token, 2 the bare name.
        ''' </summary>
        Friend Shared Sub ExtractParameters(ByVal commandFormat As String,
                                            ByVal parameterRegex As Regex,
                                            ByVal parameterNames As IList(Of String),
                                            ByVal defaultValues As IDictionary(Of String, String),
                                            ByVal regexIndex As Integer)

            ' parameterNames is required. A Nothing commandFormat counts as having no parameters,
            ' and defaultValues may be Nothing.
            If parameterNames Is Nothing Then Throw New ArgumentNullException(NameOf(parameterNames))

            If commandFormat Is Nothing Then
                Return
            End If

            Dim c As MatchCollection
            If parameterRegex IsNot Nothing Then
                c = parameterRegex.Matches(commandFormat)
            Else
                ' With no regex given, @name tokens take priority. :name tokens are looked for
                ' only when the text holds no @ token at all, so the two styles are never mixed in
                ' one result.
                c = CoreParser.AtParameterRegex.Matches(commandFormat)

                If c.Count = 0 Then
                    c = CoreParser.ColonParameterRegex.Matches(commandFormat)
                End If
            End If

            ' No token leaves both lists untouched.
            If c.Count = 0 Then
                Return
            End If

            ' Both sets ignore case, so @Id and @ID count as one parameter. Declared names are
            ' kept in their own set so that later uses of a DECLAREd variable are not reported
            ' either.
            Dim declaredNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each m As Match In c

                Dim parameterName As String = m.Groups(2).Value

                If Not declaredNames.Contains(parameterName) Then

                    ' Groups(1).Index is the position of the token's first character, and a value
                    ' above 7 leaves room for DECLARE plus a blank. Example: in DECLARE @x INT the
                    ' @ is at 8, so EndsWithDeclare walks back from 7 over the blank, stops on the
                    ' E at 6 and matches.
                    If m.Groups(1).Index > 7 AndAlso
                       CoreParser.EndsWithDeclare(commandFormat, m.Groups(1).Index - 1) Then

                        declaredNames.Add(parameterName)

                    Else
                        If Not usedNames.Contains(parameterName) Then

                            usedNames.Add(parameterName)
                            ' Only the first use of a name is stored, so parameterNames keeps
                            ' first-seen order with no duplicates.
                            parameterNames.Add(m.Groups(regexIndex).Value)

                            ' Groups.Count is 4 only for a pattern that has a third group, such as
                            ' the curly one. The default is the text after '=', or an empty string
                            ' when the token has none: {id} gives an empty default and {id = 5}
                            ' gives 5.
                            If defaultValues IsNot Nothing AndAlso
                               m.Groups.Count > 3 Then

                                defaultValues(parameterName) = m.Groups(3).Value
                            End If
                        End If
                    End If

                End If
            Next

        End Sub

        ' {parameter = value;}
        ' {parameter = "value" ;}
        ' {parameter = 'value' ;}
        Friend Shared Sub ExtractRawParameters(ByVal contents As String,
                                               ByVal parameterNames As IList(Of String),
                                               ByVal defaultValues As IDictionary(Of String, String),
                                               ByVal parameterSeparators() As Char,
                                               ByVal valueSeparator As Char,
                                               ByVal valueConverter As Func(Of String, String))

            '          1         2         3         4
            ' 01234567890123456789012345678901234567890
            ' {employeeID = ,customerID = , name = 'aa'}
            ' {employeeID = ,                          }

            Dim parameterName As String

            ' Each separator-split piece that contains valueSeparator yields a parameter named by
            ' the untrimmed text before it. Pieces without valueSeparator are skipped, and empty
            ' pieces never appear. Example: P1=;P2=A;P3 with ';' and '=' adds P1 with no default,
            ' adds P2 with default valueConverter of A, and ignores P3.
            If Not String.IsNullOrEmpty(contents) Then

                Dim p As String() = contents.Split(parameterSeparators,
                                                   StringSplitOptions.RemoveEmptyEntries)

                For i As Integer = 0 To p.Length - 1
                    Dim s As String = p(i)
                    Dim eq As Integer = s.IndexOf(valueSeparator)

                    If eq >= 0 Then
                        If eq = s.Length - 1 Then
                            parameterName = s.Substring(0, eq)

                        Else
                            parameterName = s.Substring(0, eq)

                            If defaultValues IsNot Nothing Then
                                defaultValues(parameterName) = valueConverter.Invoke(s.Substring(eq + 1))
                            End If
                        End If

                        ' Names are appended without a duplicate check, so a repeated name appears
                        ' twice in parameterNames while defaultValues keeps its last value.
                        parameterNames.Add(parameterName)
                    End If
                Next
            End If
        End Sub

#End Region

        ' actual parameter
#Region "actual parameter"

        ' parse commandText by commandFormat.

        Friend Shared Sub ExtractActualCurlyParameterValues(ByVal commandFormat As String,
                                                            ByVal commandText As String,
                                                            ByVal values As IDictionary(Of String, String),
                                                            ByVal valueConverter As Func(Of String, String))

            ' The curly pattern means the tokens in commandFormat have the form {name} or {name =
            ' default}.
            ExtractActualParameterValues(commandFormat, commandText, values, valueConverter,
                                         CoreParser.CurlyParameterRegex)

        End Sub

        ''' <summary>
        ''' Recovers the values that were put into commandFormat's tokens by reading commandText.
        ''' Both texts are normalized, the format is split into literal fragments and token names,
        ''' and each fragment is located in the text. The original text between consecutive
        ''' fragments becomes the previous token's value after valueConverter. Positions are tracked
        ''' twice: in the normalized text for searching, and in commandText for cutting values, so
        ''' values keep their original spacing.
        ''' </summary>
        Friend Shared Sub ExtractActualParameterValues(ByVal commandFormat As String,
                                                       ByVal commandText As String,
                                                       ByVal values As IDictionary(Of String, String),
                                                       ByVal valueConverter As Func(Of String, String),
                                                       ByVal parameterRegex As Regex)

            ' values must be given. An empty format or text, or a format without tokens, returns
            ' with nothing added.
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))

            '                    1         2         3         4         5
            '          01234567890123456789012345678901234567890123456789012345678
            ' sniptFormat = "select * from AA where p1 = {p1} and p2 = {p2}  "
            ' commandText = "select A1,B1,C1 from AA where p1 = 'XX' and p2 = 2"

            '                    1         2         3         4         5
            '          012345678901234567890123456789012345678901234567890123456
            ' sniptFormat = "exe mmc where p1 = {p1=} and p2=31 "
            ' commandText = "exe mmc where p2 = 1 ;"

            ' foreach parameter(2nd) take before paremeter(1st) start position in commandText.

            Dim normalizedFormat As String
            Dim parameterMatches As MatchCollection
            Dim normalizedText As String
            Dim parameterNames As List(Of String)

            Dim fragments As List(Of String)
            Dim fragmentEnd As Integer

            Dim firstFragment As Integer
            Dim valueStart As Integer
            Dim commandValueStart As Integer
            Dim currentParameter As Integer

            If String.IsNullOrEmpty(commandFormat) OrElse
               String.IsNullOrEmpty(commandText) Then

                Return
            End If

            ' Normalizing both sides lets fragments match regardless of line breaks, tabs or runs
            ' of blanks.
            normalizedFormat = CoreParser.GetNormalizedText(commandFormat)

            parameterMatches = parameterRegex.Matches(normalizedFormat)
            If parameterMatches.Count = 0 Then
                Return
            End If

            normalizedText = CoreParser.GetNormalizedText(commandText)

            ' parameterNames(i) is the name of the i-th token and fragments(i) the literal text
            ' before it; fragments may hold one extra trailing fragment.
            parameterNames = New List(Of String)() ' parameter name
            fragments = New List(Of String)() ' text

            fragmentEnd = 0
            For Each m As Match In parameterMatches

                parameterNames.Add(m.Groups(2).Value)
                ' fragments(k) is the literal text between the end of token k-1 and the start of
                ' token k. It is empty when the format starts with a token or when two tokens
                ' touch.
                fragments.Add(normalizedFormat.Substring(fragmentEnd, m.Groups(1).Index - fragmentEnd))

                fragmentEnd = m.Groups(1).Index + m.Groups(1).Value.Length '  = m.Index + m.Length
            Next

            ' The normalized format always ends with one blank, so a trailing fragment is kept
            ' only when more than that blank follows the last token. Example: a={x} b={y} becomes
            ' a={x} b={y} plus a blank, which gives the fragments a= and (blank)b= and no trailing
            ' fragment.
            If fragmentEnd + 1 < normalizedFormat.Length Then
                fragments.Add(normalizedFormat.Substring(fragmentEnd))
            End If

            ' valueStart is where the current value starts in normalizedText and commandValueStart
            ' the same place in commandText. currentParameter is the parameter whose value starts
            ' there, and firstFragment the first fragment the loop looks for.
            firstFragment = 0
            commandValueStart = 0
            valueStart = 0
            currentParameter = 0

            ' A fragment ending in '=' may have been rendered as 'IS', e.g. 'where p1 = ' against
            ' 'where p1 IS NULL'. The value then starts after 'IS' and the character after it,
            ' which is why valueStart is the fragment length plus one (11 + 1 = 12).
            If fragments(0).Length > 0 AndAlso
               Not normalizedText.StartsWith(fragments(0)) Then

                Dim snipt As String = fragments(0)
                ' GetRemovedEqualSign cuts the fragment just before its '=': where p1 = becomes
                ' where p1 plus its blank, 9 characters, so the IS check reads characters 9 and 10
                ' of the text.
                If CoreParser.GetRemovedEqualSign(snipt) AndAlso
                   normalizedText.StartsWith(snipt) AndAlso
                   snipt.Length + 2 < normalizedText.Length AndAlso
                   String.Equals(normalizedText.Substring(snipt.Length, 2), "IS", StringComparison.OrdinalIgnoreCase) Then

                    firstFragment = 1
                    valueStart = fragments(0).Length + 1
                    ' FindFragmentLength turns a length in normalized text into the matching
                    ' length in commandText, so commandValueStart points at the same character
                    ' there.
                    commandValueStart = CoreParser.FindFragmentLength(commandText, 0, valueStart)
                End If
            End If

            ' When the text does not start with the first fragment, the leading parameters are
            ' absent. The first later fragment found in normalizedText sets where reading resumes, and its
            ' parameter becomes the current one. If none is found, nothing is extracted.
            If commandValueStart <= 0 Then
                If fragments(0).Length > 0 AndAlso
                   Not normalizedText.StartsWith(fragments(0)) Then

                    Dim idx As Integer = -1

                    For di As Integer = 1 To fragments.Count - 1
                        Dim snipt As String = fragments(di)

                        ' valueStart is still 0 here, so the first later fragment present anywhere
                        ' in the text wins.
                        idx = normalizedText.IndexOf(snipt, valueStart, StringComparison.Ordinal)
                        ' A fragment that starts, after blanks, with ',' or '&' may have lost that
                        ' separator together with the absent item before it, so it is retried
                        ' without it: ', p2 = ' becomes ' p2 = '.
                        If idx < 0 AndAlso
                           CoreParser.GetRemovedCommaFragment(snipt) Then

                            idx = normalizedText.IndexOf(snipt, valueStart, StringComparison.Ordinal)
                        End If

                        If idx >= 0 Then
                            valueStart = idx + snipt.Length
                            commandValueStart = CoreParser.FindFragmentLength(commandText, 0, valueStart)
                            firstFragment = di + 1
                            currentParameter = di
                            Exit For
                        End If
                    Next

                    ' idx holds the result for the last fragment tried. It is below 0 only when no
                    ' later fragment was found, including when the format has a single fragment,
                    ' and then nothing is read.
                    If idx < 0 Then
                        Return
                    End If

                ElseIf fragments(0).Length > 0 Then
                    ' The text starts with the leading literal, so the first parameter's value
                    ' begins right after it.
                    firstFragment = 1
                    valueStart = fragments(0).Length
                    commandValueStart = CoreParser.FindFragmentLength(commandText, 0, valueStart)
                End If
            End If

            ' Worked example: format a={x} b={y} and text a=12 b=3; normalize to a={x} b={y} and
            ' a=12 b=3, each with a trailing blank. The text starts with a=, so valueStart is 2.
            ' The fragment (blank)b= is found at 4, so the value is characters 2 and 3, which is
            ' 12, and it is stored for x. valueStart then moves to 7.
            For i As Integer = firstFragment To fragments.Count - 1

                Dim snipt As String
                Dim j As Integer

                snipt = fragments(i)
                ' An empty fragment marks no boundary. The value keeps running until the next
                ' fragment that is found, and is stored for the current parameter.
                If snipt.Length = 0 Then
                    Continue For ' maybe last parameter
                End If

                j = normalizedText.IndexOf(snipt, valueStart, StringComparison.Ordinal)
                ' If the fragment is not found, it may end in an '=' that the text renders as IS,
                ' for example p1 = {p1} filled as p1 IS NULL. Otherwise the fragment is skipped
                ' and the current value keeps growing until a later fragment matches.
                If j < 0 Then
                    Dim snipt2 As String = snipt

                    If Not CoreParser.GetRemovedEqualSign(snipt2) Then
                        Continue For
                    End If

                    ' A fragment made only of '=' and blanks leaves nothing to search for, so IS
                    ' is expected right at valueStart.
                    If snipt2.Length = 0 Then
                        j = valueStart ' end of snipt2

                    Else
                        j = normalizedText.IndexOf(snipt2, valueStart, StringComparison.Ordinal)
                    End If

                    If j < 0 OrElse Not CoreParser.StartsWithIs(normalizedText, j + snipt2.Length) Then
                        Continue For
                    End If

                    ' Rebuilding the fragment with the two characters actually found (IS, is, Is
                    ' and so on) gives it the length it has in the text, so valueStart and the
                    ' commandText offsets advance by the right amount.
                    snipt = snipt.Remove(snipt2.Length, 1).
                                         Insert(snipt2.Length, normalizedText.Substring(j + snipt2.Length, 2))
                    ' base:   {p1 =} and p2 = ~
                    ' remove: {p1 } and p2 = ~
                    ' insert: {p1 IS} and p2 = ~
                End If

                ' sip from start quotation +1 to end quotation +1
                Dim quoBegIdx As Integer = j
                ' If the region from valueStart to j is a quoted literal that is still open, the
                ' fragment was found inside a string. quoBegIdx comes back as the position after
                ' the closing quote, and the search restarts there. Example: where a = {a} and b =
                ' {b} against where a = 'x and b = y' and b = 2 first finds the fragment inside
                ' the quotes at 12, then again at 23, so a gets 'x and b = y'.
                If CoreParser.IsOpenedQuote(normalizedText, valueStart, quoBegIdx) AndAlso
                   quoBegIdx >= 0 Then

                    j = normalizedText.IndexOf(snipt, quoBegIdx, StringComparison.Ordinal)
                    If j < 0 Then Continue For
                End If

                Dim val As String
                Dim jc As Integer
                Dim ix As Integer

                val = normalizedText.Substring(valueStart, j - valueStart)
                ' jc is the length of the same value in commandText, where blank runs may be
                ' longer.
                jc = CoreParser.FindFragmentLength(commandText, commandValueStart, val.Length)
                '  = FindFragmentLength(commandText, commandValueStart, j - valueStart)

                If i > 0 Then
                    ' The fragment at i closes the current parameter's value and opens the value
                    ' of parameter i. If a name is repeated, the last value read is kept.
                    values(parameterNames(currentParameter)) = valueConverter.Invoke(commandText.Substring(commandValueStart, jc))
                    currentParameter = i
                End If

                ' Move commandValueStart past the value and the fragment in original text, keeping it in step
                ' with valueStart.
                commandValueStart += jc
                ' ix maps the fragment's normalized length to its span in commandText. In the a=12
                ' b=3; example, commandValueStart goes from 2 to 4 (past 12) and then to 7 (past
                ' the fragment).
                ix = CoreParser.FindFragmentLength(commandText, commandValueStart, snipt.Length)
                commandValueStart += ix

                ' The search for the next fragment resumes right after this one.
                valueStart = j + snipt.Length
            Next

            ' Whatever follows the last matched fragment belongs to the current parameter. It is
            ' taken from commandText as written, trailing ';' included, provided at least two
            ' characters remain. In the example 7 + 1 < 9, so y gets valueConverter of 3;.
            If commandValueStart + 1 < commandText.Length Then
                values(parameterNames(currentParameter)) = valueConverter.Invoke(commandText.Substring(commandValueStart))
            End If

            Return
        End Sub

        ''' <summary>
        ''' Trims trailing white space and semicolons, appends exactly one blank, and turns every
        ''' run of white space into a single blank, so a run counts as one character for
        ''' FindFragmentLength. Example: a, blank, tab, CR, LF, b;; becomes a b followed by one
        ''' blank.
        ''' </summary>
        Private Shared Function GetNormalizedText(ByVal commandText As String) As String

            Dim sb As New StringBuilder(commandText)
            Dim cnt As Integer
            Dim i As Integer

            ' trim trailing blanks and semicolons.
            For d As Integer = sb.Length - 1 To 0 Step -1
                If Not Char.IsWhiteSpace(sb(d)) AndAlso
                   sb(d) <> ";"c Then

                    Exit For
                End If

                sb.Remove(d, 1)
            Next

            ' After trimming, the last character is never white space, so the blank is always
            ' appended. An input made only of blanks and semicolons ends up as a single blank.
            If sb.Length = 0 OrElse Not Char.IsWhiteSpace(sb(sb.Length - 1)) Then
                sb.Append(" "c)
            End If

            ' collapse white space to one blank.
            i = sb.Length - 1
            ' Walking from the end lets runs be removed without shifting the part still to be
            ' scanned.
            While i >= 0
                If Char.IsWhiteSpace(sb(i)) Then
                    sb(i) = " "c
                    i -= 1

                    cnt = 0
                    While i >= 0 AndAlso Char.IsWhiteSpace(sb(i))
                        cnt += 1
                        i -= 1
                    End While

                    If cnt > 0 Then
                        ' i now sits before the run, so i + 1 is the run's first character. The
                        ' cnt characters removed are all of the run except its last one, which was
                        ' already set to a blank.
                        sb.Remove(i + 1, cnt)
                    End If
                End If

                i -= 1
            End While

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns how many characters of commandText, starting from startIndex, correspond to
        ''' length characters of normalized text. Each step moves one position, and when it lands on
        ''' white space the rest of that run is skipped as well. Example: a, two blanks, b with
        ''' startIndex 0 and length 2 gives 3. Counting stops at the end of commandText.
        ''' </summary>
        Private Shared Function FindFragmentLength(ByVal commandText As String,
                                                   ByVal startIndex As Integer,
                                                   ByVal length As Integer) As Integer

            ' A zero length returns 0 without moving.
            If length = 0 Then
                Return length
            End If

            Dim pos As Integer = startIndex

            For k As Integer = 1 To length
                pos += 1

                If pos >= commandText.Length Then
                    Exit For
                End If

                If Char.IsWhiteSpace(commandText(pos)) Then
                    While pos + 1 < commandText.Length AndAlso
                          Char.IsWhiteSpace(commandText(pos + 1))
                        pos += 1
                    End While
                End If
            Next

            Return pos - startIndex
        End Function

        ''' <summary>
        ''' Tells whether commandText from startIndex to endIndex inclusive holds only blanks and a
        ''' single- or double-quoted literal, optionally after an N prefix, that is still open at
        ''' endIndex. Any other character outside quotes gives False. When the result is True,
        ''' endIndex becomes the position after the closing quote, with a doubled quote read as an
        ''' escaped one, or -1 when no closing quote follows.
        ''' </summary>
        Private Shared Function IsOpenedQuote(ByVal commandText As String,
                                              ByVal startIndex As Integer,
                                              ByRef endIndex As Integer) As Boolean

            Dim opened As Boolean = False
            Dim quote As Char = ChrW(0)

            For e As Integer = startIndex To endIndex
                Dim ch As Char = commandText(e)

                Select Case ch
                    Case " "c
                        Continue For

                    ' The first quote character seen decides which kind opens and closes the
                    ' literal; the other kind inside it is plain text.
                    Case """"c, "'"c
                        If ch = quote Then
                            opened = Not opened
                            Continue For
                        End If

                        If quote <> ChrW(0) Then
                            Continue For
                        End If

                        quote = ch
                        opened = True

                    Case Else
                        ' Outside a literal, the only character allowed is the N of an N'...'
                        ' prefix.
                        If Not opened Then
                            If ch <> "N"c OrElse
                               e + 1 >= commandText.Length OrElse
                               commandText(e + 1) <> "'"c Then

                                Return False
                            End If
                        End If
                End Select
            Next

            ' A literal that was closed before endIndex leaves opened False, so the fragment lies
            ' outside any string.
            If Not opened Then
                Return False
            End If

            For m As Integer = endIndex + 1 To commandText.Length - 1
                Dim ch As Char = commandText(m)

                If ch = quote Then
                    ' Two quotes in a row are an escaped quote inside the literal and are stepped
                    ' over together.
                    If m + 1 < commandText.Length AndAlso
                       commandText(m + 1) = ch Then

                        m += 1
                    Else
                        endIndex = m + 1
                        Return True
                    End If
                End If
            Next

            ' An unclosed literal returns True with -1, and ExtractActualParameterValues treats
            ' that as no position to resume from.
            endIndex = -1
            Return True
        End Function

        ''' <summary>
        ''' True when the two characters at index spell IS in any case. False when fewer than two
        ''' characters remain.
        ''' </summary>
        Private Shared Function StartsWithIs(ByVal commandText As String,
                                             ByVal index As Integer) As Boolean

            If index + 1 < commandText.Length Then
                Dim c0 As Char = commandText(index)
                Dim c1 As Char = commandText(index + 1)

                If c0 = "I"c OrElse c0 = "i"c Then
                    If c1 = "S"c OrElse c1 = "s"c Then
                        Return True
                    End If
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Skips leading blanks. If the first other character is '&amp;' or ',', the fragment is
        ''' cut to what follows it and True is returned; otherwise the fragment is left alone.
        ''' </summary>
        Private Shared Function GetRemovedCommaFragment(ByRef fragment As String) As Boolean

            For i As Integer = 0 To fragment.Length - 1
                Select Case fragment(i)
                    Case " "c
                        Continue For

                    Case "&"c, ","c
                        fragment = fragment.Substring(i + 1)
                        Return True

                    Case Else
                        Return False
                End Select
            Next

            Return False
        End Function

        ''' <summary>
        ''' Skips trailing blanks. If the last other character is '=', the fragment is cut just
        ''' before it and True is returned; otherwise it is left as is. Example: (blank)and p1
        ''' =(blank) becomes (blank)and p1(blank).
        ''' </summary>
        Private Shared Function GetRemovedEqualSign(ByRef fragment As String) As Boolean

            For i As Integer = fragment.Length - 1 To 0 Step -1
                Dim ch As Char = fragment(i)

                If ch <> " "c Then
                    If ch = "="c Then
                        fragment = fragment.Substring(0, i)
                        Return True
                    End If

                    Return False
                End If
            Next

            Return False
        End Function

#End Region

        Friend Shared Sub ExpandActualSelectFieldParameters(ByVal formatFields As IList(Of String),
                                                            ByVal actualFields As IList(Of String),
                                                            ByVal values As IDictionary(Of String, String),
                                                            ByVal valueConverter As Func(Of String, String))

            If formatFields Is Nothing OrElse
               formatFields.Count = 0 OrElse
               actualFields Is Nothing OrElse
               actualFields.Count = 0 Then

                Return
            End If

            Dim minFldCnt As Integer

            ' The front walk reads only positions that exist in both lists.
            minFldCnt = If(formatFields.Count < actualFields.Count, formatFields.Count, actualFields.Count)

            ' *@KEY_EX1,@Alias1:@KEY_EX2,TEST_C*
            ' 1 ,'BB','CC','DD','EE','FF','TEST_G' as TEST_C

            Dim asteriskIndex As Integer

            asteriskIndex = -1
            For i As Integer = 0 To minFldCnt - 1
                Dim fmtFld As String

                fmtFld = formatFields(i)

                If String.IsNullOrEmpty(fmtFld) Then
                    Continue For
                End If

                ' A '*' stops the front walk, since the fields after it cannot be aligned from the
                ' start.
                If fmtFld = "*" Then
                    asteriskIndex = i
                    Exit For

                ElseIf fmtFld.Length > 1 AndAlso
                       fmtFld(0) = "@"c Then

                    ' The key is the field without its leading @, so @KEY_EX1 stores KEY_EX1. A
                    ' lone @ is ignored.
                    values(fmtFld.Substring(1)) = valueConverter(actualFields(i))
                End If
            Next

            If asteriskIndex < 0 Then
                Return
            End If

            ' *@KEY_EX1,@Alias1:@KEY_EX2,TEST_C*
            ' 0-,'TEST_G' as TEST_C

            Dim indexDiff0 As Integer

            ' indexDiff0 is how many more actual fields there are than format fields, and adding
            ' it aligns the tail. Example: format @A,*,@B against 1,x,y,2 gives A = 1, a diff of
            ' 1, and B = actual(2 + 1), which is 2.
            indexDiff0 = actualFields.Count - formatFields.Count

            For i As Integer = formatFields.Count - 1 To asteriskIndex + 1 Step -1
                Dim fmtFld As String

                fmtFld = formatFields(i)

                If String.IsNullOrEmpty(fmtFld) Then
                    Continue For
                End If

                If fmtFld = "*" Then
                    Exit For

                ElseIf fmtFld.Length > 1 AndAlso
                       fmtFld(0) = "@"c Then

                    ' When the actual list is too short to reach this field, the tail walk ends.
                    If i + indexDiff0 < 0 Then
                        Exit For
                    End If

                    values(fmtFld.Substring(1)) = valueConverter(actualFields(i + indexDiff0))
                End If
            Next
        End Sub

        ''' <param name="contents">{parameterName = 123}</param>
        Friend Shared Function ExpandCurlyParameters(ByVal contents As String,
                                                     ByVal values As IDictionary(Of String, Object),
                                                     ByVal valueConverter As Func(Of Object, String),
                                                     ByVal skipAbsentValues As Boolean) As String

            ' The curly pattern supplies the groups 1 to 3 that the main overload reads.
            Return CoreParser.ExpandCurlyParameters(contents, values, valueConverter, skipAbsentValues,
                                                    CoreParser.CurlyParameterRegex)
        End Function

        ''' <summary>
        ''' Replaces each {name} or {name = default} token. A value found in values goes through
        ''' valueConverter. An absent name either keeps its token when skipAbsentValues is set or
        ''' has its default text converted. Leftover {} pairs are removed at the end.
        ''' </summary>
        Friend Shared Function ExpandCurlyParameters(ByVal contents As String,
                                                     ByVal values As IDictionary(Of String, Object),
                                                     ByVal valueConverter As Func(Of Object, String),
                                                     ByVal skipAbsentValues As Boolean,
                                                     ByVal parameterRegex As Regex) As String

            ' Empty input returns Nothing, not an empty string.
            If String.IsNullOrEmpty(contents) Then
                Return Nothing

            ElseIf contents.IndexOf("{"c) < 0 Then
                Return contents
            End If

            Dim c As MatchCollection
            Dim value As Object
            Dim val As String
            Dim sb As StringBuilder

            c = parameterRegex.Matches(contents)

            ' cut out misc paramerter format.
            If c.Count = 0 Then
                ' Without a token there may still be empty braces, so only the {} pairs are
                ' dropped.
                Return contents.Replace("{}", "")
            End If

            value = Nothing
            sb = New StringBuilder(contents)

            For Each m As Match In c

                Dim key As String = m.Groups(2).Value

                If values Is Nothing OrElse
                   Not values.TryGetValue(key, value) Then

                    If skipAbsentValues Then
                        ' if value not assign, do nothing.
                        Continue For
                    ElseIf m.Groups.Count > 2 Then
                        ' With the curly pattern this passes the text after '=' as a String, empty
                        ' when the token has no default. With GetSqlValue as the converter, {id =
                        ' 0} becomes '0' in quotes, because the default arrives as text.
                        val = valueConverter.Invoke(m.Groups(3).Value)
                    Else
                        val = valueConverter.Invoke(Nothing)
                    End If
                Else

                    val = valueConverter.Invoke(value)
                End If

                ' Replace acts on every occurrence of the exact token text, so repeated identical
                ' tokens are all filled when the first of them is handled.
                sb.Replace(m.Groups(1).Value, val)
            Next

            ' cut out misc paramerter format.
            sb.Replace("{}", "")

            Return sb.ToString()
        End Function

        Friend Shared Function ExpandAtParameters(ByVal contents As String,
                                                  ByVal values As IDictionary(Of String, Object),
                                                  ByVal valueConverter As Func(Of Object, String)) As String

            Return CoreParser.ExpandAtParameters(contents, values, valueConverter,
                                                 CoreParser.AtParameterRegex)
        End Function

        Friend Shared Function ExpandAtParameters(ByVal contents As String,
                                                  ByVal values As IDictionary(Of String, Object),
                                                  ByVal valueConverter As Func(Of Object, String),
                                                  ByVal parameterRegex As Regex) As String

            If String.IsNullOrEmpty(contents) Then
                Return contents
            End If

            Dim v As New List(Of String) '  parameter list.
            Dim u As New List(Of String)
            Dim hs As New HashSet(Of String)(StringComparer.Ordinal)

            For Each m As Match In parameterRegex.Matches(contents)

                ' Group 1 is the whole token including the @; the separator character the pattern
                ' consumes before it is not part of it.
                Dim key As String = m.Groups(1).Value
                If Not hs.Contains(key) Then '  avoid to dupricate.

                    v.Add(key)
                    hs.Add(key)
                End If
            Next

            If v.Count = 0 Then
                Return contents
            End If

            Dim sb As New StringBuilder(contents)
            Dim val As Object = Nothing

            ' sort parameter names and replace from the last one,
            ' so that a longer name is replaced before a name it starts with.
            v.Sort()

            For i As Integer = v.Count - 1 To 0 Step -1
                Dim p As String = v(i)

                ' The lookup key is the token with every @ removed, so @id looks up id.
                If values Is Nothing OrElse
                   Not values.TryGetValue(p.Replace("@", ""), val) Then

                    val = Nothing
                End If

                ' StringBuilder.Replace covers every occurrence in the text, not only the
                ' positions the pattern matched, so an @id directly after a letter is replaced as
                ' well.
                sb = sb.Replace(p, valueConverter.Invoke(val))
            Next

            Return sb.ToString()
        End Function

        ''' <param name="contents">P1;P2=A;P3=B;P4=</param>
        ''' <param name="parameterSeparators">`;`</param>
        ''' <param name="valueSeparator">`=`</param>
        Friend Shared Function ExpandRawParameters(ByVal contents As String,
                                                   ByVal values As IDictionary(Of String, Object),
                                                   ByVal valueConverter As Func(Of Object, String),
                                                   ByVal parameterSeparators() As Char,
                                                   ByVal valueSeparator As Char) As String

            ' Rewrites a separator-joined list of name=value items, replacing each value whose
            ' name is in values and keeping other items as written. Every separator becomes
            ' parameterSeparators(0), and empty items vanish. Example: P1;P2=A;P3=B;P4= with
            ' values P2 = x and P3 = Nothing and an identity converter gives P1;P2=x;P4=.
            If String.IsNullOrEmpty(contents) Then
                Return contents
            End If

            Dim p() As String
            Dim value As Object = Nothing
            Dim paramName As String
            Dim separator As Char = parameterSeparators(0)

            p = contents.Split(parameterSeparators,
                               StringSplitOptions.RemoveEmptyEntries)

            Dim sb As New StringBuilder
            For Each s As String In p
                Dim eq As Integer
                eq = s.IndexOf(valueSeparator)

                If eq < 0 Then
                    sb.Append(s)
                    sb.Append(separator)

                ElseIf eq = s.Length - 1 Then
                    sb.Append(s)
                    sb.Append(separator)

                ElseIf s.EndsWith("$page", StringComparison.Ordinal) Then
                    ' An item ending in $page is kept as written, so the page token is not
                    ' replaced here.
                    sb.Append(s)
                    sb.Append(separator)

                Else

                    paramName = s.Substring(0, eq)

                    ' values must not be Nothing once an item that carries a value reaches this
                    ' lookup.
                    If values.TryGetValue(paramName, value) Then
                        ' A name that is present with a Nothing value drops the whole item,
                        ' separator included.
                        If value IsNot Nothing Then
                            sb.Append(paramName) ' name
                            sb.Append(valueSeparator)
                            ' The converter receives value.ToString(), a String, not the original
                            ' object.
                            sb.Append(valueConverter.Invoke(value.ToString()))
                            sb.Append(separator)
                        End If

                    Else ' no value data. retain sinpt.
                        sb.Append(s)
                        sb.Append(separator)

                    End If
                End If
            Next

            ' slice last separator.
            If sb.Length > 0 Then
                ' Each item was followed by one separator, so the last separator is cut. With no
                ' items the result is empty.
                sb.Remove(sb.Length - 1, 1)
            End If

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Fills {name} and {name = default} tokens in the first line of a request or URL, working
        ''' right to left and leaving any HTTP version suffix and later lines untouched. A token
        ''' that yields no text is removed, and when it is the whole value of a query item, the item
        ''' goes with it. $page tokens are kept.
        ''' </summary>
        Friend Shared Function ExpandUrlCurlyParameters(ByVal command As String,
                                                        ByVal values As IDictionary(Of String, Object),
                                                        ByVal valueConverter As Func(Of Object, String),
                                                        ByVal skipAbsentValues As Boolean) As String

            '          1         2         3         4         5         6         7
            ' 01234567890123456789012345678901234567890123456789012345678901234567890123456789012345678
            ' /web/op/PGM?key={key}


            Dim line As String

            Dim sb As StringBuilder
            Dim objV As Object
            Dim str As String


            line = command

            If String.IsNullOrEmpty(line) Then
                Return Nothing
            End If

            Dim cr As Integer

            ' Only the first line is processed. cr is its end, or the text length when there is no
            ' line break.
            cr = line.IndexOfAny({ChrW(13), ChrW(10)}) ' CR, LF

            If cr < 0 Then
                cr = line.Length
            End If

            If CoreParser.EndsWithHttpVersion(line, cr) Then
                ' Nine characters is the length of (blank)HTTP/1.1, which is excluded from the
                ' search.
                cr -= 9
            End If

            Dim bi As Integer

            bi = line.LastIndexOf("{"c, cr - 1)
            ' A '{' that is the last character of the region cannot open a token, so the one
            ' before it is taken.
            If bi = cr - 1 Then
                bi = line.LastIndexOf("{"c, bi - 1)
            End If

            If bi < 0 Then
                Return command
            End If

            ' 検査の挙動は、{}変数の内部の処理に影響を与えてはいけないため。
            sb = New StringBuilder(line)
            Dim bry As Integer
            bry = cr

            ' Tokens are handled right to left, and edits to sb happen only at bi or after it, so
            ' every position still to be visited in line is unchanged in sb. bry, the start of the
            ' last handled token, keeps a '}' from being paired across it.
            While bi >= 0
                Dim bc As Char

                bc = line(bi + 1)

                ' Only a letter, $ or _ after '{' starts a token; other braces are left as they
                ' are.
                If Char.IsLetter(bc) OrElse bc = "$"c OrElse bc = "_"c Then
                    Dim ki As Integer

                    ki = line.IndexOf("}"c, bi)

                    If ki > 0 AndAlso ki < bry Then
                        '         1         2         3         4         5
                        ' 0123456789012345678901234567890123456789012345678901234567
                        ' /web/op/PGM?key={key = 'def val'}

                        str = Nothing

                        Dim ei As Integer

                        ' An '=' before the '}' separates the name from the default. The name is
                        ' taken as written, untrimmed, so {key = 'def val'} gives the name key
                        ' followed by a blank.
                        ei = line.IndexOf("="c, bi)

                        Dim prmNme As String
                        If ei < 0 OrElse ei > ki Then
                            prmNme = line.Substring(bi + 1,
                                                    ki - bi - 1)

                        Else
                            prmNme = line.Substring(bi + 1,
                                                    ei - bi - 1)
                        End If

                        Dim sys0 As Boolean

                        ' $page is left in place, whatever its case.
                        sys0 = String.Equals(prmNme, "$page", StringComparison.OrdinalIgnoreCase)
                        If Not sys0 Then

                            If values IsNot Nothing Then

                                objV = Nothing

                                If values.TryGetValue(prmNme, objV) Then
                                    ' A key that is present with a Nothing value leaves str as
                                    ' Nothing, so the token is removed below.
                                    If objV IsNot Nothing Then
                                        str = valueConverter.Invoke(objV.ToString())
                                    End If
                                ElseIf skipAbsentValues Then
                                    sys0 = True

                                ElseIf ei > 0 AndAlso ei < ki Then
                                    ' 0以降の値を初期値にする。
                                    ei += 1
                                    ' The default is everything between '=' and '}', blanks and
                                    ' quotes included: for {key = 'def val'} it is a blank
                                    ' followed by 'def val'.
                                    str = line.Substring(ei, ki - ei)
                                End If
                            ElseIf skipAbsentValues Then
                                sys0 = True

                            ElseIf ei > 0 AndAlso ei < ki Then
                                ' 0以降の値を初期値にする。
                                ei += 1
                                str = line.Substring(ei, ki - ei)
                            End If
                        End If

                        If Not sys0 Then

                            ' Empty text removes the token. When '=' precedes the token, the scan
                            ' below may widen the removal to the whole query item.
                            If String.IsNullOrEmpty(str) Then
                                '          1         2         3         4         5         6         7
                                ' 012345678901234567890123456789012345678901234567890123456789012345678901234567
                                ' /web/op/PGM?key={key}&A=1 http/1.1
                                ' /web/op/PGM?key={key} http/1.1
                                ' /web/op/PGM?A=1&key={key}&key2=3 http/1.1

                                ' # The empty key is deleted with its name for URL param.

                                If bi > 0 AndAlso Char.ToString(line(bi - 1)) = "=" Then
                                    ' Walks back over the item's name to the character that starts
                                    ' it. A blank, '(' or ',' stops the walk and only the token
                                    ' goes. '&' or ';' removes the item with its leading separator
                                    ' when the token ends the line or is followed by the same
                                    ' separator. '?' removes ?name={...} when the token ends the
                                    ' text, or name={...}& when '&' follows. Example:
                                    ' /web/op/PGM?A=1&key={key}&key2=3 without key becomes
                                    ' /web/op/PGM?A=1&key2=3.
                                    For eq As Integer = bi - 2 To 0 Step -1

                                        Select Case line(eq)
                                            Case " "c, "("c, ","c
                                                Exit For

                                            Case "&"c, ";"c
                                                If ki + 1 <> cr AndAlso line(ki + 1) <> line(eq) Then
                                                    Exit For
                                                End If

                                                ' eq is index of separator.
                                                bi = eq
                                                Exit For

                                            Case "?"c
                                                If ki = line.Length - 1 Then
                                                    bi = eq
                                                    Exit For

                                                ElseIf Char.ToString(line(ki + 1)) <> "&" Then
                                                    Exit For
                                                End If

                                                ' The '?' stays, and ki moves over the following '&'
                                                ' so that it is removed with the item.
                                                bi = eq + 1
                                                ki += 1
                                                Exit For
                                        End Select
                                    Next
                                End If

                                sb.Remove(bi, ki - bi + 1)
                            Else

                                ' Replacing at bi in sb keeps every position before bi valid for
                                ' the next, earlier token.
                                sb.Remove(bi, ki - bi + 1)
                                sb.Insert(bi, str)
                            End If
                        End If
                    End If
                End If

                ' The next token must close before this one starts.
                bry = bi
                If bi > 0 Then
                    bi = line.LastIndexOf("{"c, bi - 1)
                Else
                    bi = -1
                End If
            End While

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Renders a value as an SQL literal. Nothing becomes NULL, and strings are single-quoted
        ''' with embedded quotes doubled, so O'Brien gives 'O''Brien'. Dates are written in single
        ''' quotes as yyyy-MM-dd HH:mm:ss in the invariant culture, to whole seconds, and Guids are
        ''' quoted.
        ''' </summary>
        Friend Shared Function GetSqlValue(ByVal value As Object) As String

            Dim br As String

            If value Is Nothing Then
                br = "NULL"

            ElseIf TypeOf value Is String Then
                br = "'" + CStr(value).Replace("'", "''") + "'"

            ElseIf TypeOf value Is Boolean Then
                ' MSSQL
                br = If(CBool(value), "1", "0")

            ElseIf TypeOf value Is Date Then
                ' MSSQL
                br = CDate(value).ToString(
            "'\''yyyy'-'MM'-'dd HH':'mm':'ss'\''",
            CultureInfo.InvariantCulture)

            ElseIf TypeOf value Is Guid Then
                br = "'" + value.ToString() + "'"
            Else
                ' Numbers and other types come out through their own ToString(), so numeric
                ' formats follow the current culture.
                br = value.ToString()
            End If

            Return br
        End Function

        ''' <summary>
        ''' Renders a value as a JSON token: null, true or false, dates quoted as
        ''' yyyy-MM-ddTHH:mm:ss in the invariant culture, and Guids quoted. Other types go through
        ''' ToString().
        ''' </summary>
        Friend Shared Function GetJsonValue(ByVal value As Object) As String

            Dim rst As String

            If value Is Nothing Then
                rst = "null"

            ElseIf TypeOf value Is String Then
                ' Backslashes are doubled first so that the backslashes added by later
                ' replacements are not doubled again. The control characters escaped are CR, LF,
                ' form feed and tab.
                rst = """" + CStr(value) _
                .Replace("\", "\\") _
                .Replace("/", "\/") _
                .Replace("""", "\""") _
                .Replace(ChrW(13), "\r") _
                .Replace(ChrW(10), "\n") _
                .Replace(ChrW(12), "\f") _
                .Replace(ChrW(9), "\t") _
                + """"

            ElseIf TypeOf value Is Boolean Then
                rst = If(CBool(value), "true", "false")

            ElseIf TypeOf value Is Date Then
                rst = CDate(value).ToString(
            "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'",
            CultureInfo.InvariantCulture)

            ElseIf TypeOf value Is Guid Then
                rst = """" + value.ToString() + """"
            Else
                rst = value.ToString()
            End If

            Return rst
        End Function

        ''' <summary>
        ''' Renders a value as a Visual Basic style literal: strings in double quotes with inner
        ''' quotes doubled, Booleans as True or False, dates between # marks and Guids in double
        ''' quotes. Nothing returns Nothing.
        ''' </summary>
        Friend Shared Function GetMacroValue(ByVal value As Object) As String

            If value Is Nothing Then
                Return Nothing

            ElseIf TypeOf value Is String Then
                Dim str As String

                str = CStr(value)

                If String.IsNullOrEmpty(str) Then
                    Return """"""
                Else
                    Return """" + str.Replace("""", """""") + """"
                End If

            ElseIf TypeOf value Is Boolean Then
                Return If(CBool(value), "True", "False")

            ElseIf TypeOf value Is Date Then
                Dim dt As Date

                dt = CDate(value)
                ' A date at midnight is written date-only as #M/d/yyyy#; any time part adds
                ' HH:mm:ss.
                If dt = dt.Date Then
                    Return dt.ToString(
            "'#'M/d/yyyy'#'",
            CultureInfo.InvariantCulture)
                Else
                    Return dt.ToString(
            "'#'M/d/yyyy' 'HH':'mm':'ss'#'",
            CultureInfo.InvariantCulture)
                End If

            ElseIf TypeOf value Is Guid Then
                Return """" + value.ToString() + """"
            Else
                Return value.ToString()
            End If
        End Function

        ''' <summary>
        ''' Strings keep no surrounding quotes but have embedded single quotes doubled. Booleans are
        ''' lowercase true or false, dates use the yyyy-MM-dd HH:mm:ss layout in the invariant
        ''' culture, and Guids fall through to ToString().
        ''' </summary>
        Friend Shared Function GetRawValue(ByVal value As Object) As String

            Dim rst As String

            If value Is Nothing Then
                rst = Nothing

            ElseIf TypeOf value Is String Then
                rst = CStr(value).Replace("'", "''")

            ElseIf TypeOf value Is Boolean Then
                rst = If(CBool(value), "true", "false")

            ElseIf TypeOf value Is Date Then
                rst = CDate(value).ToString(
            "''''yyyy'-'MM'-'dd HH':'mm':'ss''''",
            CultureInfo.InvariantCulture)
            Else
                rst = value.ToString()
            End If

            Return rst
        End Function

        ''' <summary>
        ''' Percent-encodes ToString() of the value with Uri.EscapeDataString; Nothing stays
        ''' Nothing.
        ''' </summary>
        Friend Shared Function GetEscapeDataString(ByVal value As Object) As String
            If value Is Nothing Then
                Return Nothing

            Else
                Return Uri.EscapeDataString(value.ToString())
            End If
        End Function

        ''' <summary>
        ''' Identity converter for callers that need a Func(Of String, String) leaving text
        ''' unchanged.
        ''' </summary>
        Friend Shared Function GetValue(ByVal value As String) As String
            Return value
        End Function

        ''' <summary>
        ''' Null or empty text is returned as is; otherwise percent-escapes are decoded.
        ''' </summary>
        Friend Shared Function GetUnescapeDataString(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            Else
                Return Uri.UnescapeDataString(value)
            End If
        End Function

        ''' <summary>
        ''' Returns the first run of non-white-space characters at or after index, or Nothing when
        ''' only white space remains. Example: two blanks then select * with index 0 returns select.
        ''' </summary>
        Friend Shared Function GetFirstWord(ByVal s As String,
                                            ByVal index As Integer) As String

            Dim beg As Integer
            Dim len As Integer
            Dim lmt As Integer

            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If

            len = s.Length
            lmt = len
            beg = index

            While beg < lmt
                If Not Char.IsWhiteSpace(s(beg)) Then
                    Exit While
                End If

                beg += 1
            End While

            If beg = len Then
                Return Nothing
            End If

            Dim delimiter As Integer
            delimiter = beg + 1

            While delimiter < lmt
                If Char.IsWhiteSpace(s(delimiter)) Then
                    Exit While
                End If

                delimiter += 1
            End While

            Return s.Substring(beg, delimiter - beg)
        End Function

        Friend Shared Function GetUrlStartIndex(ByVal url As String) As Integer

            If String.IsNullOrEmpty(url) Then
                Return -1
            End If

            Dim i0 As Integer = url.IndexOf("http", StringComparison.Ordinal)

            While i0 >= 0

                If (i0 + 7) > url.Length Then
                    Return -1
                End If

                If CoreParser.StartsWithHttp(url, i0) Then
                    Return i0
                End If

                ' The next search starts past this http, at i0 + 5.
                i0 = url.IndexOf("http", i0 + 5, StringComparison.Ordinal)
            End While

            Return -1
        End Function

        ''' <param name="url">last character of url is over last line index.</param>
        Friend Shared Function GetUrlLineEndIndex(ByVal url As String,
                                                  ByVal startIndex As Integer) As Integer

            ' Returns the exclusive end of the URL on the line that starts at startIndex: the line
            ' end minus trailing white space and any HTTP version. Example: for GET
            ' /web/op/PGM?key={key} HTTP/1.1 followed by CR, the CR is at 34 and the version
            ' starts at 25, so 25 is returned, just past {key}.
            If String.IsNullOrEmpty(url) Then
                Return -1
            End If

            '          1         2         3         4         5
            ' 01234567890123456789012345678901234567890123456789012 345
            ' GET /web/op/PGM?key={key} HTTP/1.1<CR>        <LF>

            Dim cr As Integer

            cr = url.IndexOfAny({ChrW(13), ChrW(10)}, startIndex)

            If cr < 0 Then
                cr = url.Length
            End If

            ' Blanks between the URL or version and the line break are stepped over.
            While Char.IsWhiteSpace(url(cr - 1))
                cr -= 1
            End While

            If CoreParser.EndsWithHttpVersion(url, cr) Then

                cr = cr - 9 ' http/1.1

                While Char.IsWhiteSpace(url(cr - 1))
                    cr -= 1
                End While

            End If

            Return cr
        End Function

        Friend Shared Function StartsWithHttp(ByVal s As String, ByVal index As Integer) As Boolean

            If String.IsNullOrEmpty(s) OrElse
               index + 7 > s.Length Then

                Return False
            End If

            Dim cr As Integer

            cr = index

            If s(cr + 4) = ":"c Then
                If s(cr + 5) <> "/"c Then
                    Return False
                End If

            ElseIf s(cr + 4) = "s"c Then
                If s(cr + 5) <> ":"c OrElse
                   s(cr + 7) <> "/"c Then
                    Return False
                End If
            End If

            If s(cr + 6) <> "/"c OrElse
               s(cr) <> "h"c OrElse
               s(cr + 1) <> "t"c OrElse
               s(cr + 2) <> "t"c OrElse
               s(cr + 3) <> "p"c Then

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks the nine characters before endIndex by position: a blank at -9, an uppercase H at
        ''' -8, '/' at -4, '.' at -2 and '1' at -1, which (blank)HTTP/1.1 satisfies. The letters in
        ''' between are not compared.
        ''' </summary>
        Friend Shared Function EndsWithHttpVersion(ByVal s As String,
                                                   ByVal endIndex As Integer) As Boolean

            If endIndex > 8 AndAlso
               s(endIndex - 9) = " "c AndAlso
               s(endIndex - 8) = "H"c AndAlso
               s(endIndex - 1) = "1" AndAlso
               s(endIndex - 2) = "." AndAlso
               s(endIndex - 4) = "/" Then

                Return True
            End If

            Return False
        End Function

        Friend Shared Function EndsWithDeclare(ByVal s As String,
                                               ByVal endIndex As Integer) As Boolean

            Dim d0 As Integer
            d0 = endIndex

            While d0 > 0 _
                  And Char.IsWhiteSpace(s(d0))
                d0 -= 1
            End While

            If d0 < 6 Then
                Return False

            ElseIf s(d0) <> "E"c AndAlso
                   s(d0) <> "e"c Then
                Return False
            End If

            Return String.Equals(s.Substring(d0 - 6, 7), "DECLARE",
                                 StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' True when the first word of s is SELECT in any case; empty text gives False.
        ''' </summary>
        Friend Shared Function StartsWithSelect(ByVal s As String) As Boolean
            Return String.Equals(CoreParser.GetFirstWord(s, 0), "SELECT",
                                 StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Page holds the same $page text that ExpandRawParameters and ExpandUrlCurlyParameters
        ''' leave unreplaced.
        ''' </summary>
        Friend Class SpecialNames

            Friend Const Page As String = "$page"
            Friend Const SelectFields As String = "$select_fields"
            Friend Const SelectFieldsQuoted As String = "$select_fields_quoted"
            Friend Const JsonRowValues As String = "@json_row_values"
            Friend Const FormRowValues As String = "@form_row_values"
        End Class
    End Class
End Namespace
