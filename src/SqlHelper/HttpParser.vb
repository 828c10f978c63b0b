' Reads and rewrites HTTP command strings. A command is a URL, optionally followed by
' ";name=value" parser parameters and by the header, body and SELECT sections that HttpCommand
' splits out. Callers collect parameter names from a format, pull actual values from a concrete
' command by matching it section by section against that format, and expand a format with a value
' dictionary into request text. Each routine builds an HttpCommand, checks Parsed, and passes each
' section to a CoreParser helper with an encoder chosen for that section: escaped data for the
' URL, raw text for parameters and headers, JSON or raw for the body, and SQL values for SELECT
' columns and WHERE. The class holds no state and has no public constructor.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlHelper
    Friend NotInheritable Class HttpParser
        Friend Shared Function IsHttpCommand(ByVal value As String) As Boolean
            Return HttpCommand.IsHttpCommand(value)
        End Function

        Friend Shared Function IsHttpMessage(ByVal value As String) As Boolean
            Return HttpCommand.IsHttpMessage(value)
        End Function

        ''' <summary>
        ''' A cheap prefix check rejects non-http text before the Uri constructor is tried. A
        ''' constructor failure from null or malformed input becomes False rather than an exception.
        ''' </summary>
        Friend Shared Function IsValidUrl(ByVal value As String) As Boolean
            If Not StartsAsUrl(value) Then
                Return False
            End If

            Try
                If New Uri(value) Is Nothing Then Return False
                Return True
            Catch ex1 As ArgumentNullException
                Return False
            Catch ex2 As UriFormatException
                Return False
            End Try
        End Function

        Friend Shared Function StartsAsUrl(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse 7 > value.Length Then Return False

            If value.Chars(6) <> "/"c OrElse value.Chars(0) <> "h"c OrElse value.Chars(1) <> "t"c OrElse value.Chars(2) <> "t"c OrElse value.Chars(3) <> "p"c Then Return False

            If value.Chars(4) = "s"c AndAlso value.Length > 7 Then
                Return value.Chars(5) = ":"c AndAlso value.Chars(7) = "/"c
            Else
                Return value.Chars(4) = ":"c AndAlso value.Chars(5) = "/"c
            End If
        End Function

        Friend Shared Function StartsAsMailTo(ByVal value As String) As Boolean
            ' The comparison is ordinal, so an upper-case "MAILTO:" is not matched.
            Return Not String.IsNullOrEmpty(value) AndAlso value.StartsWith("mailto:", StringComparison.Ordinal)
        End Function

        Friend Shared Function ExtractUrl(ByVal url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing

            Dim urlIndex As Integer = Core.CoreParser.GetUrlStartIndex(url)
            If urlIndex < 0 Then Return Nothing

            ' When the text starts with SELECT and the URL is not at position 0, the URL is taken
            ' from the SELECT's query object instead of the raw text, and the start index is
            ' recomputed against that text.
            If urlIndex > 0 AndAlso String.Equals(Core.CoreParser.GetFirstWord(url, 0), "SELECT", StringComparison.OrdinalIgnoreCase) Then
                Dim select_parser = New SelectParser(url, False)
                urlIndex = Core.CoreParser.GetUrlStartIndex(select_parser.QueryObject)
                If urlIndex < 0 Then Return Nothing

                url = select_parser.QueryObject
            End If

            Dim index As Integer = url.IndexOfAny(New Char() {"?"c, ";"c, "#"c, " "c, ControlChars.Quote, "]"c, ControlChars.Cr, ControlChars.Lf}, urlIndex)
            If index > 0 Then Return url.Substring(urlIndex, index - urlIndex)

            If urlIndex > 0 Then Return url.Substring(urlIndex)
            Return url
        End Function

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when a "{" is followed later by a "}", so "a{id}" counts but "}{" does not. The
        ''' text between them is not checked.
        ''' </summary>
        Private Shared Function HasNamedParameters(ByVal url As String) As Boolean
            If String.IsNullOrEmpty(url) Then Return False

            Dim index As Integer = url.IndexOf("{"c)
            Return index >= 0 AndAlso url.IndexOf("}"c, index + 1) > 0
        End Function

        ''' <summary>
        ''' Fills parameterNames in a fixed order. First come the "@" columns of a SELECT, without
        ''' the "@". Then come the URL's curly names or, when it has none, the raw query-string
        ''' keys. After that come curly names in the parameters and headers sections, then "@" names
        ''' in the body and in the WHERE clause. defaultValues is handed on to CoreParser, which may
        ''' fill it. An unparsable command adds nothing.
        ''' </summary>
        Friend Shared Sub ExtractParameterNames(ByVal url As String, ByVal parameterNames As IList(Of String), ByVal defaultValues As IDictionary(Of String, String))
            If parameterNames Is Nothing Then Throw New ArgumentNullException("parameterNames")

            Dim parser = New HttpCommand(url)
            If Not parser.Parsed Then Return
            Dim values As List(Of String)

            If parser.SelectParser IsNot Nothing Then
                values = parser.SelectParser.Columns
                If values IsNot Nothing Then
                    For Each value As String In values
                        If String.IsNullOrEmpty(value) OrElse value.Length <= 1 OrElse value(0) <> "@" Then Continue For

                        parameterNames.Add(value.Substring(1))
                    Next
                End If
            End If

            If HasNamedParameters(parser.Url) Then
                Core.CoreParser.ExtractCurlyParameterNames(parser.Url, parameterNames, defaultValues)
                ' "$page" is dropped only after curly extraction from the URL; the raw-query path
                ' below does not filter it.
                RemoveSpecialParameters(parameterNames)
            Else
                Core.CoreParser.ExtractRawParameters(parser.Query, parameterNames, defaultValues, New Char() {"&"c}, "="c, AddressOf Core.CoreParser.GetUnescapeDataString)
            End If

            If HasNamedParameters(parser.Parameters) Then
                Core.CoreParser.ExtractCurlyParameterNames(parser.Parameters, parameterNames, defaultValues)
            End If

            If Not String.IsNullOrEmpty(parser.Headers) AndAlso HasNamedParameters(parser.Headers) Then
                Core.CoreParser.ExtractCurlyParameterNames(parser.Headers, parameterNames, defaultValues)
            End If

            ' The null-conditional yields Nothing for a missing body, which makes the test false.
            ' An "@" only at position 0 also does not trigger extraction.
            If parser.Body?.IndexOf("@"c) > 0 Then
                Core.CoreParser.ExtractAtParameterNames(parser.Body, parameterNames, defaultValues)
            End If

            If parser.SelectParser IsNot Nothing Then
                Core.CoreParser.ExtractAtParameterNames(parser.SelectParser.Where, parameterNames, defaultValues)
            End If
        End Sub

        Private Shared Sub RemoveSpecialParameters(ByVal parameterNames As IList(Of String))
            ' Only the first "$page" entry, compared case-insensitively, is removed. The loop
            ' exits right after RemoveAt, so the shifted indices are never visited.
            For index = 0 To parameterNames.Count - 1
                If String.Equals(parameterNames.Item(index), "$page", StringComparison.OrdinalIgnoreCase) Then
                    parameterNames.RemoveAt(index)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Extract actual (source) parameter values from the supplied actual non-HTTP source url and put them into the supplied key value collection.
        ''' </summary>
        Friend Shared Sub ExtractActualParameterValues(ByVal urlFormat As String, ByVal url As String, ByVal values As IDictionary(Of String, String))
            If values Is Nothing Then Throw New ArgumentNullException("values")

            ' Both the format and the concrete command must parse, or values is left unchanged.
            ' Each section of the concrete command is aligned with the same section of the format,
            ' so a "{name}" or "@name" in the format picks up the text at the matching spot in the
            ' actual command.
            Dim format_parser = New HttpCommand(urlFormat)
            If Not format_parser.Parsed Then Return

            Dim parser = New HttpCommand(url)
            If Not parser.Parsed Then Return

            If format_parser.SelectParser IsNot Nothing AndAlso parser.SelectParser IsNot Nothing Then Core.CoreParser.ExpandActualSelectFieldParameters(format_parser.SelectParser.Columns, parser.SelectParser.Columns, values, AddressOf Core.CoreParser.GetValue)

            If HasNamedParameters(format_parser.Url) Then
                Core.CoreParser.ExtractActualCurlyParameterValues(format_parser.Url, parser.Url, values, AddressOf Core.CoreParser.GetUnescapeDataString)
                ' Any value captured for "$page" from the URL is discarded, matching its removal
                ' from the name list.
                values.Remove("$page")
            Else
                'Query parameters can not be extracted automatically.
                Dim dummy As New List(Of String)
                ' Without curly names, the concrete query string's key=value pairs go straight
                ' into values, unescaped; the names land in a list that is then ignored.
                Core.CoreParser.ExtractRawParameters(parser.Query, dummy, values, New Char() {"&"c}, "="c, AddressOf Core.CoreParser.GetUnescapeDataString)
            End If

            If HasNamedParameters(format_parser.Parameters) Then Core.CoreParser.ExtractActualCurlyParameterValues(format_parser.Parameters, parser.Parameters, values, AddressOf Core.CoreParser.GetValue)
            If HasNamedParameters(format_parser.Headers) Then Core.CoreParser.ExtractActualCurlyParameterValues(format_parser.Headers, parser.Headers, values, AddressOf Core.CoreParser.GetValue)
            If format_parser.Body?.IndexOf("@"c) > 0 Then Core.CoreParser.ExtractActualParameterValues(format_parser.Body, parser.Body, values, AddressOf Core.CoreParser.GetValue, Core.CoreParser.AtParameterRegex)
            If format_parser.SelectParser IsNot Nothing AndAlso parser.SelectParser IsNot Nothing Then
                Core.CoreParser.ExtractActualParameterValues(format_parser.SelectParser.Where, parser.SelectParser.Where, values, AddressOf Core.CoreParser.GetValue, Core.CoreParser.AtParameterRegex)
            End If
        End Sub

        Friend Shared Function ExpandHttpQuery(ByVal url As String, ByVal values As IDictionary(Of String, Object)) As String
            Return ExpandHttpQuery(url, values, False)
        End Function

        ''' <summary>
        ''' Expand the supplied url by replacing the ‘{#columnName}’ token with the value of the column
        ''' </summary>
        Friend Shared Function ExpandHttpQuery(ByVal url As String, ByVal values As IDictionary(Of String, Object), ByVal skipAbsentValues As Boolean) As String
            If String.IsNullOrEmpty(url) Then Return Nothing

            Dim index As Integer = url.IndexOf(";"c)
            If index < 0 OrElse values Is Nothing Then Return Core.CoreParser.ExpandUrlCurlyParameters(url, values, AddressOf Core.CoreParser.GetEscapeDataString, skipAbsentValues)

            Return Core.CoreParser.ExpandUrlCurlyParameters(url.Substring(0, index), values, AddressOf Core.CoreParser.GetEscapeDataString, skipAbsentValues) &
                Core.CoreParser.ExpandUrlCurlyParameters(url.Substring(index), values, AddressOf Core.CoreParser.GetRawValue, skipAbsentValues)
        End Function

        ''' <summary>
        ''' Build a complete url query to be used to access the HTTPs.
        ''' </summary>
        Friend Shared Function BuildQuery(ByVal url As String, ByVal values As IDictionary(Of String, Object)) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            If values Is Nothing Then Return url

            'Completes an url request if the url is a HTTP command,
            Dim parser = New HttpCommand(url)
            If Not parser.Parsed Then Return url

            Dim select_fields As String = Nothing
            Dim value As Object = Nothing
            ' "$select_fields_quoted" holds a ready column list. It stands in for "*" in a SELECT,
            ' or wraps a plain command in a generated SELECT at the end.
            If values IsNot Nothing AndAlso values.TryGetValue("$select_fields_quoted", value) Then
                If value IsNot Nothing Then select_fields = value.ToString()
            End If

            Dim builder As New StringBuilder(url)
            Dim parameters As String

            'Build and replace parameters in url.
            If HasNamedParameters(parser.Url) Then
                ' Curly names in the URL take precedence; raw query values are substituted only
                ' when there are none.
                parameters = Core.CoreParser.ExpandUrlCurlyParameters(parser.Url, values, AddressOf Core.CoreParser.GetEscapeDataString, False)
                builder.Replace(parser.Url, parameters)
            ElseIf Not String.IsNullOrEmpty(parser.Query) Then
                parameters = Core.CoreParser.ExpandRawParameters(parser.Query, values, AddressOf Core.CoreParser.GetEscapeDataString, New Char() {"&"c}, "="c)
                builder.Replace(parser.Query, parameters)
            End If

            'Build and replace parameters in parameters part.
            If HasNamedParameters(parser.Parameters) Then
                parameters = Core.CoreParser.ExpandUrlCurlyParameters(parser.Parameters, values, AddressOf Core.CoreParser.GetRawValue, False)
                builder.Replace(parser.Parameters, parameters)
            End If

            'Build and replace parameters in headers part.
            If HasNamedParameters(parser.Headers) Then
                parameters = Core.CoreParser.ExpandUrlCurlyParameters(parser.Headers, values, AddressOf Core.CoreParser.GetRawValue, False)
                builder.Replace(parser.Headers, parameters)
            End If

            'Build and replace parameters in body part.
            If Not String.IsNullOrEmpty(parser.Body) Then
                ' A body starting with "{" or "[" is treated as JSON and its values are
                ' JSON-encoded; any other body gets raw values.
                Dim json As Boolean = parser.Body.Chars(0) = "{"c OrElse parser.Body.Chars(0) = "["c
                Dim encoder As Func(Of Object, String)

                If json Then
                    encoder = AddressOf Core.CoreParser.GetJsonValue
                Else
                    encoder = AddressOf Core.CoreParser.GetRawValue
                End If

                builder.Replace(parser.Body, Core.CoreParser.ExpandAtParameters(parser.Body, values, encoder))

                ' After JSON expansion, "[null]" becomes "[]" anywhere in the built text.
                If json Then builder.Replace("[null]", "[]")
            End If

            If parser.SelectParser IsNot Nothing Then
                ' select_part is everything before the HTTP message, that is, the SELECT column
                ' list. A quick scan for "*" or "@" after the first character gates the column
                ' walk. The walk sets all for a "*" column and specific for a column starting with
                ' "@", and stops once both are seen.
                Dim select_part As String = url.Substring(0, parser.MessageStart)
                Dim all As Boolean = select_part.IndexOf("*"c) > 0
                Dim specific As Boolean = select_part.IndexOf("@"c) > 0
                If all OrElse specific Then
                    all = False
                    specific = False
                    For Each column As String In parser.SelectParser.Columns
                        If String.Equals(column, "*", StringComparison.Ordinal) Then
                            all = True
                            If Not specific Then Continue For

                            Exit For
                        End If

                        If column.Chars(0) = "@"c Then specific = True
                    Next
                End If

                If all OrElse specific Then
                    ' With a "*" column and a field list, every "*" in the SELECT part becomes
                    ' that list. "@" names are then expanded as SQL values, and the result
                    ' replaces the original SELECT part.
                    If all AndAlso Not String.IsNullOrEmpty(select_fields) Then
                        parameters = select_part.Replace("*", select_fields)
                    Else
                        parameters = select_part
                    End If

                    parameters = Core.CoreParser.ExpandAtParameters(parameters, values, AddressOf Core.CoreParser.GetSqlValue)
                    builder.Replace(select_part, parameters)
                End If
            End If

            If parser.SelectParser IsNot Nothing Then
                If Not String.IsNullOrEmpty(parser.SelectParser.Where) Then
                    ' WHERE-clause "@" parameters are expanded with SQL value formatting.
                    parameters = Core.CoreParser.ExpandAtParameters(parser.SelectParser.Where, values, AddressOf Core.CoreParser.GetSqlValue)
                    builder.Replace(parser.SelectParser.Where, parameters)
                End If
            End If

            Dim select_string As String = builder.ToString
            If parser.SelectParser Is Nothing AndAlso Not String.IsNullOrEmpty(select_fields) Then select_string = "SELECT " & select_fields & " FROM [" & If(select_string.IndexOf("]") < 0, select_string, select_string.Replace("]", "]]")) & "]"

            Return select_string
        End Function

        ''' <summary>
        ''' Keys compare case-insensitively and values are the unescaped strings.
        ''' </summary>
        Friend Shared Function GetUrlRawObjectParameters(ByVal url As String) As IDictionary(Of String, Object)
            Dim result = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ExtractUrlRawParameters(url, result)
            Return result
        End Function

        Friend Shared Function GetUrlRawParameters(ByVal url As String) As IDictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ExtractUrlRawParameters(url, result)
            Return result
        End Function

        Private Shared Sub ExtractUrlRawParameters(Of T As Class)(ByVal url As String, ByVal values As IDictionary(Of String, T))
            If String.IsNullOrEmpty(url) Then Return

            Dim start_index As Integer = url.IndexOf("?"c)
            If start_index < 0 Then Return
            start_index += 1

            Dim end_index As Integer = url.IndexOf("#"c, start_index)
            Dim parameters As String = If(end_index < 0, url.Substring(start_index), url.Substring(start_index, end_index - start_index))

            Dim matches() As String = parameters.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
            For index As Integer = 0 To matches.Length - 1
                Dim match As String = matches(index)
                start_index = match.IndexOf("=")
                ' Pairs with no "=", an empty key or an empty value are skipped. A repeated key
                ' keeps its last value.
                If start_index <= 0 OrElse start_index >= match.Length - 1 Then Continue For

                ' The unescaped string is converted with TryCast, so for T of String or Object the
                ' string itself is stored.
                values(match.Substring(0, start_index)) = TryCast(Uri.UnescapeDataString(match.Substring(start_index + 1)), T)
            Next
        End Sub

        ''' <summary>
        ''' Adds, changes or removes one ";name=value" parser parameter on the URL line. It returns
        ''' the input unchanged when nothing would change. An empty value means removal, and
        ''' overwrite False keeps an existing value.
        ''' </summary>
        Friend Shared Function SetParserParameter(ByVal url As String, ByVal name As String, ByVal value As String, ByVal overwrite As Boolean) As String
            If String.IsNullOrEmpty(url) Then Return Nothing

            Dim parser_index As Integer = url.IndexOf(";"c)
            Dim name_index As Integer = -1
            If parser_index < 0 Then
                If String.IsNullOrEmpty(value) Then Return url
            Else
                name_index = url.IndexOf(name, parser_index, StringComparison.OrdinalIgnoreCase)
                If name_index > 0 AndAlso url.Chars(name_index - 1) = ";"c AndAlso name_index + name.Length < url.Length AndAlso url.Chars(name_index + name.Length) = "="c Then
                    If Not overwrite Then Return url

                    Dim value_end_index As Integer = url.IndexOfAny(New Char() {";"c, " "c}, name_index)
                    If value_end_index < 0 Then value_end_index = url.Length

                    Dim value_index As Integer = name_index + name.Length + 1
                    If String.Equals(url.Substring(value_index, value_end_index - value_index), value, StringComparison.Ordinal) Then Return url

                    If String.IsNullOrEmpty(value) Then
                        ' Removal starts one character earlier, so the leading ";" goes with the
                        ' pair.
                        Return url.Remove(name_index - 1, value_end_index - name_index + 1)
                    Else
                        Return url.Remove(value_index, value_end_index - value_index).Insert(value_index, value)
                    End If
                End If

                If name_index < 0 AndAlso String.IsNullOrEmpty(value) Then Return url
            End If

            Dim start_index As Integer = Core.CoreParser.GetUrlStartIndex(url)
            If start_index < 0 Then Return url
            ' When the URL does not start the text, as inside a SELECT, the command's
            ' URL-and-parameters text is updated by recursion and spliced back.
            If start_index > 0 Then
                Dim parser = New HttpCommand(url)
                If Not parser.Parsed Then Return url

                Dim updateUrl As String = SetParserParameter(parser.UrlAndParameters, name, value, overwrite)
                If Not String.Equals(parser.UrlAndParameters, updateUrl, StringComparison.Ordinal) Then Return url.Replace(parser.UrlAndParameters, updateUrl)
                Return url
            End If

            Dim end_index As Integer = Core.CoreParser.GetUrlLineEndIndex(url, 0)
            ' When the URL line has no ";" or the name is not found within it, the pair is
            ' inserted at the end of the URL line, before any following lines.
            If parser_index < 0 OrElse parser_index > end_index OrElse name_index < 0 OrElse name_index > end_index Then
                If String.IsNullOrEmpty(value) Then Return url

                Dim insertStr As String = If(String.IsNullOrEmpty(value), Nothing, ";" & name & "=" & value)

                If end_index = url.Length Then Return url & insertStr

                Return url.Insert(end_index, insertStr)
            End If

            'Replace the name value pairs.
            Dim update As String = url.Substring(parser_index, end_index - parser_index)
            Dim builder As New StringBuilder(update.Length)
            Dim pairs() As String = update.Split(New Char() {";"c}, StringSplitOptions.None)
            For Each pair As String In pairs
                If String.IsNullOrEmpty(pair) Then Continue For

                Dim values() As String = pair.Split(New Char() {"="c}, 2, StringSplitOptions.None)
                Dim key As String = values(0).Trim
                If String.Equals(key, name, StringComparison.OrdinalIgnoreCase) Then
                    If Not String.IsNullOrEmpty(value) Then
                        builder.Append(";"c)
                        builder.Append(name)
                        builder.Append("="c)
                        If overwrite OrElse values.Length < 2 Then
                            builder.Append(value)
                        Else
                            builder.Append(values(1).Trim())
                        End If
                    End If
                ElseIf values.Length > 1 AndAlso Not String.IsNullOrWhiteSpace(values(1)) Then
                    builder.Append(";"c)
                    builder.Append(key)
                    builder.Append("="c)
                    builder.Append(values(1).Trim())
                End If
            Next

            url = url.Replace(update, builder.ToString())
            Return url
        End Function
    End Class
End Namespace
