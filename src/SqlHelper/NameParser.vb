' Splits dotted database object names such as "db.schema.table" into parts, honouring [ ], " " and
' ` ` delimiters, and rebuilds them quoted or plain. ParseQueryObject applies SplitQueryObject
' twice, peeling one leading part each time, and RemoveNameBrackets strips the delimiters from
' each part. The Get functions compose these parts back into friendly, delimited or minimally
' quoted names. A second group converts between special characters and "_x" codes (four hex digits
' of the character code plus "_") in both directions. QuotedChars and QuoteStrings list the same
' characters.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlHelper
    Friend NotInheritable Class NameParser
        ''' <summary>
        ''' Captures the four hex digits of an "_xHHHH_" code, in either case.
        ''' </summary>
        Private Shared ReadOnly SourceNameRegex As New Regex("_x([A-Fa-f0-9][A-Fa-f0-9][A-Fa-f0-9][A-Fa-f0-9])_")

        'Always quote the characters.
        Private Shared ReadOnly QuotedChars As Char() = New Char() {" "c, "!"c, ControlChars.Quote, "#"c, "$"c, "%"c, "&"c, "'"c, "("c, ")"c, "*"c, "+"c, ","c, "-"c, "."c, "/"c, ":"c, ";"c, "<"c, "="c, ">"c, "?"c, "@"c, "["c, "\"c, "]"c, "^"c, "`"c, "{"c, "|"c, "}"c, "~"c}

        ''' <summary>
        ''' Maps each QuotedChars character to its code, for example space to "_x0020_".
        ''' EscapeParameterName looks up every QuotedChars match here, so the two lists must contain
        ''' the same characters.
        ''' </summary>
        Private Shared ReadOnly QuoteStrings As New Dictionary(Of Char, String) From {{" "c, "_x0020_"}, {"!"c, "_x0021_"}, {ControlChars.Quote, "_x0022_"}, {"#"c, "_x0023_"}, {"$"c, "_x0024_"}, {"%"c, "_x0025_"}, {"&"c, "_x0026_"}, {"'"c, "_x0027_"}, {"("c, "_x0028_"}, {")"c, "_x0029_"}, {"*"c, "_x002A_"}, {"+"c, "_x002B_"}, {","c, "_x002C_"}, {"-"c, "_x002D_"}, {"."c, "_x002E_"}, {"/"c, "_x002F_"}, {":"c, "_x003A_"}, {";"c, "_x003B_"}, {"<"c, "_x003C_"}, {"="c, "_x003D_"}, {">"c, "_x003E_"}, {"?"c, "_x003F_"}, {"@"c, "_x0040_"}, {"["c, "_x005B_"}, {"\"c, "_x005C_"}, {"]"c, "_x005D_"}, {"^"c, "_x005E_"}, {"`"c, "_x0060_"}, {"{"c, "_x007B_"}, {"|"c, "_x007C_"}, {"}"c, "_x007D_"}, {"~"c, "_x007E_"}}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Splits at the first delimiter-aware separator: schema gets the leading part with its
        ''' delimiters, and name gets the rest. For "[a].[b]", searching for "]." from index 1 finds
        ''' index 2, giving schema "[a]" and name "[b]". "a." gives schema "a" and no name, and ".b"
        ''' gives name "b".
        ''' </summary>
        Private Shared Sub SplitQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
            schema = Nothing
            name = Nothing
            If String.IsNullOrEmpty(queryObject) Then Return

            'Return from T-SQL string concatenation.
            If queryObject.EndsWith("'", StringComparison.Ordinal) AndAlso (queryObject.StartsWith("'", StringComparison.Ordinal) OrElse queryObject.StartsWith("N'", StringComparison.OrdinalIgnoreCase)) Then
                ' A quoted string literal is kept whole as the name and never split at dots inside
                ' it.
                name = queryObject
                Return
            End If

            Dim splitString As String

            If queryObject.StartsWith("[", StringComparison.Ordinal) Then
                splitString = "]."
            ElseIf queryObject.StartsWith(ControlChars.Quote, StringComparison.Ordinal) Then
                splitString = """."
            ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
                splitString = "`."
            ElseIf queryObject = "." Then
                ' A lone "." yields neither part.
                Return
            Else
                splitString = "."
            End If

            Dim index As Integer = queryObject.IndexOf(splitString, splitString.Length - 1, StringComparison.Ordinal)
            If index < 0 Then
                name = queryObject
            ElseIf index = 0 Then
                name = queryObject.Substring(splitString.Length)
            ElseIf index + splitString.Length = queryObject.Length Then
                ' A trailing separator gives only a schema; name stays Nothing.
                schema = queryObject.Substring(0, index + splitString.Length - 1)
            Else
                schema = queryObject.Substring(0, index + splitString.Length - 1)
                name = queryObject.Substring(index + splitString.Length)
            End If

            ' Text that reads as a number under invariant float rules, such as "1.0" or "15.62", is
            ' kept whole as the name and not split at its decimal point.
            If Not String.IsNullOrEmpty(name) AndAlso "0123456789".IndexOf(name.Chars(0)) >= 0 AndAlso Decimal.TryParse(queryObject, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, 0D) Then
                schema = Nothing
                name = queryObject
            End If
        End Sub

        ''' <summary>
        ''' Strips one outer delimiter pair and un-doubles the closing character, so "[a]]b]"
        ''' becomes "a]b". A single character or undelimited text is returned as is.
        ''' </summary>
        Friend Shared Function RemoveNameBrackets(ByVal name As String) As String
            If String.IsNullOrEmpty(name) OrElse name.Length = 1 Then Return name
            If name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith("]", StringComparison.Ordinal) Then Return name.Substring(1, name.Length - 2).Replace("]]", "]")
            If name.StartsWith("`", StringComparison.Ordinal) AndAlso name.EndsWith("`", StringComparison.Ordinal) Then Return name.Substring(1, name.Length - 2).Replace("``", "`")
            If name.StartsWith(ControlChars.Quote, StringComparison.Ordinal) AndAlso name.EndsWith(ControlChars.Quote, StringComparison.Ordinal) Then Return name.Substring(1, name.Length - 2).Replace("""""", """")

            Return name
        End Function

        Friend Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
            Dim database As String = Nothing
            ParseQueryObject(queryObject, database, schema, name)
        End Sub

        ''' <summary>
        ''' "db.dbo.t" splits into "db" and "dbo.t", then "dbo.t" into "dbo" and "t", giving
        ''' database, schema and name. For "dbo.t", the second split of "t" finds no schema, so the
        ''' first part stays the schema.
        ''' </summary>
        Friend Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef database As String, ByRef schema As String, ByRef name As String)
            database = Nothing
            schema = Nothing
            name = Nothing

            If String.IsNullOrEmpty(queryObject) Then Return

            Dim value1 As String = Nothing
            Dim value2 As String = Nothing
            Dim value3 As String = Nothing
            SplitQueryObject(queryObject, value1, value2)

            If value1 Is Nothing OrElse value2 Is Nothing Then
                schema = RemoveNameBrackets(value1)
                name = RemoveNameBrackets(value2)
            Else
                ' value2 is both input and output here. The ByVal parameter takes its value before
                ' SplitQueryObject clears the ByRef outputs.
                SplitQueryObject(value2, value2, value3)
                If String.IsNullOrEmpty(value2) Then
                    schema = RemoveNameBrackets(value1)
                Else
                    database = RemoveNameBrackets(value1)
                    schema = RemoveNameBrackets(value2)
                End If

                name = RemoveNameBrackets(value3)
            End If
        End Sub

        ''' <summary>
        ''' Return the schema part in a query object string.
        ''' </summary>
        Friend Shared Function GetObjectSchema(ByVal queryObject As String) As String
            If String.IsNullOrEmpty(queryObject) Then Return Nothing

            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)

            Return schema
        End Function

        Friend Shared Function GetObjectName(ByVal queryObject As String) As String
            If String.IsNullOrEmpty(queryObject) Then Return Nothing

            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)

            ' When the parsed schema is exactly "1", the whole input is returned instead of the
            ' name part.
            If schema = "1" Then Return queryObject Else Return name
        End Function

        ''' <summary>
        ''' Return schema.name if the friendlyName contains schema; otherwise, return name only.
        ''' </summary>
        Friend Shared Function GetFriendlyName(ByVal queryObject As String) As String
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)

            Return GetFriendlyName(schema, name)
        End Function

        Friend Shared Function GetFriendlyName(ByVal schema As String, ByVal name As String) As String
            Return If(String.IsNullOrEmpty(schema), name, schema & "." & name)
        End Function

        ''' <summary>
        ''' Return the name quoted with the supplied delimiter; otherwise, return name only.
        ''' </summary>
        Friend Shared Function GetDelimitedName(ByVal name As String, ByVal delimitedChar As Char) As String
            ' Doubles the closing delimiter inside the name; "a]b" with "]" gives "[a]]b]". A null
            ' name gives an empty pair such as "[]", and any other character returns the name
            ' unchanged.
            Select Case delimitedChar
                Case "]"c
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", name?.Replace("]", "]]"))
                Case "`"c
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, "`{0}`", name?.Replace("`", "``"))
                Case ControlChars.Quote
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", name?.Replace("""", """"""))
                Case Else
                    Return name
            End Select
        End Function

        Friend Shared Function GetDelimitedName(ByVal schema As String, ByVal name As String, ByVal delimitedChar As Char) As String
            ' With no schema, only the name is delimited and no leading dot is added.
            If String.IsNullOrEmpty(schema) Then Return GetDelimitedName(name, delimitedChar)

            Return GetDelimitedName(schema, delimitedChar) & "." & GetDelimitedName(name, delimitedChar)
        End Function

        ''' <summary>
        ''' Return schema.name with brackets if needs (contains special characters especially space) in schema or name part; otherwise, return name only. 
        ''' </summary>
        Friend Shared Function GetQueryObject(ByVal queryObject As String, ByVal delimitedChar As Char) As String
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)

            Return GetQueryObject(schema, name, delimitedChar)
        End Function

        Friend Shared Function GetQueryObject(ByVal schema As String, ByVal name As String, ByVal delimitedChar As Char) As String
            ' Both parts are delimited only when either contains a QuotedChars character. Schema
            ' "dbo" with name "my table" and "]" gives "[dbo].[my table]", while "dbo" and "t"
            ' give "dbo.t".
            If (Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(QuotedChars) >= 0) OrElse (Not String.IsNullOrEmpty(schema) AndAlso schema.IndexOfAny(QuotedChars) >= 0) Then Return GetDelimitedName(schema, name, delimitedChar)

            Return GetFriendlyName(schema, name)
        End Function

        ''' <summary>
        ''' Return a actual source name from the specific name with funny encoding.
        ''' </summary>
        Friend Shared Function GetSourceName(ByVal name As String) As String
            ' A cheap "_x" search avoids the regex for most names. Each code then becomes its
            ' character, so "a_x0020_b" gives "a b". builder.Replace replaces every copy of a
            ' matched code at once, so later identical matches find nothing left to change.
            If String.IsNullOrEmpty(name) OrElse name.IndexOf("_x", StringComparison.Ordinal) < 0 Then Return name

            Dim match As Match = SourceNameRegex.Match(name)
            If Not match.Success Then Return name

            Dim builder As New StringBuilder(name)
            Do While match.Success
                Dim value As Char = Convert.ToChar(CInt("&H" & match.Groups.Item(1).Value))
                builder.Replace(match.Value, value)
                match = match.NextMatch()
            Loop

            Return builder.ToString()
        End Function

        Friend Shared Function EscapeParameterName(ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return name

            ' Walks from right to left, so each insertion only shifts text after index. Positions
            ' before index are the same in builder and name, which lets the next search run on the
            ' unchanged name. "a b" becomes "a_x0020_b".
            Dim index As Integer = name.LastIndexOfAny(QuotedChars)
            If index < 0 Then Return name

            Dim builder As New StringBuilder(name, name.Length + 12)
            'Prevent dead loop.
            Dim oldChar As Char
            Do
                oldChar = builder.Chars(index)
                builder = builder.Remove(index, 1).Insert(index, QuoteStrings.Item(oldChar))
                ' Stopping at index 0 avoids calling LastIndexOfAny with a start index of -1,
                ' which it rejects.
                If index = 0 Then Exit Do

                index = name.LastIndexOfAny(QuotedChars, index - 1)
            Loop While index >= 0

            Return builder.ToString
        End Function
    End Class
End Namespace
