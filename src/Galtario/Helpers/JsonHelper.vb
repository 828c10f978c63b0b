' Detects, pre-cleans and parses JSON text into nested List(Of Object) and Dictionary(Of String,
' Object) values without a full grammar check. IsJSON only inspects the outer shape, including a
' callback name wrapped around the data, and PrepareContent strips that wrapper. ParseJson then
' walks the characters once: it pushes a container onto an IStackNode at each opening bracket,
' hands it each finished value, and pops at each closing bracket. Quoted text is unescaped by
' UnquoteValue before an optional converter such as GetStandardJsonValue turns it into a typed
' value. Failures return Nothing and leave a message in the shared LastParseError, which each
' parse clears first.
Imports Galtario.Data
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
#Disable Warning IDE0130 ' Namespace does not match folder structure
Namespace Global.Galtario.Helpers
#Enable Warning IDE0130 ' Namespace does not match folder structure

''' <summary>
''' Only shared members are exposed, and the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class JsonHelper

    ''' <summary>
    ''' Decides from the first and last non-blank characters whether the text is an object, an array
    ''' or a callback call such as cb({...}) or cb([...]).
    ''' </summary>
    Friend Shared Function IsJSON(ByVal content As String) As Boolean
        If String.IsNullOrEmpty(content) Then Return False
        ' Carriage return serves as the "not yet found" marker here; it is safe because whitespace
        ' is matched before these cases are compared.
        Dim firstNonBlank As Char = ControlChars.Cr
        Dim lastNonBlank As Char = ControlChars.Cr
        ' Index of the closing bracket; the forward scan stops here, and the array check compares
        ' other ']' positions against it.
        Dim questionStart As Integer = content.Length - 1
        ' we first search Json code from end to start:
        ' either ... } or ... ]
        For i As Integer = content.Length - 1 To 0 Step -1
            Select Case content(i)
                Case ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, " "c
                Case "}"c
                    ' A bracket seen after a ')' is stored in lastNonBlank, marking the wrapped
                    ' form name(...).
                    If firstNonBlank = ControlChars.Cr Then
                        firstNonBlank = "{"c
                        questionStart = i
                    Else
                        lastNonBlank = "{"c
                    End If
                    Exit For
                Case "]"c
                    If firstNonBlank = ControlChars.Cr Then
                        firstNonBlank = "["c
                        questionStart = i
                    Else
                        lastNonBlank = "["c
                    End If
                    Exit For
                ' Only one trailing ')' is accepted; a second one rejects the text.
                Case ")"c
                    If firstNonBlank = ControlChars.Cr Then
                        firstNonBlank = "("c
                    Else
                        Return False
                    End If
                Case "["c
                    Return firstNonBlank = "["c AndAlso i = 0
                Case Else
                    Return False
            End Select
        Next
        ' Reached when the text holds only whitespace.
        If firstNonBlank = ControlChars.Cr Then Return False
        ' Scans forward for the opening character that matches the closing one found above.
        For i As Integer = 0 To questionStart
            Dim c As Char = content.Chars(i)
            Select Case c
                Case ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, " "c
                    Continue For
                Case firstNonBlank
                    If firstNonBlank = "{"c Then
                        ' An object needs a ':' somewhere after its opening brace, so "{}" is
                        ' rejected.
                        Return content.IndexOf(":"c, i) > 0
                    ElseIf firstNonBlank = "["c Then
                        Dim pos As Integer = content.IndexOf("]"c, i + 1)
                        Dim pos2 As Integer = content.IndexOfAny(New Char() {"["c, """"c}, i + 1)
                        ' if pos2 < 0 then there is no other [ (or start of a string), so pos should be equal to last char
                        If pos > 0 AndAlso pos <> questionStart Then
                            If pos2 < 0 OrElse pos2 > pos Then Return False
                        End If
                        Return True
                    Else
                        ' restart from previous token search
                        firstNonBlank = ControlChars.Cr
                    End If
                ' Reached in the callback form after '(' has reset firstNonBlank: the opening
                ' bracket of the wrapped data confirms JSON.
                Case lastNonBlank
                    Return True
                Case Else
                    ' In the callback form, identifier characters before '(' are allowed; after
                    ' the reset, any letter fails.
                    If firstNonBlank = "("c AndAlso (Char.IsLetterOrDigit(c) OrElse c = "_") Then
                        Continue For ' skip the name of a JSON callback function
                    End If
                    Return False
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the text to be parsed, with special dates rewritten and any callback wrapper
    ''' removed.
    ''' </summary>
    Friend Shared Function PrepareContent(ByVal content As String) As String
        If String.IsNullOrEmpty(content) Then Return content

        ' Example: {y:2021,m:3,d:7} becomes 3/7/2021, that is month, day and year.
        If content.IndexOf("{y:", StringComparison.Ordinal) >= 0 Then
            ' replace plugin WP Google Maps specific Javascript date
            content = Regex.Replace(content, "\{y:(\d{4}),m:(\d\d?),d:(\d\d?)\}", "$2/$3/$1", RegexOptions.None)
        End If

        Dim pos As Integer
        If content.EndsWith(")", StringComparison.Ordinal) Then
            Dim trimmedContent As String = content.Substring(0, content.Length - 1).TrimEnd()
            ' The character before the final ')' decides which opener to look for, so name({...})
            ' and name([...]) are both unwrapped.
            Select Case trimmedContent.Chars(trimmedContent.Length - 1)
                Case "]"c
                    pos = trimmedContent.IndexOf("([", StringComparison.Ordinal)
                Case "}"c
                    pos = trimmedContent.IndexOf("({", StringComparison.Ordinal)
            End Select
            ' pos must be above zero, so a name has to precede '('; for cb({"a":1}) pos is 2 and
            ' the result is {"a":1}.
            If pos > 0 Then content = trimmedContent.Substring(pos + 1) ' a callback function
        End If

        Return content
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Set to Nothing at the start of every parse and filled only when parsing fails with a reason.
    ''' </summary>
    Friend Shared Property LastParseError As String

    ''' <summary>
    ''' Without a caller stack, the result is the built tree; keepQuotes False strips the quotes
    ''' from string values before conversion.
    ''' </summary>
    Friend Shared Function ParseJson(ByVal json As String, ByVal convertFunction As Func(Of String, Object), ByVal keepQuotes As Boolean) As Object
        Return ParseJson(json, convertFunction, keepQuotes, Nothing)
    End Function

    ''' <summary>
    ''' Feeds the caller's stack with unconverted text and returns Nothing, because only the private
    ''' StackNode yields a result.
    ''' </summary>
    Friend Shared Function ParseJson(ByVal json As String, ByVal stack As IStackNode) As Object
        Return ParseJson(json, Nothing, True, stack)
    End Function

    ''' <summary>
    ''' keepQuotes True lets GetStandardJsonValue tell "123" as a quoted string apart from 123 as a
    ''' number.
    ''' </summary>
    Friend Shared Function ParseJson(ByVal json As String) As Object
        Return ParseJson(json, AddressOf GetStandardJsonValue, True, Nothing)
    End Function

    ''' <summary>
    ''' Values stay as text: quoted ones keep their quotes and escapes, and bare ones are passed
    ''' through unchanged.
    ''' </summary>
    Friend Shared Function ParseJsonRaw(ByVal json As String) As Object
        Return ParseJson(json, Nothing, True, Nothing)
    End Function

    Private Shared Function ParseJson(ByVal json As String, ByVal convertFunction As Func(Of String, Object), ByVal keepQuotes As Boolean, ByVal stack As IStackNode) As Object
        _LastParseError = Nothing
        If String.IsNullOrEmpty(json) Then Return Nothing
        Dim num As Integer = json.Length
        ' num becomes the length without trailing whitespace, and the loops below rely on json(num
        ' - 1) being the closing bracket.
        Do While num > 0 AndAlso Char.IsWhiteSpace(json.Chars(num - 1))
            num -= 1
        Loop
        If num = 0 Then Return Nothing
        If stack Is Nothing Then stack = New StackNode()
        Dim pos As Integer = 0
        Dim c As Char = json.Chars(pos)
        Do While Char.IsWhiteSpace(c)
            pos += 1
            c = json.Chars(pos)
        Loop
        If c = "{"c OrElse c = "["c Then
            ' The outer brackets must match, for example "{...]" is rejected; inner brackets are
            ' not checked against their openers.
            If json.Chars(num - 1) <> If(c = "{"c, "}"c, "]"c) Then
                _LastParseError = If(c = "{"c, "JSON starts with { but not ends with }", "JSON starts with [ but not ends with ]")
                Return Nothing
            End If
            ' The root container has no name.
            stack.Add(c = "["c, Nothing)
            pos += 1
            c = json.Chars(pos)
            Do While Char.IsWhiteSpace(c)
                pos += 1
                c = json.Chars(pos)
            Loop
        Else
            ' Text that is not an object or an array is treated as a single scalar.
            Dim s As String = json.Substring(pos, num - pos).Trim()
            Return If(convertFunction IsNot Nothing, convertFunction.Invoke(s), s)
        End If

        ' With keepQuotes, the substring runs from the opening to the closing quote inclusive;
        ' otherwise it runs between them. Example: quote at 5, closing quote at 8 gives
        ' Substring(5, 4) or Substring(6, 2).
        Dim first As Integer = If(keepQuotes, 0, 1)
        Dim last As Integer = If(keepQuotes, 1, -1)

        Dim name As String = Nothing
        ' Position of the last closing quote; when it is greater than valuestart, the current
        ' token was a quoted string.
        Dim lastvalueend As Integer = 0
        ' Start of the current token; after a closing bracket it is set to -1 so that the next ','
        ' adds no value.
        Dim valuestart As Integer = pos
        Do While pos < num
            Select Case c
                Case """"c
                    Dim escaped As Boolean
                    ' Finds the next quote, then counts the backslashes right before it. An odd
                    ' count means the quote is escaped, so "a\"b" continues past it, while "a\\"
                    ' ends there.
                    Do
                        pos += 1
                        c = json.Chars(pos)
                        Do While c <> """"c
                            pos += 1
                            If pos = num Then
                                _LastParseError = String.Format(CultureInfo.InvariantCulture, "The double quote at position {0} has no closing quote", valuestart)
                                Return Nothing
                            End If
                            c = json.Chars(pos)
                        Loop
                        escaped = False
                        ' if there are backslashes (non escaped, i.e. not \\) before the double quote
                        For i As Integer = pos - 1 To 0 Step -1
                            If json(i) <> "\"c Then Exit For
                            escaped = Not escaped
                        Next
                    Loop While escaped
                    lastvalueend = pos
                    pos += 1
                    c = json.Chars(pos)
                    Do While Char.IsWhiteSpace(c)
                        pos += 1
                        c = json.Chars(pos)
                    Loop

                Case ":"c
                    Dim separ As Integer
                    ' A quoted key is taken between its quotes, while a bare key runs from
                    ' valuestart to the last non-blank character before ':'.
                    If lastvalueend > valuestart Then
                        name = UnquoteValue(json.Substring(valuestart + 1, lastvalueend - valuestart - 1))
                    Else
                        separ = pos - 1
                        Do While Char.IsWhiteSpace(json.Chars(separ))
                            separ -= 1
                        Loop
                        name = UnquoteValue(json.Substring(valuestart, separ - valuestart + 1))
                    End If
                    pos += 1
                    c = json.Chars(pos)
                    Do While Char.IsWhiteSpace(c)
                        pos += 1
                        c = json.Chars(pos)
                    Loop
                    valuestart = pos

                Case ","c, "}"c, "]"c
                    ' Stores the pending value, if any, before handling the separator or the
                    ' closing bracket.
                    If valuestart > 0 Then
                        If lastvalueend > valuestart Then
                            ' Quoted values are unescaped only when a converter is given;
                            ' otherwise the raw substring is stored.
                            Dim value As String = json.Substring(valuestart + first, lastvalueend + last - valuestart)
                            stack.AddValue(name, If(convertFunction IsNot Nothing, convertFunction.Invoke(UnquoteValue(value)), value))
                        Else
                            ' no value: either no name OR nothing at all
                            If valuestart = pos Then
                                ' an empty element without a name is skipped
                                If Not String.IsNullOrEmpty(name) Then
                                    _LastParseError = String.Format(CultureInfo.InvariantCulture, "There is no value at position {0}", valuestart)
                                    Return Nothing
                                End If
                            Else
                                Dim separ As Integer = pos - 1
                                Do While Char.IsWhiteSpace(json.Chars(separ))
                                    separ -= 1
                                Loop
                                ' Bare tokens such as 12 or true are trimmed, and the literal null
                                ' always becomes Nothing, even without a converter.
                                Dim value As String = json.Substring(valuestart, separ - valuestart + 1)
                                Dim newvalue As Object
                                newvalue = If(value = "null", Nothing, If(convertFunction IsNot Nothing, convertFunction.Invoke(value), CObj(value)))
                                stack.AddValue(name, newvalue)
                            End If
                        End If
                        name = Nothing
                    End If
                    If c = ","c Then
                        ' After a comma, another separator or bracket means an empty element, as
                        ' in [1,] or [1,,2], which is an error.
                        valuestart = pos
                        pos += 1
                        c = json.Chars(pos)
                        Do While Char.IsWhiteSpace(c)
                            pos += 1
                            c = json.Chars(pos)
                        Loop
                        Select Case c
                            Case ","c, "}"c, "]"c
                                _LastParseError = String.Format(CultureInfo.InvariantCulture, "There is no value at position {0}", valuestart)
                                Return Nothing
                            Case Else
                                valuestart = pos
                        End Select
                    Else
                        ' current c is ] or }
                        stack.Remove()
                        ' Whitespace after the last bracket is skipped up to num, so pos ends at
                        ' num and the main loop stops.
                        valuestart = -1
                        pos += 1
                        Do While pos < num
                            c = json.Chars(pos)
                            If Not Char.IsWhiteSpace(c) Then Exit Do
                            pos += 1
                        Loop
                    End If

                ' The new container is attached to the current one under the pending key, then
                ' becomes the target for the values that follow.
                Case "["c, "{"c
                    stack.Add(c = "["c, name)
                    pos += 1
                    c = json.Chars(pos)
                    Do While Char.IsWhiteSpace(c)
                        pos += 1
                        c = json.Chars(pos)
                    Loop
                    valuestart = pos
                    name = Nothing

                Case Else
                    pos += 1
                    c = json.Chars(pos)
            End Select

        Loop
        ' Only the private StackNode holds a result; any other IStackNode gets Nothing here.
        Return TryCast(stack, StackNode)?.Result
    End Function

    Friend Shared Function UnquoteValue(ByVal s As String) As String
        Dim pos As Integer = s.IndexOf("\"c)
        If pos < 0 Then Return s
        Dim result As New StringBuilder(s)
        ' The offset between s and the builder: it starts at 1 so c points at the character after
        ' the backslash, and it drops by one for each removed backslash. Example: a\nb gives c =
        ' 2, 'n' becomes LF and the result is a, LF, b.
        Dim removed As Integer = 1
        Dim hasUnicode As Boolean
        Do While pos >= 0
            Dim c As Integer = pos + removed
            ' The search starts two characters on, so the second backslash of an escaped pair is
            ' not treated as an escape.
            pos = s.IndexOf("\"c, pos + 2)
            Select Case result.Chars(c)
                Case "r"c
                    result.Chars(c) = ControlChars.Cr
                    GoTo case1
                Case "n"c
                    result.Chars(c) = ControlChars.Lf
                    GoTo case1
                Case "t"c
                    result.Chars(c) = ControlChars.Tab
                    GoTo case1
                Case "f"c
                    result.Chars(c) = ControlChars.FormFeed
                    GoTo case1
                Case """"c, "/"c, "\"c
case1:              result.Remove(c - 1, 1)
                    removed -= 1
                Case "u"c, "U"c
                    hasUnicode = True
            End Select
        Loop

        Dim rep As String = result.ToString()
        If hasUnicode Then rep = UnicodeChars.Replace(rep, AddressOf DecodeSingleChar)
        Return rep
    End Function

    ''' <summary>
    ''' Matches only a lowercase u followed by exactly four hex digits.
    ''' </summary>
    Private Shared ReadOnly UnicodeChars As New Regex("\\u(?<Value>[a-fA-F0-9]{4})")

    ''' <summary>
    ''' Turns the four hex digits into one UTF-16 code unit, for example 0041 into "A".
    ''' </summary>
    Private Shared Function DecodeSingleChar(ByVal m As Match) As String
        Return ChrW(Integer.Parse(m.Groups("Value").Value, NumberStyles.HexNumber, CultureInfo.InvariantCulture)).ToString()
    End Function

    Private Shared ReadOnly EpochZero As New Date(1970, 1, 1)

    ''' <summary>
    ''' Converter used by ParseJson(json): quoted text becomes a string or a Date, and bare text
    ''' becomes Nothing, Boolean, Integer, Long, ULong, Double or Decimal. Text that fits none of
    ''' these is returned unchanged.
    ''' </summary>
    Friend Shared Function GetStandardJsonValue(ByVal s As String) As Object
        If String.IsNullOrEmpty(s) Then Return s
        If s.Length > 1 AndAlso s.Chars(0) = """"c AndAlso s.Chars(s.Length - 1) = """"c Then
            ' unquote the string
            If s.Length = 2 Then
                Return String.Empty
            Else
                s = s.Substring(1, s.Length - 2)
                If s.EndsWith(")/", StringComparison.Ordinal) AndAlso s.StartsWith("/Date(", StringComparison.OrdinalIgnoreCase) Then
                    ' Strips "/Date(" (6) and ")/" (2), so "/Date(1000)/" gives one second after
                    ' the epoch with Kind Unspecified. A leading sign is allowed, a trailing zone
                    ' offset is ignored, and text that does not parse is returned as is.
                    Dim body As String = s.Substring(6, s.Length - 8)
                    ' The search starts at index 1 so that a leading minus sign stays part of the
                    ' number.
                    Dim zone As Integer = If(body.Length > 1, body.IndexOfAny(New Char() {"+"c, "-"c}, 1), -1)
                    If zone > 0 Then body = body.Substring(0, zone)
                    Dim ticks As Long
                    If Long.TryParse(body, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, ticks) Then
                        Return EpochZero.AddMilliseconds(ticks)
                    End If
                    Return s
                Else
                    Return s
                End If
            End If
        End If
        ' Both NaN and Infinity map to Nothing like null; "-Infinity" finds no numeric match and
        ' comes back as text.
        If String.Equals(s, "null", StringComparison.Ordinal) OrElse String.Equals(s, "NaN", StringComparison.Ordinal) OrElse String.Equals(s, "Infinity", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf s.IndexOf("."c) > 0 Then
            ' for .Net6:
            ' "If one of the digits is 15 for positive (16 for negative), then there is the necessary condition for safe conversion from string to double and back to string."
            If s.Length < 16 OrElse (s.Length < 17 AndAlso s.Chars(0) = "-"c) Then
                Dim value As Double
                ' Shorter decimals become Double, for example 3.14, while longer ones such as
                ' 12345678901234.567 become Decimal.
                If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
            Else
                Dim value As Decimal
                If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
            End If
        Else
            Dim num As Integer
            Dim snum As Long
            ' Up to 11 characters covers -2147483648; longer negatives, or ones that overflow
            ' Integer, are tried as Long.
            If s.Chars(0) = "-"c Then
                If s.Length < 12 AndAlso Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, num) Then Return num
                If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, snum) Then Return snum
            Else
                ' Up to 10 characters, true and false (case-sensitive) and Integer values are
                ' tried. A value like 3000000000 fails Integer and becomes Long, and anything
                ' above Long's range becomes ULong.
                If s.Length < 11 Then
                    If "true".Equals(s) Then Return True
                    If "false".Equals(s) Then Return False
                    If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, num) Then Return num
                End If
                Dim signum As Long
                Dim unsnum As ULong
                If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, signum) Then
                    Return signum
                ElseIf ULong.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, unsnum) Then
                    Return unsnum
                End If
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Pass-through converter that keeps each value as the text it receives.
    ''' </summary>
    Friend Shared Function GetJsonValueAsString(ByVal s As String) As Object
        Return s
    End Function

    ''' <summary>
    ''' Default stack: the first container pushed becomes the root, and each later one is attached
    ''' to the container on top.
    ''' </summary>
    Private Class StackNode
        Implements IStackNode

        Private ReadOnly Stack As IList(Of StackNodeElement)
        Private RootNode As StackNodeElement

        Public Sub New()
            Stack = New List(Of StackNodeElement)
        End Sub

        ''' <summary>
        ''' The child is attached to its parent before it is filled, so values added later through
        ''' the reference still show up in the parent.
        ''' </summary>
        Public Sub Add(ByVal isList As Boolean, ByVal name As String) Implements IStackNode.Add
            Dim newnode As New StackNodeElement(isList)
            If Stack.Count > 0 Then
                Stack(Stack.Count - 1).AddNode(name, newnode)
            ElseIf RootNode Is Nothing Then
                RootNode = newnode
            End If
            Stack.Add(newnode)
        End Sub

        Friend Sub AddValue(ByVal name As String, ByVal value As Object) Implements IStackNode.AddValue
            Stack(Stack.Count - 1).AddValue(name, value)
        End Sub

        Public Sub Remove() Implements IStackNode.Remove
            Stack.RemoveAt(Stack.Count - 1)
        End Sub

        ''' <summary>
        ''' The whole tree, reachable through the root's List or Dictionary.
        ''' </summary>
        Friend ReadOnly Property Result As Object
            Get
                Return RootNode.Result
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One container: exactly one of List or Dictionary is created, depending on isList.
    ''' </summary>
    Friend Class StackNodeElement

        Friend Sub New(ByVal isList As Boolean)
            Me.IsList = isList
            If isList Then
                List = New List(Of Object)
            Else
                Dictionary = New Dictionary(Of String, Object)
            End If
        End Sub

        Friend ReadOnly IsList As Boolean
        Friend ReadOnly Dictionary As IDictionary(Of String, Object)
        Friend ReadOnly List As IList(Of Object)

        ''' <summary>
        ''' In an object, an empty or missing name drops the entry, and a repeated name replaces the
        ''' earlier value.
        ''' </summary>
        Friend Sub AddNode(ByVal name As String, ByVal value As StackNodeElement)
            If IsList Then
                List.Add(value.Result)
            ElseIf Not String.IsNullOrEmpty(name) Then
                Dictionary.Item(name) = value.Result
            End If
        End Sub

        Friend Sub AddValue(ByVal name As String, ByVal value As Object)
            If IsList Then
                List.Add(value)
            ElseIf Not String.IsNullOrEmpty(name) Then
                Dictionary.Item(name) = value
            End If
        End Sub

        Friend ReadOnly Property Result As Object
            Get
                If IsList Then
                    Return List
                Else
                    Return Dictionary
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ParseJson calls these in document order; for {"a":[1]} with no converter the calls are
    ''' Add(False, Nothing), Add(True, "a"), AddValue(Nothing, "1"), Remove() and Remove().
    ''' </summary>
    Friend Interface IStackNode
        Sub Add(ByVal isList As Boolean, ByVal name As String)
        Sub Remove()
        Sub AddValue(ByVal name As String, ByVal value As Object)
    End Interface

End Class
End Namespace
