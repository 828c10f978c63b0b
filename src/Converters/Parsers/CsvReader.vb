Imports System.Text

Namespace Converters.Parsers

    ''' <summary>
    ''' A CSV tokenizer. ReadNext reports states one at a time, and a value can be read only while
    ''' the state is ColumnEnd.
    ''' </summary>
    Friend Class CsvReader

        ''' <summary>
        ''' Values are copied raw, with their quotes kept. A cell that reads as NULL comes back as
        ''' Nothing and is written empty.
        ''' </summary>
        Public Shared Function ConvertColumnSeparator(text As String, columnSeparator As Char, stringDelimiter As Char, newColumnSeparator As Char) As String

            Dim parser As New CsvReader(text, columnSeparator, stringDelimiter)
            Dim builder As New StringBuilder()
            Dim state As CsvReaderState = parser.ReadNext()
            Dim value As String = Nothing
            Do While state <> CsvReaderState.FileEnd
                Select Case state
                    Case CsvReaderState.ColumnEnd
                        parser.GetValue(value)
                        builder.Append(value)
                        builder.Append(newColumnSeparator)
                    Case CsvReaderState.RowEnd
                        ' Removes the separator that was appended after the row's last value.
                        builder.Remove(builder.Length - 1, 1)
                        builder.AppendLine()
                End Select
                state = parser.ReadNext()
            Loop
            Return builder.ToString()

        End Function

        ''' <summary>
        ''' Rows are rebuilt with AppendLine, so any line break other than Environment.NewLine, or
        ''' any NULL cell, makes this False.
        ''' </summary>
        Public Shared Function IsParsedTextTheSame(text As String, columnSeparator As Char, quoteChar As Char) As Boolean
            Return String.Equals(text, ConvertColumnSeparator(text, columnSeparator, quoteChar, columnSeparator), StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Counts rows by the line breaks found outside quotes, plus one for trailing text with no
        ''' final break. Example: "a,b\r\nc,d" gives 2. A doubled quote toggles twice, leaving the
        ''' quote state unchanged.
        ''' </summary>
        Public Shared Function GetRowCount(text As String, quoteChar As Char) As Integer

            If String.IsNullOrEmpty(text) Then Return 0
            Dim rowCount As Integer = 0
            Dim lastCrLfPos As Integer = 0
            Dim withinQuotes As Boolean = False
            Dim chars() As Char = {quoteChar, ControlChars.Cr, ControlChars.Lf}
            Dim pos As Integer = text.IndexOfAny(chars)
            Do While pos >= 0
                Select Case text.Substring(pos, 1)
                    Case CStr(quoteChar)
                        withinQuotes = Not withinQuotes
                    Case ControlChars.Cr, ControlChars.Lf
                        If Not withinQuotes Then
                            ' Any break directly after another one counts as the same row end, so
                            ' a run such as CRLF or a blank line (LF LF) adds only one row.
                            If lastCrLfPos = pos Then
                                ' It is the second character of a line break pair.
                                lastCrLfPos = pos + 1
                            Else
                                rowCount += 1
                                lastCrLfPos = pos + 1
                            End If
                        End If
                End Select
                pos = text.IndexOfAny(chars, pos + 1)
            Loop
            ' Check for last line after last CrLf.
            If lastCrLfPos < text.Length Then
                ' Characters after last CrLf.
                rowCount += 1
            End If
            Return rowCount

        End Function

        Private ReadOnly SourceText As String
        Private ReadOnly Separator As String
        Private ReadOnly ColumnSeparatorFirstChar As Char
        Private ReadOnly Delimiter As Char
        Private ReadOnly SearchChars As Char()
        Private Current As Integer = 0
        Private ReadOnly QuotedDelimiter As String
        Private OutputState As CsvReaderState
        Private CurrentState As CsvReaderState
        Private ColumnStart As Integer = 0
        Private ColumnEnd As Integer = -1

        ''' <summary>
        ''' With an empty separator, only quotes and line breaks are searched, so each line becomes
        ''' one column. Empty text starts in the FileEnd state.
        ''' </summary>
        Public Sub New(text As String, columnSeparator As String, stringDelimiter As Char)

            Me.SourceText = text
            Me.Separator = If(String.IsNullOrEmpty(columnSeparator), String.Empty, columnSeparator)
            Me.Delimiter = stringDelimiter
            ' A doubled delimiter stands for one literal delimiter inside a value.
            Me.QuotedDelimiter = CStr(stringDelimiter) & CStr(stringDelimiter)
            Me.ColumnSeparatorFirstChar = If(String.IsNullOrEmpty(columnSeparator), ControlChars.NullChar, columnSeparator(0))
            If String.IsNullOrEmpty(columnSeparator) Then
                Me.SearchChars = {stringDelimiter, ControlChars.Cr, ControlChars.Lf}
            Else
                Me.SearchChars = {Me.ColumnSeparatorFirstChar, stringDelimiter, ControlChars.Cr, ControlChars.Lf}
            End If
            If String.IsNullOrEmpty(text) Then
                Me.OutputState = CsvReaderState.FileEnd
            Else
                Me.OutputState = CsvReaderState.FileStart
            End If
            Me.CurrentState = Me.OutputState

        End Sub

        Public Function ReadNext() As CsvReaderState

            ' This relies on the numeric order of CsvReaderState. While OutputState is below
            ' CurrentState, it steps up one state per call, so one ParseNext result is reported as
            ' several states.
            If Me.OutputState < Me.CurrentState Then
                ' ColumnEnd needs to be followed by RowStart or ColumnStart.
                Me.OutputState += 1
            Else
                ParseNext()
                If Me.OutputState = CsvReaderState.ColumnEnd Then
                    Me.OutputState = CsvReaderState.ColumnStart
                ElseIf Me.CurrentState = CsvReaderState.FileEnd Then
                    Me.OutputState = CsvReaderState.FileEnd
                ElseIf Me.OutputState = CsvReaderState.RowEnd Then
                    Me.OutputState = CsvReaderState.RowStart
                Else
                    Me.OutputState = CsvReaderState.RowStart
                End If
            End If
            Return Me.OutputState

        End Function

        ''' <summary>
        ''' The value is trimmed, and a blank value becomes Nothing. A bare "" becomes Nothing but
        ''' still counts as quoted. Example: "a""b" gives a"b and returns True. Doubled delimiters
        ''' are also collapsed in unquoted values.
        ''' </summary>
        Public Function GetUnquotedValue(ByRef value As String) As Boolean
            Me.GetValue(value)
            Dim isQuoted As Boolean = False
            If value IsNot Nothing Then
                Dim temp As String = value.Trim()
                If temp = "" Then
                    ' Treat a space as NULL.
                    temp = Nothing
                ElseIf temp = Me.QuotedDelimiter Then
                    temp = Nothing
                    isQuoted = True
                ElseIf temp.Length >= 2 AndAlso temp.StartsWith(CStr(Me.Delimiter), StringComparison.Ordinal) AndAlso temp.EndsWith(CStr(Me.Delimiter), StringComparison.Ordinal) Then
                    temp = temp.Substring(1, temp.Length - 2)
                    ' "" => "
                    temp = temp.Replace(Me.QuotedDelimiter, CStr(Me.Delimiter))
                    isQuoted = True
                Else
                    temp = temp.Replace(Me.QuotedDelimiter, CStr(Me.Delimiter))
                End If
                value = temp
            End If
            Return isQuoted
        End Function

        Public Sub GetValue(ByRef value As String)
            ' Note that the value can be Nothing.
            If Me.OutputState = CsvReaderState.ColumnEnd Then
                ' An empty span gives Nothing, not an empty string. The value is not trimmed and
                ' keeps its quotes.
                If Me.ColumnStart >= Me.ColumnEnd Then
                    value = Nothing
                Else
                    value = Me.SourceText.Substring(Me.ColumnStart, Me.ColumnEnd - Me.ColumnStart)
                    If String.Equals(Trim(value), "NULL", StringComparison.OrdinalIgnoreCase) Then
                        ' Reading a value of "NULL" is intended to indicate a null database value, not an empty string.
                        value = Nothing
                    End If
                End If
            Else
                value = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Starts the next value after the previous separator. For a multi-character separator it
        ''' skips the full length: with "||" and ColumnEnd 5, the next value starts at 7.
        ''' </summary>
        Private Sub ParseNext()

            If Me.CurrentState = CsvReaderState.ColumnEnd AndAlso Me.Separator.Length > 1 Then
                Me.ColumnStart = Me.ColumnEnd + Me.Separator.Length
            Else
                Me.ColumnStart = Me.ColumnEnd + 1
            End If
            Dim pos As Integer = Me.SourceText.IndexOfAny(Me.SearchChars, Me.Current)
            ' The quote state resets on every call. A separator or line break inside quotes stays
            ' part of the value.
            Dim isWithinStringDelimiters As Boolean = False
            Do While pos >= 0
                Me.Current = pos + 1
                Dim theChar As Char = Me.SourceText(pos)
                If theChar = Me.ColumnSeparatorFirstChar Then
                    If Not isWithinStringDelimiters Then
                        ' For a multi-character separator, matching the first character is not
                        ' enough; the whole separator must match.
                        If Me.Separator.Length <= 1 OrElse pos <= Me.SourceText.Length - Me.Separator.Length AndAlso Me.SourceText.Substring(pos, Me.Separator.Length) = Me.Separator Then
                            ' We found the end of a column value.
                            Me.CurrentState = CsvReaderState.ColumnEnd
                            ' The value is the substring from ColumnStart to ColumnEnd.
                            Me.ColumnEnd = pos
                            ' If ColumnStart = ColumnEnd then the value is Nothing, which we treat as being different than the empty string.
                            Return
                        End If
                    End If
                ElseIf theChar = Me.Delimiter Then
                    ' Toggle the string delimiter found state.
                    isWithinStringDelimiters = Not isWithinStringDelimiters
                ElseIf theChar = ControlChars.Cr Then
                    If Not isWithinStringDelimiters Then
                        ' Windows uses CRLF at the end of each line, and Unix just LF, but Macs used CR,
                        ' so we accept any of the three as a Row Delimiter.
                        If Me.CurrentState <> CsvReaderState.RowEnd Then
                            ' Report the end of the previous row. We may or may not be at the end of a LF-CR as well.
                            Me.CurrentState = CsvReaderState.RowEnd
                            ' When the break is the LF of a CRLF pair, ColumnStart equals pos on
                            ' the following call. The else branch then skips it instead of
                            ' reporting an empty row.
                            Me.ColumnEnd = pos
                            ' The value is the substring from ColumnStart to ColumnEnd. It might be Nothing.
                            Return
                        ElseIf Me.ColumnStart + 1 <= pos Then
                            ' It is not an empty LF-CR line.
                            Me.CurrentState = CsvReaderState.RowEnd
                            Me.ColumnEnd = pos
                            ' The value is the substring after the LF. It might be Nothing.
                            Return
                        Else
                            ' Ignore multiple adjacent LFCR pairs and line separators.
                            Me.ColumnStart = pos + 1
                        End If
                    End If
                ElseIf theChar = ControlChars.Lf Then
                    If Not isWithinStringDelimiters Then
                        ' Windows uses CRLF at the end of each line, and Unix just LF, but Macs used CR,
                        ' so we accept any of the three as a Row Delimiter.
                        If Me.CurrentState <> CsvReaderState.RowEnd Then
                            ' Report the end of the previous row. We may or may not be at the end of a LF-CR as well.
                            Me.CurrentState = CsvReaderState.RowEnd
                            Me.ColumnEnd = pos
                            ' The value is the substring from ColumnStart to ColumnEnd. It might be Nothing.
                            Return
                        ElseIf Me.ColumnStart + 1 <= pos Then
                            ' It is not an empty LF-CR line.
                            Me.CurrentState = CsvReaderState.RowEnd
                            Me.ColumnEnd = pos
                            ' The value is the substring after the LF. It might be Nothing.
                            Return
                        Else
                            ' Ignore multiple adjacent LFCR pairs and line separators.
                            Me.ColumnStart = pos + 1
                        End If
                    End If
                End If
                pos = SourceText.IndexOfAny(Me.SearchChars, Me.Current)
            Loop

            ' Reached the end of the text.
            Me.ColumnEnd = SourceText.Length
            Me.CurrentState = CsvReaderState.FileEnd
            Return

        End Sub

    End Class

End Namespace
