' Generates text for loading delimited or fixed-width text files: non-XML bulk-copy format files,
' schema.ini sections, and T-SQL statements that read the file through OPENROWSET. MakeFmt and the
' file-name overloads first parse the input with CsvData, reading standard input when no file name
' is given; the overloads also apply an existing format file. They then pass field names, skipped
' columns and separators to overloads that only build strings. UpdateSchemaIni merges MakeIni's
' output into a schema.ini beside the source file, either keeping or replacing an existing section
' for that file.
Imports System.IO, System.Text, System.Globalization, System.Text.RegularExpressions

Namespace Converters.Parsers

    ''' <summary>
    ''' Holds only shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class FormatFiles
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sets Unquote to False so header cells keep their surrounding quotes, which MakeCsvFmt
        ''' needs to detect quoted columns. This writes into the caller's dictionary. Fixed-width
        ''' input goes to MakeFixedFmt; anything else goes to MakeCsvFmt with the detected line
        ''' separator.
        ''' </summary>
        Friend Shared Function MakeFmt(text As String, parserParameters As IDictionary(Of String, Object), nameCase As Boolean?) As String
            parserParameters("Unquote") = False
            Dim d As New CsvData(text, parserParameters)
            Dim csvLineSeparator As String = ParserCsv.GetLineSeparator(text)
            If d.IsFixedLength Then
                Return MakeFixedFmt(d.FixedLengthColumns, csvLineSeparator, nameCase)
            End If

            Return MakeCsvFmt(d.Data, d.ColumnSeparator, csvLineSeparator, nameCase)
        End Function

        ''' <summary>
        ''' arr is indexed (column, row), with row 0 holding the header names. A column counts as
        ''' quoted when its header or any later cell both starts and ends with a double quote.
        ''' Quotes are absorbed into terminators: each field's terminator is the separator, with an
        ''' escaped quote before it if this column is quoted and after it if the next one is.
        ''' </summary>
        Friend Shared Function MakeCsvFmt(arr(,) As Object, csvColumnSeparator As String, csvLineSeparator As String, nameCase As Boolean?) As String
            Dim quotedColumn(arr.GetLength(0) - 1) As Boolean
            For k As Integer = 0 To arr.GetLength(0) - 1
                quotedColumn(k) = False
                Dim sVal As String = TryCast(arr(k, 0), String)
                ' Strips the header's quotes in place, so the generated field name is written
                ' without them.
                If Not String.IsNullOrEmpty(sVal) AndAlso sVal(0) = Chr(34) AndAlso sVal(sVal.Length - 1) = Chr(34) Then arr(k, 0) = sVal.Substring(1, sVal.Length - 2) : quotedColumn(k) = True
                For v As Integer = 1 To arr.GetLength(1) - 1
                    sVal = TryCast(arr(k, v), String)
                    ' Exit For stops at the first quoted data cell, because one is enough to mark
                    ' the column.
                    If Not String.IsNullOrEmpty(sVal) AndAlso sVal(0) = Chr(34) AndAlso sVal(sVal.Length - 1) = Chr(34) Then quotedColumn(k) = True : Exit For
                Next
            Next

            Dim q As String = Chr(34)
            Dim fmt As New StringBuilder
            ' Writes the format-version line; the next line written is the field count.
            fmt.AppendLine("9.0")


            ' Each terminator is written already wrapped in double quotes, and inside it \" is an
            ' escaped quote. With separator "," the four values are "," then "\"," (closing quote,
            ' comma) then "\",\"" then ",\"" (comma, next column's opening quote).
            Dim cPlain As String = Chr(34) & csvColumnSeparator & Chr(34)
            Dim qcQuoted As String = Chr(34) & "\" & q & csvColumnSeparator & Chr(34)
            Dim qcqQuoted As String = Chr(34) & "\" & q & csvColumnSeparator & "\" & q & Chr(34)
            Dim cqQuoted As String = Chr(34) & csvColumnSeparator & "\" & q & Chr(34)

            ' i is the host field number and c the target column number. They differ by one once
            ' the FIRST_QUOTE field has been added.
            Dim i As Integer = 1
            Dim c As Integer = 1
            Dim x As String
            ' Only a quoted first column needs the extra leading field, so the count becomes
            ' columns plus one; for example, 3 columns give 4.
            If quotedColumn(0) Then
                x = Chr(34) & "\" & q & Chr(34)
                fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0}", arr.GetLength(0) + 1))
                ' Server column order 0 means this field is read but not loaded. With max length 0
                ' and terminator \", it consumes just the first column's opening quote.
                fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  0    {2,-8}     {3,-2}  {1,-30} """"", i, Chr(34) & "FIRST_QUOTE" & Chr(34), x, 0))
                i = i + 1
            Else
                fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0}", arr.GetLength(0)))
            End If

            ' Covers every column except the last, whose terminator is the row end and is built
            ' separately below.
            For k As Integer = 0 To arr.GetLength(0) - 2
                If quotedColumn(k) AndAlso quotedColumn(k + 1) Then
                    x = qcqQuoted
                ElseIf quotedColumn(k) Then
                    x = qcQuoted
                ElseIf quotedColumn(k + 1) Then
                    x = cqQuoted
                Else
                    x = cPlain
                End If
                ' When nameCase is Nothing the header case is kept; True upper-cases the name and
                ' False lower-cases it.
                Dim s As String = If(Not nameCase.HasValue, CType(arr(k, 0), String), If(nameCase, CType(arr(k, 0), String).ToUpper, CType(arr(k, 0), String).ToLower))
                fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"", i, Chr(34) & s & Chr(34), x, c))
                i = i + 1
                c = c + 1
            Next

            ' The row terminator is \r for a CR separator, \n for LF, and \r\n otherwise. It is
            ' preceded by \" when the last column is quoted; for example, a quoted last column
            ' with CRLF gives "\"\r\n".
            Dim l As String = Chr(34) & If(quotedColumn(arr.GetLength(0) - 1), "\" & q, "") & If(csvLineSeparator = vbCr, "\r", If(csvLineSeparator = vbLf, "\n", "\r\n")) & Chr(34)

            Dim u As String = If(Not nameCase.HasValue, CType(arr(arr.GetLength(0) - 1, 0), String), If(nameCase, CType(arr(arr.GetLength(0) - 1, 0), String).ToUpper, CType(arr(arr.GetLength(0) - 1, 0), String).ToLower))
            ' Like the other data fields, the last field is SQLCHAR with prefix length 0 and max
            ' length 255.
            fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"", i, Chr(34) & u & Chr(34), l, c))

            Return fmt.ToString
        End Function


        ''' <summary>
        ''' Field lengths come from column start offsets: each length is the next column's Start
        ''' minus its own, so starts 0, 10 and 25 give 10 and 15. All fields but the last use the
        ''' empty terminator "" and are read by length alone. The last field ends at the line
        ''' separator and gets its Length, but never less than 255; for example, 12 gives 255 and
        ''' 300 gives 300.
        ''' </summary>
        Friend Shared Function MakeFixedFmt(columns As IList(Of TextColumn), csvLineSeparator As String, nameCase As Boolean?) As String
            Dim fmt As New StringBuilder

            fmt.AppendLine("9.0")
            fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0}", columns.Count))
            Dim terminator As String = Chr(34) & Chr(34)

            For k As Integer = 0 To columns.Count - 1
                Dim l As Integer
                If k = columns.Count - 1 Then
                    terminator = Chr(34) & If(csvLineSeparator = vbCr, "\r", If(csvLineSeparator = vbLf, "\n", "\r\n")) & Chr(34)
                    l = If(columns(k).Length < 255, 255, columns(k).Length)
                Else
                    l = (columns(k + 1).Start - columns(k).Start)
                End If
                ' A name that is Nothing or empty skips the case change.
                Dim s As String = If(Not nameCase.HasValue OrElse String.IsNullOrEmpty(columns(k).Name), columns(k).Name, If(nameCase, columns(k).Name.ToUpper, columns(k).Name.ToLower))
                ' The host field number is reused as the server column order, so field k+1 loads
                ' into column k+1.
                fmt.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  {3,-3}  {2,-8}     {0,-2}  {1,-30} """"", k + 1, Chr(34) & s & Chr(34), terminator, l))
            Next
            Return fmt.ToString
        End Function


        ''' <summary>
        ''' Targets schema.ini in the source file's directory and passes overwrite False, so an
        ''' existing section for that file is left alone.
        ''' </summary>
        Friend Shared Sub UpdateSchemaIni(srcFileName As String, fmtFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?)
            If String.IsNullOrEmpty(srcFileName) Then Return
            Dim iniFileName As String = Path.Combine(Path.GetDirectoryName(srcFileName), "schema.ini")
            UpdateSchemaIni(srcFileName, fmtFileName, iniFileName, inputCodePage, inputSeparator, firstRow, firstRowHasNames, False)
        End Sub

        ''' <summary>
        ''' Reads the ini with the input encoding and looks for the section header [file name],
        ''' ignoring case. Without overwrite, finding the section returns immediately. With
        ''' overwrite, the section is replaced up to the next line break followed by '[', or to the
        ''' end of the text when none follows. A missing or blank ini becomes just the new section,
        ''' and an ini without the section gets it appended after a newline.
        ''' </summary>
        Friend Shared Sub UpdateSchemaIni(srcFileName As String, fmtFileName As String, iniFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?, overwrite As Boolean)
            If String.IsNullOrEmpty(srcFileName) OrElse Not File.Exists(srcFileName) Then Return

            Dim e As Encoding = System.Text.Encoding.GetEncoding(inputCodePage)

            Dim iniText As String = Nothing
            Dim iPos As Integer = -1
            Dim iEnd As Integer = -1
            If Not String.IsNullOrEmpty(iniFileName) AndAlso File.Exists(iniFileName) Then
                iniText = File.ReadAllText(iniFileName, e)
                If Not String.IsNullOrWhiteSpace(iniText) Then
                    Dim q As String = "[" & Path.GetFileName(srcFileName) & "]"
                    iPos = iniText.IndexOf(q, StringComparison.OrdinalIgnoreCase)
                    If iPos >= 0 AndAlso Not overwrite Then Return
                    If iPos >= 0 Then
                        ' The search starts after the header. iEnd lands on the next section's '['
                        ' so the line break before it is removed along with the old section.
                        Dim m As Match = New Regex("[\r\n]\[").Match(iniText, iPos + q.Length)
                        If m.Success Then iEnd = m.Index + 1
                    End If
                End If
            End If

            Dim t As String = MakeIni(srcFileName, fmtFileName, inputCodePage, inputSeparator, firstRow, firstRowHasNames)
            ' MakeIni returns Nothing when there are no field names, which leaves the ini
            ' untouched.
            If String.IsNullOrEmpty(t) Then Return
            If String.IsNullOrWhiteSpace(iniText) Then
                iniText = t
            ElseIf iPos < 0 Then
                iniText &= Environment.NewLine & t
            ElseIf iEnd < 0 Then
                iniText = iniText.Substring(0, iPos) & t
            Else
                ' For example, iPos 10 and iEnd 50 remove characters 10 to 49 and insert the new
                ' section at 10. The new section ends with a line break, so the next section still
                ' starts on its own line.
                iniText = iniText.Remove(iPos, iEnd - iPos).Insert(iPos, t)
            End If
            ' With no ini file name the merged text is written to the console instead of a file.
            If String.IsNullOrEmpty(iniFileName) Then
                Console.Write(iniText)
            Else
                File.WriteAllText(iniFileName, iniText, e)
            End If
        End Sub

        ''' <summary>
        ''' Parses the source and applies the format file. It then runs DataCleaner.CleanArray over
        ''' the data to fill typesList, which is read by field index. A ColumnSeparator of
        ''' vbNullChar marks fixed-width input, and in that case each column also gets a Width.
        ''' </summary>
        Friend Shared Function MakeIni(srcFileName As String, fmtFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?) As String
            Dim e As Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
            Dim s As String = ReadAllText(srcFileName, e)

            Dim prmDic As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From
                                                                {
                                                                  {"InputSeparator", inputSeparator},
                                                                  {"FirstRow", firstRow},
                                                                  {"firstRowHasNames", firstRowHasNames}
                                                                }

            Dim d As New CsvData(s, prmDic)
            d.ApplyFormatFile(fmtFileName, e)

            If d.FieldNames.Count = 0 Then Return Nothing

            Dim typesList As New List(Of InputColumn)
            DataCleaner.CleanArray(d.Data, Nothing, Nothing, Nothing, typesList)

            Dim fixedLength As Boolean = d.ColumnSeparator = vbNullChar

            Dim ini As New StringBuilder
            ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "[{0}]", Path.GetFileName(srcFileName)))
            ini.AppendLine(If(d.Parser.FirstRowHasNames.Value, "ColNameHeader=True", "ColNameHeader=False"))
            If fixedLength Then
                ini.AppendLine("Format=FixedLength")
            ElseIf d.ColumnSeparator = vbTab Then
                ini.AppendLine("Format=TabDelimited")
            ElseIf d.ColumnSeparator = "," Then
                ini.AppendLine("Format=CSVDelimited")
            Else
                ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Format=Delimited({0})", d.ColumnSeparator))
            End If
            ini.AppendLine("MaxScanRows=100")
            ' Writes OEM when the requested code page equals the console's input code page, and
            ' ANSI otherwise.
            ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "CharacterSet={0}", If(Console.InputEncoding.CodePage = inputCodePage, "OEM", "ANSI")))

            For i As Integer = 0 To d.FieldNames.Count - 1
                Dim sName As String = d.FieldNames(i)
                ' Quotes a name only when it has a space after its first character, because
                ' IndexOf must return a position greater than 0.
                If sName.IndexOf(" "c) > 0 Then sName = Chr(34) & sName & Chr(34)
                Dim sWidth As String = ""
                If fixedLength Then
                    Dim w As Integer
                    ' Widths follow the MakeFixedFmt rule: the distance to the next column's
                    ' start, or for the last column its Length raised to at least 255.
                    If i < d.FixedLengthColumns.Count - 1 Then
                        w = (d.FixedLengthColumns(i + 1).Start - d.FixedLengthColumns(i).Start)
                    ElseIf d.FixedLengthColumns(i).Length < 255 Then
                        w = 255
                    Else
                        w = d.FixedLengthColumns(i).Length
                    End If
                    sWidth = " Width " & w.ToString("G", CultureInfo.InvariantCulture)
                End If

                ' Number maps to Double, integer to Integer and boolean to Bit. Every other type
                ' becomes Text.
                Select Case typesList(i).DataType
                    Case DataType.NumberType
                        ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Double{2}", i + 1, sName, sWidth))
                    Case DataType.IntegerType
                        ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Integer{2}", i + 1, sName, sWidth))
                    Case DataType.DateTimeType
                        ' A date column with no detected format becomes Text. A one-character
                        ' format gives plain DateTime, and longer formats are cut down to their
                        ' date part by GetDateFormat.
                        If String.IsNullOrEmpty(typesList(i).DateFormat.Item2) Then
                            ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Text{2}", i + 1, sName, sWidth))
                        ElseIf typesList(i).DateFormat.Item2.Length = 1 Then
                            ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} DateTime{2}", i + 1, sName, sWidth))
                        Else
                            Dim s1 As String = GetDateFormat(typesList(i).DateFormat.Item2)
                            ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} DateTime({2}){3}", i + 1, sName, s1, sWidth))
                        End If
                    Case DataType.BooleanType
                        ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Bit{2}", i + 1, sName, sWidth))
                    Case Else
                        ini.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Text{2}", i + 1, sName, sWidth))
                End Select
            Next
            Return ini.ToString
        End Function

        ''' <summary>
        ''' Removes the time part of a date/time pattern by finding the first 'h' and 'y', ignoring
        ''' case. With no hour the pattern is returned unchanged, and with no year it falls back to
        ''' yyyy-MM-dd. When the hour follows the year, the text before the hour is kept, so
        ''' "dd.MM.yyyy HH:mm" gives "dd.MM.yyyy". Otherwise the text from the earlier of the year
        ''' and the first 'd' is kept, so "HH:mm dd/MM/yyyy" gives "dd/MM/yyyy".
        ''' </summary>
        Friend Shared Function GetDateFormat(dateFormat As String) As String
            Dim h As Integer = dateFormat.IndexOf("h", StringComparison.OrdinalIgnoreCase)
            If h < 0 Then Return dateFormat

            Dim y As Integer = dateFormat.IndexOf("y", StringComparison.OrdinalIgnoreCase)
            If y < 0 Then Return "yyyy-MM-dd"

            If h > y Then Return dateFormat.Substring(0, h).TrimEnd
            Dim dd As Integer = dateFormat.IndexOf("d", StringComparison.OrdinalIgnoreCase)
            If y < dd Then Return dateFormat.Substring(y).TrimStart
            Return dateFormat.Substring(dd).TrimStart
        End Function

        ''' <summary>
        ''' Parses the source and applies the format file to get field names and skipped columns.
        ''' FIRSTROW then follows whether the parser decided the first row holds names.
        ''' </summary>
        Friend Shared Function MakeBulk(srcFileName As String, fmtFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?, table As String, insertIdentity As Boolean, local As Boolean) As String
            Dim e As Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
            Dim s As String = ReadAllText(srcFileName, e)

            Dim prmDic As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From
                                                                {
                                                                  {"InputSeparator", inputSeparator},
                                                                  {"FirstRow", firstRow},
                                                                  {"firstRowHasNames", firstRowHasNames}
                                                                }

            Dim d As New CsvData(s, prmDic)
            d.ApplyFormatFile(fmtFileName, e)

            Return MakeBulk(srcFileName, fmtFileName, inputCodePage, d.FieldNames, d.SkippedColumns, table, insertIdentity, local, d.Parser.FirstRowHasNames.Value)
        End Function

        ''' <summary>
        ''' Builds an optional INSERT INTO table (...) around a SELECT over an inner SELECT from
        ''' OPENROWSET(BULK ...) with the format file. When insertIdentity is set it is wrapped in
        ''' SET IDENTITY_INSERT ON and OFF. Skipped columns are left out of all three column lists.
        ''' </summary>
        Friend Shared Function MakeBulk(srcFileName As String, fmtFileName As String, inputCodePage As Integer, columns As IList(Of String), skippedColumns As ISet(Of String), table As String, insertIdentity As Boolean, local As Boolean, firstRowHasNames As Boolean) As String
            If columns.Count = 0 Then Return Nothing
            Dim q As New StringBuilder

            Dim s As String
            If Not String.IsNullOrEmpty(table) Then
                If insertIdentity Then q.AppendLine(String.Format(CultureInfo.InvariantCulture, "SET IDENTITY_INSERT {0} ON;", table))
                q.Append("INSERT INTO ")
                q.AppendLine(table)

                s = "( "
                For i As Integer = 0 To columns.Count - 1
                    If skippedColumns.Contains(columns(i)) Then Continue For
                    ' Doubling ']' keeps names valid inside brackets, so a]b becomes [a]]b]. s
                    ' holds "( " and then ", ", so only the first listed column has no comma
                    ' before it.
                    q.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}[{0}]", columns(i).Replace("]", "]]"), s))
                    s = ", "
                Next
                q.AppendLine("    )")
            End If
            q.AppendLine("SELECT")
            s = ""
            For i As Integer = 0 To columns.Count - 1
                If skippedColumns.Contains(columns(i)) Then Continue For
                q.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}t.[{0}]", columns(i).Replace("]", "]]"), s))
                s = ", "
            Next

            q.AppendLine("FROM")
            q.AppendLine("    (")
            q.AppendLine("    SELECT")
            s = ""
            For i As Integer = 0 To columns.Count - 1
                If skippedColumns.Contains(columns(i)) Then Continue For
                q.AppendLine(String.Format(CultureInfo.InvariantCulture, "        {1}[{0}] AS [{0}]", columns(i).Replace("]", "]]"), s))
                s = ", "
            Next

            If Not String.IsNullOrEmpty(srcFileName) Then srcFileName = Path.GetFullPath(srcFileName)
            ' When no format file is named, the source path with a .fmt extension is used.
            fmtFileName = If(String.IsNullOrEmpty(fmtFileName), Path.ChangeExtension(srcFileName, ".fmt"), Path.GetFullPath(fmtFileName))
            ' local reduces both paths to bare file names, with no directory.
            If local Then
                srcFileName = Path.GetFileName(srcFileName)
                fmtFileName = Path.GetFileName(fmtFileName)
            End If
            q.AppendLine("    FROM")
            q.AppendLine("        OPENROWSET(")
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            BULK '{0}',", srcFileName))
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            FORMATFILE = '{0}',", fmtFileName))
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            CODEPAGE = '{0}',", inputCodePage))
            ' FIRSTROW 2 skips the header line when the first row holds names.
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            FIRSTROW = {0}) t", If(firstRowHasNames, 2, 1)))
            q.AppendLine("    ) t")
            If Not String.IsNullOrEmpty(table) Then
                If insertIdentity Then q.AppendLine(String.Format(CultureInfo.InvariantCulture, "SET IDENTITY_INSERT {0} OFF;", table))
            End If
            Return q.ToString
        End Function

        ''' <summary>
        ''' Parses the source and applies the format file, then passes the detected separator and
        ''' header decision to the string overload.
        ''' </summary>
        Friend Shared Function MakeAce(srcFileName As String, fmtFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?, table As String, insertIdentity As Boolean) As String
            Dim e As Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
            Dim s As String = ReadAllText(srcFileName, e)

            Dim prmDic As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From
                                                                {
                                                                  {"InputSeparator", inputSeparator},
                                                                  {"FirstRow", firstRow},
                                                                  {"firstRowHasNames", firstRowHasNames}
                                                                }

            Dim d As New CsvData(s, prmDic)
            d.ApplyFormatFile(fmtFileName, e)

            Return MakeAce(srcFileName, d.FieldNames, d.SkippedColumns, d.ColumnSeparator, d.Parser.FirstRowHasNames.Value, table, insertIdentity)
        End Function

        ''' <summary>
        ''' Uses the same statement shape as MakeBulk, but the innermost query goes through
        ''' OPENROWSET with a text provider. Database is set to the source file's directory, HDR
        ''' follows firstRowHasNames, Format comes from the separator, and the file name serves as
        ''' the table in the pass-through SELECT.
        ''' </summary>
        Friend Shared Function MakeAce(srcFileName As String, columns As IList(Of String), skippedColumns As ISet(Of String), columnSeparator As String, firstRowHasNames As Boolean, table As String, insertIdentity As Boolean) As String
            If columns.Count = 0 Then Return Nothing
            Dim q As New StringBuilder

            Dim s As String
            If Not String.IsNullOrEmpty(table) Then
                If insertIdentity Then q.AppendLine(String.Format(CultureInfo.InvariantCulture, "SET IDENTITY_INSERT {0} ON;", table))
                q.Append("INSERT INTO ")
                q.AppendLine(table)

                s = "( "
                For i As Integer = 0 To columns.Count - 1
                    If skippedColumns.Contains(columns(i)) Then Continue For
                    q.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}[{0}]", columns(i).Replace("]", "]]"), s))
                    s = ", "
                Next
                q.AppendLine("    )")
            End If
            q.AppendLine("SELECT")
            s = ""
            For i As Integer = 0 To columns.Count - 1
                If skippedColumns.Contains(columns(i)) Then Continue For
                q.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}t.[{0}]", columns(i).Replace("]", "]]"), s))
                s = ", "
            Next

            q.AppendLine("FROM")
            q.AppendLine("    (")
            q.AppendLine("    SELECT")
            s = ""
            For i As Integer = 0 To columns.Count - 1
                If skippedColumns.Contains(columns(i)) Then Continue For
                q.AppendLine(String.Format(CultureInfo.InvariantCulture, "        {1}[{0}] AS [{0}]", columns(i).Replace("]", "]]"), s))
                s = ", "
            Next

            q.AppendLine("    FROM")
            q.AppendLine("        OPENROWSET('MICROSOFT.ACE.OLEDB.12.0',")
            ' An empty source name is passed through unchanged as the Database value.
            Dim d As String = If(String.IsNullOrEmpty(srcFileName), srcFileName, Path.GetDirectoryName(Path.GetFullPath(srcFileName)))
            Dim h As String = If(firstRowHasNames, "YES", "NO")
            Dim f As String
            ' An empty or null-character separator means fixed width and a comma gives plain
            ' Delimited. Any other separator is written as Delimited(x), so ";" gives
            ' Delimited(;).
            If String.IsNullOrEmpty(columnSeparator) OrElse columnSeparator = vbNullChar Then
                f = "Fixed"
            ElseIf columnSeparator = vbTab Then
                f = "TabDelimited"
            ElseIf columnSeparator = "," Then
                f = "Delimited"
            Else
                f = "Delimited(" & columnSeparator & ")"
            End If
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            'Text;Database={0};HDR={1};Format={2}',", d, h, f))
            q.AppendLine(String.Format(CultureInfo.InvariantCulture, "            'SELECT * FROM [{0}]') t", Path.GetFileName(srcFileName)))
            q.AppendLine("    ) t")
            If Not String.IsNullOrEmpty(table) Then
                If insertIdentity Then q.AppendLine(String.Format(CultureInfo.InvariantCulture, "SET IDENTITY_INSERT {0} OFF;", table))
            End If
            Return q.ToString
        End Function

        ''' <summary>
        ''' Parses the source and applies the format file, then passes only the names and skipped
        ''' columns to the string overload.
        ''' </summary>
        Friend Shared Function MakeSelect(srcFileName As String, fmtFileName As String, inputCodePage As Integer, inputSeparator As String, firstRow As Integer, firstRowHasNames As Boolean?, table As String, quoteChar As String) As String
            Dim e As Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
            Dim s As String = ReadAllText(srcFileName, e)

            Dim prmDic As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From
                                                                {
                                                                  {"InputSeparator", inputSeparator},
                                                                  {"FirstRow", firstRow},
                                                                  {"firstRowHasNames", firstRowHasNames}
                                                                }

            Dim d As New CsvData(s, prmDic)
            d.ApplyFormatFile(fmtFileName, e)

            Return MakeSelect(srcFileName, d.FieldNames, d.SkippedColumns, table, quoteChar)
        End Function

        ''' <summary>
        ''' A quoteChar of "[" or "]" selects bracket quoting, with ']' doubled in names. Any other
        ''' value wraps names in that string unchanged, and Nothing leaves them bare while the
        ''' source file name is still bracketed. The FROM target is table unless it is Nothing;
        ''' after that comes the quoted source file name, and finally the literal word table.
        ''' </summary>
        Friend Shared Function MakeSelect(srcFileName As String, columns As IList(Of String), skippedColumns As ISet(Of String), table As String, quoteChar As String) As String
            If columns.Count = 0 Then Return Nothing
            Dim q As New StringBuilder

            Dim sTemplate As String
            Dim sTable As String

            Select Case quoteChar
                Case "[", "]"
                    sTemplate = "    {1}t.[{0}]"
                    sTable = If(table, If(Not String.IsNullOrEmpty(srcFileName), "[" & srcFileName & "]", "table"))
                Case Else
                    sTemplate = "    {1}t." & quoteChar & "{0}" & quoteChar
                    If quoteChar Is Nothing Then
                        sTable = If(table, If(Not String.IsNullOrEmpty(srcFileName), "[" & srcFileName & "]", "table"))
                    Else
                        sTable = If(table, If(Not String.IsNullOrEmpty(srcFileName), quoteChar & srcFileName & quoteChar, "table"))
                    End If
            End Select


            q.AppendLine("SELECT")
            Dim s As String = ""
            For col As Integer = 0 To columns.Count - 1
                If skippedColumns.Contains(columns(col)) Then Continue For
                q.AppendLine(String.Format(CultureInfo.InvariantCulture, sTemplate, If(quoteChar = "[" OrElse quoteChar = "]", columns(col).Replace("]", "]]"), columns(col)), s))
                s = ", "
            Next

            q.AppendLine("FROM")
            q.Append("    ")
            q.Append(sTable)
            q.AppendLine(" t")
            Return q.ToString
        End Function


        ''' <summary>
        ''' With no file name the text comes from standard input, so every parsing overload can read
        ''' piped data.
        ''' </summary>
        Private Shared Function ReadAllText(fileName As String, fileEncoding As Encoding) As String
            If String.IsNullOrEmpty(fileName) Then
                Return Console.In.ReadToEnd
            End If
            Return File.ReadAllText(fileName, fileEncoding)
        End Function

    End Class

End Namespace
