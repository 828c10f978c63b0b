' Writes the rows of an IDataSource as either an HTML table or plain XML elements and appends the
' text to the inherited Result. DoConvertDataReader builds the opening and closing tags for the
' chosen mode and lets the base class work out the output columns and formats. It then skips
' Offset rows and writes up to Limit rows into a StringBuilder. The string and binary overrides
' send text through StringFunction, which DoConvertDataReader sets to HTML or XML escaping, so
' they rely on that method having started first. MakeHtml and SetHtmlCharset are standalone
' helpers: one places the produced table into a page template, the other rewrites its declared
' charset.
Namespace Converters.Output

Friend Class DataReaderToXmlConverter
    Inherits DataReaderConverterBase

    Private ReadOnly _IsHtml As Boolean

    Public ReadOnly Property IsHtml As Boolean
        Get
            Return _IsHtml
        End Get
    End Property

    ''' <summary>Table tag in Html file, used if <see cref="IsHtml"/> is true, default value is "table".</summary>
    Public Property TableTag As String = "table"

    ''' <summary>Row tag in Html file, used if <see cref="IsHtml"/> is true, default value is "tr".</summary>
    Public Property TrTag As String = "tr"

    ''' <summary>Header cell tag in Html file, used if <see cref="IsHtml"/> is true, default value is "th".</summary>
    Public Property ThTag As String = "th"

    ''' <summary>Data cell tag in Html file, used if <see cref="IsHtml"/> is true, default value is "td".</summary>
    Public Property TdTag As String = "td"

    Public Property XmlRoot As String = "table"

    Public Property XmlRow As String = "row"

    Friend Sub New(htmlOutput As Boolean)
        _IsHtml = htmlOutput
        ' In XML mode, dates and times use quoted literal separators, giving ISO 8601 style text
        ' regardless of culture; HTML mode keeps the inherited formats.
        If Not htmlOutput Then
            DefaultDateTimeFormat = "yyyy'-'MM'-'dd'T'HH':'mm':'ss"
            DefaultDateFormat = "yyyy'-'MM'-'dd"
            DefaultTimeFormat = "HH':'mm':'ss"
        End If
    End Sub

    Private StringFunction As Func(Of String, String)

    Private Protected Overrides Sub DoConvertDataReader(reader As IDataSource)
        Dim start As String
        Dim last As String
        Dim tr0 As String
        Dim trL As String
        If IsHtml Then
            StringFunction = AddressOf GetHtmlStringValue
            start = $"<{TableTag}>" & NewLine
            last = $"</{TableTag}>" & NewLine
            tr0 = $"<{TrTag}>"
            trL = $"</{TrTag}>"
        Else
            StringFunction = AddressOf GetXmlStringValue
            ' An empty XmlRoot or XmlRow leaves the matching tags as Nothing, and appending
            ' Nothing to the StringBuilder writes nothing, so the root or the per-row wrapper can
            ' be omitted.
            If String.IsNullOrEmpty(XmlRoot) Then
                start = Nothing
                last = Nothing
            Else
                start = $"<{XmlRoot}>" & NewLine
                last = $"</{XmlRoot}>" & NewLine
            End If
            If String.IsNullOrEmpty(XmlRow) Then
                tr0 = Nothing
                trL = Nothing
            Else
                tr0 = $"<{XmlRow}>"
                trL = $"</{XmlRow}>"
            End If
        End If
        CalculateOutputColumns(reader)
        CalculateOutputFormats(reader, Nothing)
        Dim n As Integer = OutputColumns.Count
        Dim td0 As String = $"<{TdTag}>"
        Dim tdL As String = $"</{TdTag}>"
        Dim tdR As String = If(IsHtml, $"<{TdTag} class=""r"">", Nothing)
        Dim tn0 As String = td0
        Dim tnL As String = tdL
        Dim rowNumTag As String = RowNumName
        If Not String.IsNullOrEmpty(RowNumName) Then
            ' Encodes into a local copy, so the RowNumName property keeps the name as given.
            rowNumTag = If(IsHtml, System.Net.WebUtility.HtmlEncode(RowNumName), System.Xml.XmlConvert.EncodeName(RowNumName))
        End If
        ' In XML the row number becomes its own element named after the encoded RowNumName; in
        ' HTML it is written as an ordinary data cell.
        If Not IsHtml Then
            tn0 = $"<{rowNumTag}>"
            tnL = $"</{rowNumTag}>"
        End If

        Dim value As Object = Nothing
        Dim txt As String = Nothing
        Dim td0C(n - 1) As String
        Dim tdLC(n - 1) As String
        If IsHtml Then
            For c As Integer = 0 To n - 1
                td0C(c) = td0
                tdLC(c) = tdL
            Next
        Else
            ' XML column elements are named after the alias passed through XmlConvert.EncodeName,
            ' so a column aliased Unit Price becomes the element Unit_x0020_Price.
            For c As Integer = 0 To n - 1
                Dim cName As String = System.Xml.XmlConvert.EncodeName(OutputColumns(c).AliasColumnName)
                td0C(c) = $"<{cName}>"
                tdLC(c) = $"</{cName}>"
            Next
        End If

        ' Prepare whole data
        Dim builder As New System.Text.StringBuilder
        builder.Append(start)

        ' Output header
        If IsHtml AndAlso Not SkipHeaderOutput Then
            builder.Append(tr0)
            Dim th0 As String = $"<{ThTag}>"
            Dim thL As String = $"</{ThTag}>"
            For c As Integer = 0 To n - 1
                builder.Append(th0)
                builder.Append(System.Net.WebUtility.HtmlEncode(OutputColumns(c).AliasColumnName))
                builder.Append(thL)
            Next
            builder.Append(trL)
            builder.Append(NewLine)
        End If

        ' Calculate maximum of data row number considering Offset and Limit
        Dim maxRowNumber As Integer = If(Limit > 0, Limit + 1, Integer.MaxValue - 1)

        ' Set offset
        RowNumber = 0
        For r As Integer = 0 To Offset - 1
            If Not reader.Read() Then
                Exit For
            End If
        Next

        ' Start output
        While reader.Read()
            RowNumber += 1
            If RowNumber = maxRowNumber Then
                Exit While
            End If
            builder.Append(tr0)
            If Not SkipRowNumber Then
                builder.Append(tn0)
                builder.Append(RowNumber)
                builder.Append(tnL)
            End If

            For c As Integer = 0 To n - 1
                Dim oColumn As OutputColumn = OutputColumns(c)
                value = GetReaderValue(reader, oColumn)
                ' The first non-null value of each column fixes its format once, and later rows
                ' reuse that FormatType.
                If value IsNot Nothing AndAlso Not oColumn.FormatDetected Then
                    oColumn.FormatDetected = True
                    If DetectDatesInStrings Then
                        oColumn.FormatType = DetectActualStringFormat(value, oColumn.FormatType)
                    End If
                End If
                Dim alignRight As Boolean
                txt = GetValue(value, oColumn, alignRight)
                ' Only HTML switches to the right-aligned cell with class r; XML keeps the column
                ' element whatever the alignment.
                builder.Append(If(alignRight AndAlso IsHtml, tdR, td0C(c)))
                builder.Append(txt)
                builder.Append(tdLC(c))
            Next

            builder.Append(trL)
            builder.Append(NewLine)
        End While
        builder.Append(last)

        ' Check if data appears to be not a table fragment
        If n = 1 AndAlso RowNumber = 1 Then
            If value Is Nothing Then
                Return
            End If
            Dim txt1 As String = TryCast(value, String)
            If txt1 IsNot Nothing Then
                If txt1.TrimStart().StartsWith("?", StringComparison.Ordinal) OrElse txt1.TrimStart().StartsWith("<", StringComparison.Ordinal) Then
                    Result &= txt1
                    Return
                End If
            End If
        End If

        ' Append data generated
        Result &= builder.ToString
    End Sub

    ''' <summary>
    ''' Line breaks become br tags only when the value has two or more line feeds, because only then
    ''' do IndexOf and LastIndexOf differ. So a value of three lines joined by line feeds becomes
    ''' a&lt;br&gt;b&lt;br&gt;c, while a two-line value keeps its single line feed. CRLF is
    ''' collapsed to LF first so that each break yields one br tag.
    ''' </summary>
    Private Function GetHtmlStringValue(value As String) As String
        Dim encoded As String = System.Net.WebUtility.HtmlEncode(value)
        If value.IndexOf(ControlChars.Lf) <> value.LastIndexOf(ControlChars.Lf) Then
            encoded = encoded.Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
        End If
        Return encoded
    End Function

    Private Function GetXmlStringValue(value As String) As String
        Return System.Security.SecurityElement.Escape(value)
    End Function

    Private Protected Overrides Function GetStringValue(value As String) As String
        Return StringFunction(value)
    End Function

    ''' <summary>
    ''' Normalizes hex notations to a 0x prefix: \x0a1b becomes 0x0a1b, and X'0A1B' (length 7)
    ''' becomes 0x plus Substring(2, 4), giving 0x0A1B. Values shorter than three characters are
    ''' returned unescaped, and anything else is escaped as text.
    ''' </summary>
    Private Protected Overrides Function GetBinaryValue(value As String) As String
        If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then
            Return value
        End If
        Select Case value.Substring(0, 2)
            Case "0x"
                Return value
            Case "\x"
                Return "0" & value.Substring(1)
            Case "X'"
                Return "0x" & value.Substring(2, value.Length - 3)
            Case Else
                Return StringFunction(value)
        End Select
    End Function

    ''' <summary>
    ''' Only the first {title} and the first placeholder are replaced, matched case-insensitively. A
    ''' placeholder given without a leading brace is wrapped, so data becomes {data}. When the
    ''' placeholder is absent, the text goes just before &lt;/body&gt;, or at the end if there is no
    ''' &lt;/body&gt;. An empty template returns just the text.
    ''' </summary>
    Public Shared Function MakeHtml(template As String, title As String, placeHolder As String, text As String) As String

        If String.IsNullOrEmpty(template) Then
            Return text
        End If
        Dim html As String = template

        Dim i As Integer = html.IndexOf("{title}", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then
            html = html.Remove(i, "{title}".Length)
            If Not String.IsNullOrEmpty(title) Then
                html = html.Insert(i, title)
            End If
        End If

        If String.IsNullOrEmpty(placeHolder) Then
            placeHolder = "{table}"
        ElseIf Not placeHolder.StartsWith("{", StringComparison.OrdinalIgnoreCase) Then
            placeHolder = "{" & placeHolder & "}"
        End If
        i = html.IndexOf(placeHolder, StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then
            html = html.Remove(i, placeHolder.Length)
            If Not String.IsNullOrEmpty(text) Then
                html = html.Insert(i, text.TrimEnd())
            End If
        ElseIf Not String.IsNullOrEmpty(text) Then
            i = html.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then
                html = html.Insert(i, text)
            Else
                html &= text
            End If
        End If

        Return html
    End Function

    ''' <summary>
    ''' Replaces every meta charset value and every xml declaration encoding value, keeping group 1
    ''' (everything up to the value) and dropping the old value.
    ''' </summary>
    Public Shared Function SetHtmlCharset(text As String, charset As String) As String
        If String.IsNullOrEmpty(text) Then
            Return text
        End If
        text = System.Text.RegularExpressions.Regex.Replace(text, "(<meta [^<]*?charset=[""']?)([^""']+)", "$1" & charset)
        text = System.Text.RegularExpressions.Regex.Replace(text, "(<?xml [^<]*?encoding="")([^""]+)", "$1" & charset)
        Return text
    End Function

End Class

End Namespace
