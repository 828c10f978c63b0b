Namespace Converters.Parsers

    ''' <summary>
    ''' Reads input text into an array indexed (column, row), with the column names in row 0. The
    ''' parser is chosen from the parameters and the content, in this order:
    ''' <list type="number">
    ''' <item>empty text: no parser;</item>
    ''' <item>JSON (JsonHelper.IsJSON, callbacks included): ParserJson;</item>
    ''' <item>text starting with "&lt;!DOCTYPE html", "&lt;html" or "&lt;table" (any case), or
    ''' passing ParserHTML.IsHtml: ParserHTML;</item>
    ''' <item>XML (ParserXml.IsXML): ParserXml;</item>
    ''' <item>a non-empty "InputSeparator" parameter, or a comma, semicolon or tab separator in
    ''' the first line (ParserCsv.IsCSV): ParserCsv;</item>
    ''' <item>anything else: fixed-width text (ParserText), one column when no column shows.</item>
    ''' </list>
    ''' Each parser reads its own keys from the parameters (AddRowNum, RowNumBase, HasRowNum,
    ''' FirstRow and FirstRowHasNames for all; RootPath, SkippedNodes, KeptNodes and the like for
    ''' JSON and XML; InputSeparator and Unquote for CSV). Cleaning reads "InputDateFormat",
    ''' "StringFieldSet" and "NumberFieldSet".
    ''' </summary>
    Friend NotInheritable Class InputConverter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Parses the text and cleans the values. data is Nothing for empty text.
        ''' </summary>
        Friend Shared Sub GetTextData(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object), ByRef data As Object(,))
            Dim parser As IParser = Nothing
            GetTextData(text, parserParameters, data, parser, True)
        End Sub

        ''' <summary>
        ''' Parses the text with the parser chosen for it, which is returned. A CSV parser's quoted
        ''' columns are stored in the parameters as "QuotedColumns", which other parsers remove.
        ''' The values are cleaned when cleanData is set and the parser has not done it.
        ''' </summary>
        Friend Shared Sub GetTextData(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object), ByRef data As Object(,),
                                      ByRef parser As IParser, ByVal cleanData As Boolean)
            data = Nothing
            parser = GetParser(text, parserParameters)
            If parser Is Nothing Then
                Return
            End If

            Dim nextUrl As String = Nothing
            Try
                parser.ParseText(text, data, nextUrl)
            Catch ex As System.Xml.XmlException When TypeOf parser Is ParserXml
                ' Text that looked like XML but is not well-formed is mostly HTML.
                data = Nothing
                parser = New ParserHTML(parserParameters)
                parser.ParseText(text, data, nextUrl)
            End Try

            Dim quotedColumns As IList(Of String) = Nothing
            Dim csvParser As ParserCsv = TryCast(parser, ParserCsv)
            If csvParser IsNot Nothing Then
                quotedColumns = csvParser.QuotedColumns
            End If
            If parserParameters IsNot Nothing Then
                ' The parameters are shared by the tasks of a run, so a stale list is removed.
                If quotedColumns Is Nothing Then
                    parserParameters.Remove("QuotedColumns")
                Else
                    parserParameters("QuotedColumns") = quotedColumns
                End If
            End If

            If cleanData AndAlso Not parser.DataCleaned Then
                CleanArray(parserParameters, quotedColumns, data)
            End If
        End Sub

        ''' <summary>
        ''' Returns the parser for the text, made with the parameters, or Nothing for empty text.
        ''' See the class remarks for the order of the rules.
        ''' </summary>
        Friend Shared Function GetParser(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object)) As IParser
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If

            If ParserJson.IsJSON(text) Then
                Return New ParserJson(parserParameters)
            End If

            If StartsAsHtml(text) OrElse ParserHTML.IsHtml(text) Then
                Return New ParserHTML(parserParameters)
            End If

            If ParserXml.IsXML(text) Then
                Return New ParserXml(parserParameters)
            End If

            If ParserCsv.IsCSV(text, parserParameters) Then
                Return New ParserCsv(parserParameters)
            End If

            Return New ParserText(parserParameters)
        End Function

        ''' <summary>
        ''' Converts number and date columns in place. Quoted columns and the names in
        ''' "StringFieldSet" stay strings; the names in "NumberFieldSet" are read as numbers.
        ''' "InputDateFormat" picks among ambiguous date formats.
        ''' </summary>
        Friend Shared Sub CleanArray(ByVal parserParameters As IDictionary(Of String, Object), ByVal quotedColumns As IList(Of String), ByVal data As Object(,))
            If data Is Nothing Then
                Return
            End If

            Dim inputDateFormat As String = Nothing
            Dim stringColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim numberColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If parserParameters IsNot Nothing Then
                Dim value As Object = Nothing
                If parserParameters.TryGetValue("InputDateFormat", value) AndAlso value IsNot Nothing Then
                    inputDateFormat = CStr(value)
                End If
                If parserParameters.TryGetValue("StringFieldSet", value) AndAlso TypeOf value Is IEnumerable(Of String) Then
                    stringColumns.UnionWith(DirectCast(value, IEnumerable(Of String)))
                End If
                If parserParameters.TryGetValue("NumberFieldSet", value) AndAlso TypeOf value Is IEnumerable(Of String) Then
                    numberColumns.UnionWith(DirectCast(value, IEnumerable(Of String)))
                End If
            End If

            If quotedColumns IsNot Nothing Then
                For Each name As String In quotedColumns
                    If Not String.IsNullOrEmpty(name) Then
                        stringColumns.Add(name)
                    End If
                Next
            End If

            DataCleaner.CleanArray(data, inputDateFormat, stringColumns, numberColumns)
        End Sub

        ''' <summary>
        ''' Returns the encoding a text declares (an XML declaration, or an HTML meta charset near
        ''' its start), else UTF-8. UTF-8 is returned without a byte order mark.
        ''' </summary>
        Friend Shared Function DetectTextEncoding(ByVal text As String) As System.Text.Encoding
            Dim utf8 As New System.Text.UTF8Encoding(False)
            If String.IsNullOrEmpty(text) Then
                Return utf8
            End If

            ' Declarations sit in the head, so only the start of the text is searched.
            Dim head As String = If(text.Length > 4096, text.Substring(0, 4096), text)
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(head,
                "<\?xml[^>]*\bencoding\s*=\s*[""']([\w.:-]+)[""']|<meta[^>]*\bcharset\s*=\s*[""']?([\w.:-]+)",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then
                Dim name As String = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
                Try
                    Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding(name)
                    If e.CodePage <> utf8.CodePage Then
                        Return e
                    End If
                Catch ex As ArgumentException
                    ' An unknown name falls back to UTF-8.
                End Try
            End If
            Return utf8
        End Function

        ''' <summary>
        ''' Tells whether the text starts as an HTML page or table.
        ''' </summary>
        Private Shared Function StartsAsHtml(ByVal text As String) As Boolean
            Dim s As String = text.TrimStart()
            Return s.StartsWith("<!DOCTYPE html", StringComparison.OrdinalIgnoreCase) OrElse
                s.StartsWith("<html", StringComparison.OrdinalIgnoreCase) OrElse
                s.StartsWith("<table", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
