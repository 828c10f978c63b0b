' Turns a command-line argument or a task file into a list of CmdTask objects, each naming a URL,
' an input file, an output file or per-row command values. ReadPositionalTaskFile treats a bare
' argument as a URL, SELECT text, file, wildcard, directory or zip archive. It treats an
' "@"-prefixed argument as a task file and picks a headed-table or a whitespace-separated format
' by inspecting the first line. ReadOptionTaskFile always parses its file as a headed table. Both
' read through ReadAllText, which falls back to console input for an empty name and sets exit code
' 3 for a missing file.
Imports Galtario.Data
Imports Galtario.Data.Converters
Imports Galtario.Data.SqlHelper
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO

Namespace Global.Galtario.gsqlcmd
''' <summary>
''' Reads and parses a text (or stream) in GsqlCmd Task format.
''' </summary>
Friend NotInheritable Class CmdTaskReader

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' An empty name reads console input, and a missing or empty file yields an empty task list
    ''' rather than an exception.
    ''' </summary>
    Friend Shared Function ReadOptionTaskFile(fileName As String) As IList(Of CmdTask)
        Dim text = ReadAllText(fileName)

        If String.IsNullOrEmpty(text) Then
            Return Array.Empty(Of CmdTask)()
        End If
        Return GetTasksWithHeaders(text)

    End Function

    Friend Shared Function ReadPositionalTaskFile(fileName As String) As IList(Of CmdTask)

        If String.IsNullOrEmpty(fileName) Then
            ' read from Console Input
            Return {New CmdTask()}
        End If

        ' A name without "@" is the target itself. "@tasks.txt" means the tasks are listed inside
        ' tasks.txt.
        If Not fileName.StartsWith("@", StringComparison.Ordinal) Then
            Return GetPositionalParameterTask(fileName)
        End If

        ' A bare "@" leaves an empty name here, so ReadAllText reads the task text from console
        ' input.
        fileName = fileName.Substring(1)
        Dim text = ReadAllText(fileName)

        If String.IsNullOrEmpty(text) Then
            Return Array.Empty(Of CmdTask)()
        End If

        Dim firstLine = GetFirstLine(text)
        ' The substring test is only a prefilter, because the split below demands a whole token.
        ' "URLs;FileNames" passes the prefilter but still falls through to the simple format.
        If firstLine.IndexOf("URL", StringComparison.OrdinalIgnoreCase) >= 0 OrElse firstLine.IndexOf("FileName", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim colNames = firstLine.Split(New Char() {" "c, ";"c, ","c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            For Each colName In colNames
                If String.Equals(colName, "URL", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(colName, "FileName", StringComparison.OrdinalIgnoreCase) Then
                    ' read file content with header
                    Return GetTasksWithHeaders(text)
                End If
            Next colName
        End If

        'read file content without header
        Return GetSimpleTasks(text)

    End Function

    Private Shared Function GetPositionalParameterTask(fileName As String) As IList(Of CmdTask)

        ' A URL is recognised before any of the file-system checks run.
        If HttpParser.IsHttpCommand(fileName) Then
            'this is an Http path
            Return New CmdTask() {New CmdTask() With {.Url = fileName}}
        End If

        'if fileName includes invalid chars for a file name
        If fileName.IndexOfAny(Path.GetInvalidPathChars) >= 0 Then
            Return {New CmdTask()}
        End If

        ' SELECT text gets a default task instead of being treated as a path.
        If CmdTask.IsSelect(fileName) Then
            Return {New CmdTask()}
        End If

        ' GetFileList sets isFile to False only when it returns the name unexpanded from a
        ' trailing-backslash path whose directory is missing, or from a wildcard pattern with a
        ' long extension.
        Dim isFile As Boolean
        Dim fileList = GetFileList(fileName, isFile)

        ' This case keeps such an unexpanded name as one input. For example, "data?.json5" has
        ' extension ".json5" (6 chars > 4), so it is not searched and becomes a single task.
        If fileList.Count = 1 AndAlso Not isFile Then
            'the only file with extension
            Dim t = New CmdTask() With {
                    .InputFileName = fileName
                }
            Return {t}
        End If

        If fileList.Count = 0 Then
            ' When nothing matched, a name containing both braces is kept as a single input name.
            ' Any other name without matches produces an empty list.
            If fileName.IndexOf("{"c) >= 0 AndAlso
                fileName.IndexOf("}"c) > 0 Then
                Dim t As CmdTask = New CmdTask() With {
                    .InputFileName = fileName
                }
                Return {t}
            End If
        End If

        Dim list = New List(Of CmdTask)()
        For Each fn In fileList
            ' Each zip archive expands into one task per archive entry instead of one task for the
            ' archive.
            If String.Equals(IO.Path.GetExtension(fn), ".zip", StringComparison.OrdinalIgnoreCase) Then
                'add zip content
                AddZipFiles(fn, list)
            Else
                'add file
                Dim t = New CmdTask() With {
                    .InputFileName = fn
                }
                list.Add(t)
            End If

        Next fn

        Return list

    End Function

    Private Shared Sub AddZipFiles(fileName As String, list As IList(Of CmdTask))
        ' InputFileName receives the entry's path inside the archive, and ZipFileName the archive,
        ' for every entry that Entries returns.
        Using zip = System.IO.Compression.ZipFile.OpenRead(fileName)
            For Each entry In zip.Entries
                Dim t As New CmdTask() With {
                            .InputFileName = entry.FullName,
                            .ZipFileName = fileName
                        }
                list.Add(t)
            Next entry
        End Using
    End Sub

    Friend Shared Function GetFileList(fileName As String) As List(Of String)
        Dim isFile As Boolean
        Return GetFileList(fileName, isFile)
    End Function

    ''' <summary>
    ''' Existing files, directories, trailing-backslash directories and wildcard patterns become
    ''' sorted lists of full paths. Names that cannot be expanded come back unchanged as one item.
    ''' </summary>
    Private Shared Function GetFileList(fileName As String, ByRef isFile As Boolean) As List(Of String)
        isFile = False
        If String.IsNullOrEmpty(fileName) Then
            ' New String(0) {} is a one-element array holding Nothing, so the list has Count 1
            ' with a null item, not zero items.
            Return New List(Of String)(New String(0) {})
        End If

        'if fileName includes invalid chars for a file name
        If fileName.IndexOfAny(Path.GetInvalidPathChars) >= 0 Then
            Return New List(Of String)({fileName})
        End If

        Dim dirPath As String
        Dim searchPattern As String
        ' A trailing backslash forces a directory listing. If that directory is missing, the name
        ' is returned as is with isFile False.
        If fileName.EndsWith("\") Then
            dirPath = fileName.Substring(0, fileName.Length - 1)
            searchPattern = "*.*"
            If Not Directory.Exists(dirPath) Then
                Return New List(Of String)({fileName})
            End If
        ElseIf File.Exists(fileName) Then
            isFile = True
            Return New List(Of String)({fileName})
        ElseIf Directory.Exists(fileName) Then
            dirPath = fileName
            searchPattern = "*.*"
        Else
            ' A nonexistent name without wildcards is still returned as one file name.
            If fileName.IndexOfAny({"*"c, "?"c}) < 0 Then
                isFile = True
                Return New List(Of String)({fileName})
            End If
            dirPath = Path.GetDirectoryName(fileName)
            searchPattern = Path.GetFileName(fileName)
            ' Patterns shaped like "*.x", "*…" or "x.*" are always searched. Any other pattern
            ' whose extension, dot included, is longer than 4 chars is returned unexpanded.
            If searchPattern.IndexOf("*.", StringComparison.Ordinal) <= 0 AndAlso
                 Not searchPattern.StartsWith("*", StringComparison.Ordinal) AndAlso
                 Not searchPattern.EndsWith(".*", StringComparison.Ordinal) Then
                Dim ext = IO.Path.GetExtension(searchPattern)
                If Not String.IsNullOrEmpty(ext) AndAlso ext.Length > 4 Then
                    Return New List(Of String)({fileName})
                End If
            End If
            ' A pattern without a directory part, such as "*.sql", is searched in the current
            ' directory.
            If String.IsNullOrEmpty(dirPath) Then
                dirPath = Environment.CurrentDirectory
            End If
        End If

        isFile = True
        Dim di = New DirectoryInfo(dirPath)
        Dim itemList = New List(Of String)()
        ' Only the top level of the directory is listed, and hidden or system files are skipped.
        ' GetFiles throws if dirPath does not exist.
        For Each fi In di.GetFiles(searchPattern)
            Dim attr = fi.Attributes
            If (attr And FileAttributes.Hidden) <> FileAttributes.Hidden AndAlso (attr And FileAttributes.System) <> FileAttributes.System Then
                itemList.Add(fi.FullName)
            End If
        Next fi

        ' Sorting with the default string comparer makes task order independent of file-system
        ' enumeration order.
        itemList.Sort()

        Return itemList

    End Function

    ''' <summary>
    ''' Columns named URL, filename, csvfilename, postData, add and pages map to CmdTask properties,
    ''' and the remaining columns become CommandValues entries keyed by column name. A missing
    ''' column is marked with index -1 and then skipped.
    ''' </summary>
    Private Shared Function GetTasksWithHeaders(text As String) As IList(Of CmdTask)
        Dim dt = New Parsers.TaskFile(Nothing, text)

        Dim urlIndex As Integer
        If Not dt.Columns.TryGetValue("URL", urlIndex) Then
            urlIndex = -1
        End If

        Dim tgtIndex As Integer
        If Not dt.Columns.TryGetValue("filename", tgtIndex) Then
            tgtIndex = -1
        End If

        Dim outputIndex As Integer
        If Not dt.Columns.TryGetValue("csvfilename", outputIndex) Then
            outputIndex = -1
        End If

        Dim postDataIndex As Integer
        If Not dt.Columns.TryGetValue("postData", postDataIndex) Then
            postDataIndex = -1
        End If

        Dim addIndex As Integer
        If Not dt.Columns.TryGetValue("add", addIndex) Then
            addIndex = -1
        End If

        Dim pagesIndex As Integer
        If Not dt.Columns.TryGetValue("pages", pagesIndex) Then
            pagesIndex = -1
        End If

        ' postData is not excluded here, so its value lands in CommandValues as well as in
        ' PostData.
        Dim commandColumnList = New List(Of KeyValuePair(Of String, Integer))()
        For Each pair In dt.Columns
            If pair.Value <> urlIndex AndAlso
               pair.Value <> tgtIndex AndAlso
               pair.Value <> outputIndex AndAlso
               pair.Value <> addIndex AndAlso
               pair.Value <> pagesIndex Then
                commandColumnList.Add(New KeyValuePair(Of String, Integer)(pair.Key, pair.Value))
            End If
        Next pair
        Dim list = New List(Of CmdTask)()
        For rowIndex As Integer = 0 To dt.RowCount - 1 Step 1
            Dim t As New CmdTask()
            For Each pair In commandColumnList
                t.CommandValues(pair.Key) = dt(rowIndex, pair.Value)
            Next pair
            If urlIndex >= 0 Then
                t.Url = dt.StringValue(rowIndex, urlIndex)
            End If
            If tgtIndex >= 0 Then
                ' With a URL column and no csvfilename column, filename is the download target.
                ' Otherwise it names the input file.
                If outputIndex < 0 AndAlso urlIndex >= 0 Then
                    t.OutputFileName = dt.StringValue(rowIndex, tgtIndex)
                Else
                    t.InputFileName = dt.StringValue(rowIndex, tgtIndex)
                End If
            End If
            ' A csvfilename column always supplies the output name.
            If outputIndex >= 0 Then
                t.OutputFileName = dt.StringValue(rowIndex, outputIndex)
            End If
            If postDataIndex >= 0 Then
                t.PostData = dt.StringValue(rowIndex, postDataIndex)
            End If
            If addIndex >= 0 Then
                t.Add = dt.StringValue(rowIndex, addIndex)
            End If
            If pagesIndex >= 0 Then
                ' Pages is read through IntegerValue, unlike the string properties.
                t.Pages = dt.IntegerValue(rowIndex, pagesIndex)
            End If
            list.Add(t)
        Next rowIndex

        Return list

    End Function

    Private Shared Function GetSimpleTasks(text As String) As IList(Of CmdTask)
        Dim delimiters = New Char() {" "c, ControlChars.Tab}

        ' The line ending is taken from the first break only and then used to split every line, so
        ' "a\nb" splits on Lf, "a\r\nb" on CrLf and a lone Cr on Cr.
        Dim endLineIndex = text.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
        ' CrLf is used when the text has no line break, and then the whole text is one line.
        Dim eol = ControlChars.CrLf
        If endLineIndex >= 0 Then
            If text.Chars(endLineIndex) = ControlChars.Lf Then
                eol = ControlChars.Lf
            ElseIf endLineIndex + 1 = text.Length OrElse text.Chars(endLineIndex + 1) <> ControlChars.Lf Then
                eol = ControlChars.Cr
            End If
        End If

        Dim list = New List(Of CmdTask)()
        Dim offset = 0
        Do
            ' Once no further separator is found, the last line runs to the end of the text.
            If endLineIndex < 0 Then
                endLineIndex = text.Length
            End If
            Dim line = text.Substring(offset, endLineIndex - offset)
            If Not String.IsNullOrEmpty(line) Then
                Dim words = line.Split(delimiters, StringSplitOptions.RemoveEmptyEntries)
                If words.Length > 0 Then
                    Dim t As CmdTask = New CmdTask()
                    ' A URL line takes "url out" or "url in out". An ordinary line takes "in
                    ' [out]". Words beyond these counts are ignored, and a URL line with four or
                    ' more words sets only the URL.
                    If HttpParser.StartsAsUrl(words(0)) Then
                        t.Url = words(0)
                        If words.Length = 2 Then
                            t.OutputFileName = words(1)
                        ElseIf words.Length = 3 Then
                            t.InputFileName = words(1)
                            t.OutputFileName = words(2)
                        End If
                    Else
                        t.InputFileName = words(0)
                        If words.Length > 1 Then
                            t.OutputFileName = words(1)
                        End If
                    End If
                    list.Add(t)
                End If
            End If
            ' The offset skips the whole separator, so a trailing line break ends the loop without
            ' an empty extra line.
            offset = endLineIndex + eol.Length
            If offset >= text.Length Then
                Exit Do
            End If
            ' Searching for the separator detected at the start means every line must use that
            ' same ending.
            endLineIndex = text.IndexOf(eol, offset, StringComparison.Ordinal)
        Loop
        Return list
    End Function

    ''' <summary>
    ''' Callers test the result with String.IsNullOrEmpty, so Nothing for a missing file is handled
    ''' the same way as an empty file.
    ''' </summary>
    Private Shared Function ReadAllText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Console.In.ReadToEnd()
        End If

        If Not File.Exists(fileName) Then
            ' The missing-file message is printed to standard output, and exit code 3 is left set
            ' for when the program ends.
            Console.WriteLine(My.Resources.Resources.NotFound, fileName)
            Environment.ExitCode = 3
            Return Nothing
        End If

        Return File.ReadAllText(fileName)

    End Function

    ''' <summary>
    ''' Returns the text up to the first Cr or Lf, or the whole text when it has no line break.
    ''' </summary>
    Private Shared Function GetFirstLine(text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If
        Dim pos = text.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
        If pos < 0 Then
            Return text
        End If
        Return text.Substring(0, pos)
    End Function

End Class
End Namespace
