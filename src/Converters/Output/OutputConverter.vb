Imports Galtario.Data.Csv
Imports System.IO
Imports System.Text

Namespace Converters.Output

''' <summary>
''' Shared helpers that build a converter from OutputParameters, wrap finished text in a template,
''' and write the result to a file or to the console. GetConverter chooses and configures the
''' converter. WriteOutputText places text into a template and appends it through AppendAllText.
''' Every file write ends by stamping a last-write time rounded down to the second.
''' </summary>
Friend Class OutputConverter

    ''' <summary>
    ''' Copies the settings that every converter except the ToFiles one shares. outputFileName is
    ''' used only for the append test, and newLine comes from GetConverter's template check.
    ''' </summary>
    Private Shared Sub SetConverterParameters(c As DataReaderConverterBase,
                                              outputFileName As String,
                                              params As OutputParameters,
                                              newLine As String)
        ' The header is skipped when appending to an existing non-empty file, so it appears only
        ' once.
        c.SkipHeaderOutput = params.NoHeaders OrElse
                             (params.Append AndAlso
                              System.IO.File.Exists(outputFileName) AndAlso
                              New System.IO.FileInfo(outputFileName).Length > 0)
        ' The flag is inverted, so row numbers are written only when AddRowNum is set.
        c.SkipRowNumber = Not params.AddRowNum
        c.NoRound = params.NoRound
        c.Limit = params.Limit
        c.Offset = params.Offset
        c.OutputCulture = params.OutputCultureInfo
        c.NewLine = newLine
        c.IsSingleTask = params.IsSingleTask
        c.SetDateTimeFormat(params.DateTimeFormat)
        c.SetDateFormat(params.DateFormat)
        c.SetTimeFormat(params.TimeFormat)
    End Sub

    Friend Shared Function GetConverter(inputFileName As String, outputFileName As String, params As OutputParameters) As IDataReaderConverter

        ' This default is kept when no template is given or the template file does not exist.
        Dim newLine As String = Environment.NewLine
        ' Output uses the template's line endings, so inserted rows match the surrounding file.
        If Not String.IsNullOrEmpty(params.Template) AndAlso
           File.Exists(params.Template) Then
            ' The whole template is read only to find its line endings, and it is read without
            ' OutputEncoding.
            newLine = DetectNewLine(File.ReadAllText(params.Template))
        End If
        Dim c As IDataReaderConverter
        ' Auto has no converter of its own and is handled exactly like TXT.
        Select Case params.OutputDataFormat
            Case OutputDataFormat.Auto, OutputDataFormat.TXT
                Dim txtConverter As New DataReaderToTxtConverter()
                SetConverterParameters(txtConverter, outputFileName, params, newLine)
                c = txtConverter
            Case OutputDataFormat.CSV
                ' The CSV-only settings are set in the initializer, before the shared settings are
                ' applied.
                Dim csvConverter As New DataReaderToCsvConverter() With
                         {
                             .Separator = params.OutputSeparator,
                             .QuoteChar = params.QuoteChar,
                             .EscapeChar = params.EscapeChar,
                             .QuotedColumns = params.QuotedColumns
                         }
                SetConverterParameters(csvConverter, outputFileName, params, newLine)
                c = csvConverter
            Case OutputDataFormat.HTM, OutputDataFormat.XML
                ' One class serves both formats, and the constructor flag is True only for HTM.
                Dim xmlConverter As New DataReaderToXmlConverter(params.OutputDataFormat = OutputDataFormat.HTM) With
                         {
                             .XmlRoot = params.XmlRoot,
                             .XmlRow = params.XmlRow
                         }
                SetConverterParameters(xmlConverter, outputFileName, params, newLine)
                c = xmlConverter
            Case OutputDataFormat.JSON
                Dim jsonConverter As New DataReaderToJsonConverter()
                SetConverterParameters(jsonConverter, outputFileName, params, newLine)
                c = jsonConverter
            Case OutputDataFormat.ToFiles
                ' The output path is split into directory, file-name field and extension, e.g.
                ' "out\Name.txt" gives "out", "Name" and ".txt". ToFiles without a file name
                ' yields Nothing, and this converter gets none of the shared settings.
                If String.IsNullOrEmpty(outputFileName) Then Return Nothing
                c = New DataReaderToFileConverter() With
                    {
                        .Directory = System.IO.Path.GetDirectoryName(outputFileName),
                        .FileNameField = System.IO.Path.GetFileNameWithoutExtension(outputFileName),
                        .FileExtension = System.IO.Path.GetExtension(outputFileName),
                        .OutputEncoding = params.OutputEncoding
                    }
            Case Else
                ' Any format value without a case here throws, so a new OutputDataFormat member
                ' needs its own branch.
                Throw New NotImplementedException()
        End Select
        ' The Add values are resolved against the input file name and input encoding. They are
        ' attached to whichever converter was built, including the ToFiles one.
        Dim kv As IList(Of KeyValuePair(Of String, Object)) = CommandLineFunctions.GetParameterValues(params.Add, inputFileName, params.InputEncoding)
        ' The match ignores case, so an Add spec containing "filename" also turns on the decoding
        ' loop. Items are replaced in place, so kv has to be a writable list.
        If Not String.IsNullOrEmpty(params.Add) AndAlso
           params.Add.IndexOf("FileName", StringComparison.OrdinalIgnoreCase) >= 0 Then
            For i As Integer = 0 To kv.Count - 1
                Dim item As KeyValuePair(Of String, Object) = kv.Item(i)
                Dim txt As String = TryCast(item.Value, String)
                ' Decodes escaped slashes in added text values, e.g. "a%2Fb" becomes "a/b", but
                ' only when no slash is already present.
                If txt IsNot Nothing AndAlso
                   txt.IndexOf("%2F") >= 0 AndAlso
                   txt.IndexOfAny({"\"c, "/"c}) < 0 Then
                    kv.Item(i) = New KeyValuePair(Of String, Object)(item.Key, System.Uri.UnescapeDataString(txt))
                End If
            Next
        End If
        c.AddValues(kv)
        Return c
    End Function

    ''' <summary>
    ''' Formats the converted text according to OutputDataFormat, then appends it to fileName or
    ''' writes it to the console. ToFiles and unlisted formats return without writing anything.
    ''' </summary>
    Friend Shared Sub WriteOutputText(fileName As String, params As OutputParameters, text As String)
        Select Case params.OutputDataFormat
            Case OutputDataFormat.Auto, OutputDataFormat.TXT, OutputDataFormat.CSV, OutputDataFormat.JSON
                ' JSON defaults to the "{table}" placeholder. TXT and CSV use a template only when
                ' a placeholder is given.
                Dim placeHolder As String = If(params.PlaceHolder,
                                               If(params.OutputDataFormat = OutputDataFormat.JSON,
                                                 "table",
                                                 Nothing))
                If Not String.IsNullOrEmpty(params.Template) AndAlso
                   File.Exists(params.Template) AndAlso
                   Not String.IsNullOrEmpty(placeHolder) AndAlso
                   Not params.NoTemplate Then
                    Dim template As String
                    ' With no OutputEncoding, the template is read with default detection and its
                    ' charset is left alone. With an encoding, the template is decoded with it and
                    ' its HTML charset is set to the encoding's WebName, e.g. "utf-8".
                    If params.OutputEncoding Is Nothing Then
                        template = File.ReadAllText(params.Template)
                    Else
                        template = File.ReadAllText(params.Template, params.OutputEncoding)
                        template = DataReaderToXmlConverter.SetHtmlCharset(template, params.OutputEncoding.WebName)
                    End If
                    ' The wrapped result replaces text, so the append below writes the whole
                    ' template with the table inside.
                    text = DataReaderToXmlConverter.MakeHtml(template, params.Title, placeHolder, text)
                End If
            Case OutputDataFormat.HTM, OutputDataFormat.XML
                Dim template As String
                ' An existing HTM/XML output file becomes the template and is deleted, then
                ' rewritten below. Its placeholder was used up by the earlier run, so each new
                ' table lands before "</body>".
                If Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName) Then
                    If params.OutputEncoding Is Nothing Then
                        template = File.ReadAllText(fileName)
                    Else
                        template = File.ReadAllText(fileName, params.OutputEncoding)
                    End If
                    ' Deleting here turns the later append into a full rewrite, with the old
                    ' content carried inside the template.
                    File.Delete(fileName)
                Else
                    If params.NoTemplate Then
                        ' With NoTemplate, MakeHtml receives Nothing as its template.
                        template = Nothing
                    Else
                        ' Looks in the given template first, then the template files beside the
                        ' assembly, then the embedded defaults.
                        template = GetTemplate(params.Template, params.OutputDataFormat)
                        If params.OutputEncoding IsNot Nothing Then
                            template = DataReaderToXmlConverter.SetHtmlCharset(template, params.OutputEncoding.WebName)
                        End If
                    End If
                End If
                ' Unlike the TXT/CSV/JSON branch, params.PlaceHolder is passed unchanged here,
                ' even when it is Nothing.
                text = DataReaderToXmlConverter.MakeHtml(template, params.Title, params.PlaceHolder, text)
            Case OutputDataFormat.ToFiles
                Return
            Case Else
                Return
        End Select
        If Not String.IsNullOrEmpty(fileName) Then
            ' GetFullPath resolves a relative name against the current directory, so "out\a.htm"
            ' creates the "out" folder when it is missing.
            Dim dirName As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
            If Not String.IsNullOrEmpty(dirName) AndAlso Not Directory.Exists(dirName) Then
                Directory.CreateDirectory(dirName)
            End If
        End If
        ' Empty or invalid file names go to the console instead.
        AppendAllText(fileName, text, params.OutputEncoding)
    End Sub

    Private Shared Function DetectNewLine(content As String) As String
        ' Any CRLF gives CRLF, otherwise LF alone gives LF and CR alone gives CR. Text with no
        ' line breaks falls back to Environment.NewLine.
        If content.IndexOf(ControlChars.Lf) >= 0 Then
            ' Mixed text such as "a" & vbLf & "b" & vbCrLf & "c" gives vbCrLf, because one CRLF
            ' anywhere wins.
            If content.IndexOf(vbCrLf, StringComparison.Ordinal) >= 0 Then
                Return vbCrLf
            Else
                Return vbLf
            End If
        End If
        If content.IndexOf(ControlChars.Cr) >= 0 Then Return vbCr
        Return Environment.NewLine
    End Function

    ''' <summary>
    ''' Scans every manifest resource name. "DefaultTemplate.xml" must equal an entire manifest name
    ''' apart from case.
    ''' </summary>
    Private Shared Function GetResource(resourceName As String) As String
        Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim manifestResources() As String = a.GetManifestResourceNames()
        For Each rsName In manifestResources
            ' Matches the full manifest name ignoring case. Nothing is returned when no name
            ' matches.
            If String.Compare(resourceName, rsName, StringComparison.OrdinalIgnoreCase) = 0 Then
                ' Returning from inside Using still disposes the reader once ReadToEnd finishes.
                Using rs As StreamReader = New StreamReader(a.GetManifestResourceStream(rsName))
                    If rs IsNot Nothing Then
                        Return rs.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function GetTemplate(templateFileName As String, dataFormat As OutputDataFormat) As String

        If String.IsNullOrEmpty(templateFileName) OrElse
           Not File.Exists(templateFileName) Then
            ' A missing or unusable path is replaced by a lookup beside the assembly, which can
            ' itself yield Nothing.
            templateFileName = GetTemplateFileName(dataFormat)
        End If
        Dim template As String = Nothing
        If Not String.IsNullOrEmpty(templateFileName) Then
            template = File.ReadAllText(templateFileName)
        End If
        ' An empty template file counts as missing and falls through to the embedded resource.
        If String.IsNullOrEmpty(template) Then
            ' Only XML takes the .xml resource; HTM and every other format get the .htm one.
            If dataFormat = OutputDataFormat.XML Then
                template = GetResource("DefaultTemplate.xml")
            Else
                template = GetResource("DefaultTemplate.htm")
            End If
        End If
        Return template

    End Function

    Private Shared Function GetTemplateFileName(dataFormat As OutputDataFormat) As String

        ' Looks in the Resources folder beside the assembly, trying "TableTemplate" before
        ' "table-template".
        Dim dir As String = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) & "\Resources\"
        ' Uses the same format-to-extension rule as the embedded resource choice.
        Dim ext As String = If(dataFormat = OutputDataFormat.XML,
                               "xml",
                               "htm")
        Dim fileName As String = Path.Combine(dir, "TableTemplate." & ext)
        If File.Exists(fileName) Then Return fileName
        fileName = Path.Combine(dir, "table-template." & ext)
        If File.Exists(fileName) Then Return fileName
        Return Nothing

    End Function

    ''' <summary>
    ''' Sets the file's last-write time to the current local time, not the moment of writing,
    ''' truncated to whole seconds. An empty name does nothing.
    ''' </summary>
    Friend Shared Sub SetRoundedFileTime(fileName As String)
        If String.IsNullOrEmpty(fileName) Then Return
        Dim d As Date = DateTime.Now
        ' Drops sub-second ticks, e.g. 12:00:05.731 becomes 12:00:05.
        d = d.AddTicks(-(d.Ticks Mod TimeSpan.TicksPerSecond))
        File.SetLastWriteTime(fileName, d)
    End Sub

    ''' <summary>
    ''' Overwrites the file rather than appending. Only an empty name is sent to the console; unlike
    ''' AppendAllText, there is no check for invalid characters.
    ''' </summary>
    Friend Shared Sub WriteAllText(fileName As String, text As String, outputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            WriteAllTextToConsole(text, outputEncoding)
            Return
        End If
        If outputEncoding Is Nothing Then
            File.WriteAllText(fileName, text)
            SetRoundedFileTime(fileName)
        Else
            File.WriteAllText(fileName, text, outputEncoding)
            SetRoundedFileTime(fileName)
        End If
    End Sub

    Friend Shared Sub AppendAllText(fileName As String, text As String, outputEncoding As System.Text.Encoding)
        ' Invalid characters are checked in the whole path and again in its file-name part, e.g.
        ' "out\a?.txt" fails the second check on Windows and goes to the console.
        If String.IsNullOrEmpty(fileName) OrElse
           fileName.IndexOfAny(Path.GetInvalidPathChars()) >= 0 OrElse
           Path.GetFileName(fileName).IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            WriteAllTextToConsole(text, outputEncoding)
            Return
        End If

        ' With no encoding, File.AppendAllText writes UTF-8 without a byte order mark.
        If outputEncoding Is Nothing Then
            System.IO.File.AppendAllText(fileName, text)
            SetRoundedFileTime(fileName)
        Else
            System.IO.File.AppendAllText(fileName, text, outputEncoding)
            SetRoundedFileTime(fileName)
        End If
    End Sub

    ''' <summary>
    ''' Encodings are compared by CodePage, so two Encoding objects for the same code page do not
    ''' cause a switch.
    ''' </summary>
    Friend Shared Sub WriteAllTextToConsole(text As String, outputEncoding As System.Text.Encoding)
        ' The console encoding is switched only when it differs, and the Finally block restores it
        ' even if Write throws.
        If outputEncoding Is Nothing OrElse
           Console.OutputEncoding.CodePage = outputEncoding.CodePage Then
            Console.Write(text)
        Else
            ' The current console encoding is saved so the Finally block can put it back.
            Dim encodingB As System.Text.Encoding = Console.OutputEncoding
            Console.OutputEncoding = outputEncoding
            Try
                Console.Write(text)
            Finally
                Console.OutputEncoding = encodingB
            End Try
        End If
    End Sub

End Class

End Namespace
