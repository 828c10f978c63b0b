Namespace Converters.Parsers

    ''' <summary>
    ''' Cleans an HTML page into well-formed, tidy HTML that the HTML parsers read: comments,
    ''' scripts and styles are cut when asked, the listed tags and ids are cut with their content,
    ''' the listed attributes are dropped, single tags are closed (&lt;br /&gt;), missing end tags
    ''' are added and stray ones dropped, and the listed tags start new lines. Tag and attribute
    ''' names are written in lower case and attribute values in double quotes. The settings are
    ''' shared by the whole process; tag lists are separated by commas, semicolons or spaces.
    ''' </summary>
    Friend NotInheritable Class HtmlCleaner

        Private Shared _SingleTags As ISet(Of String) = GetTagSet("area,base,basefont,br,col,embed,frame,hr,img,input,keygen,link,meta,param,source,track,wbr")
        Private Shared _NewLineTags As ISet(Of String) = GetTagSet("html,head,title,meta,link,body,div,p,h1,h2,h3,h4,h5,h6,table,caption,thead,tbody,tfoot,tr,td,th,ul,ol,li,dl,dt,dd,form,select,option,hr,br,pre,blockquote,section,article,header,footer,nav,aside,main,script,style")
        Private Shared _AutoCorrectedTags As ISet(Of String) = GetTagSet("p,li,dt,dd,thead,tbody,tfoot,tr,td,th,option")
        Private Shared _CutTags As ISet(Of String) = GetTagSet(Nothing)
        Private Shared _CutAttributes As ISet(Of String) = GetTagSet(Nothing)
        Private Shared _CutIDs As ISet(Of String) = GetTagSet(Nothing)

        ''' <summary>
        ''' Block containers: an implied end tag (of p and of tags with no list of their own) is
        ''' not looked for beyond them.
        ''' </summary>
        Private Shared ReadOnly BlockTags As ISet(Of String) = GetTagSet("html,body,div,table,td,th,li,dt,dd,form,blockquote,section,article,header,footer,nav,aside,main,button")

        ''' <summary>
        ''' Characters collapsed as white space outside pre and textarea. A non-breaking space is
        ''' kept.
        ''' </summary>
        Private Shared ReadOnly SpaceChars As Char() = {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ControlChars.FormFeed}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets or sets whether comments are cut.
        ''' </summary>
        Friend Shared Property CutComments As Boolean

        ''' <summary>
        ''' Gets or sets whether scripts are cut with their code; Nothing cuts them.
        ''' </summary>
        Friend Shared Property CutScripts As Boolean?

        ''' <summary>
        ''' Gets or sets whether style elements are cut with their rules; Nothing cuts them.
        ''' </summary>
        Friend Shared Property CutStyles As Boolean?

        ''' <summary>
        ''' Sets the tags that have no content or end tag; they are written as &lt;name /&gt; and
        ''' their end tags are dropped.
        ''' </summary>
        Friend Shared Sub SetSingleTags(ByVal tags As String)
            _SingleTags = GetTagSet(tags)
        End Sub

        ''' <summary>
        ''' Sets the tags written at the start of a new line. White space next to them is dropped.
        ''' </summary>
        Friend Shared Sub SetNewLineTags(ByVal tags As String)
            _NewLineTags = GetTagSet(tags)
        End Sub

        ''' <summary>
        ''' Sets the tags whose missing end tags are added when a tag of the same kind opens (a new
        ''' td or th ends the open cell, a new tr the open row, a new li the open item, and so on).
        ''' </summary>
        Friend Shared Sub SetAutoCorrectedTags(ByVal tags As String)
            _AutoCorrectedTags = GetTagSet(tags)
        End Sub

        ''' <summary>
        ''' Sets the tags cut with their content.
        ''' </summary>
        Friend Shared Sub SetCutTags(ByVal tags As String)
            _CutTags = GetTagSet(tags)
        End Sub

        ''' <summary>
        ''' Sets the attributes dropped from every tag.
        ''' </summary>
        Friend Shared Sub SetCutAttributes(ByVal attributes As String)
            _CutAttributes = GetTagSet(attributes)
        End Sub

        ''' <summary>
        ''' Sets the id values whose elements are cut with their content.
        ''' </summary>
        Friend Shared Sub SetCutIDs(ByVal ids As String)
            _CutIDs = GetTagSet(ids)
        End Sub

        ''' <summary>
        ''' Returns the cleaned page. Empty text is returned as it is.
        ''' </summary>
        Friend Shared Function GetPageHtml(ByVal html As String) As String
            If String.IsNullOrEmpty(html) Then
                Return html
            End If

            Dim page As New PageWriter()
            Dim length As Integer = html.Length
            Dim pos As Integer = 0

            While pos < length
                Dim lt As Integer = html.IndexOf("<"c, pos)
                If lt < 0 Then
                    page.WriteText(html.Substring(pos))
                    Exit While
                End If
                If lt > pos Then
                    page.WriteText(html.Substring(pos, lt - pos))
                End If
                pos = lt

                If String.CompareOrdinal(html, pos, "<!--", 0, 4) = 0 Then
                    ' An unterminated comment runs to the end of the page.
                    Dim close As Integer = html.IndexOf("-->", pos + 4, StringComparison.Ordinal)
                    Dim endPos As Integer = If(close < 0, length, close + 3)
                    If Not CutComments Then
                        page.WriteRaw(html.Substring(pos, endPos - pos), False)
                    End If
                    pos = endPos

                ElseIf pos + 1 < length AndAlso (html(pos + 1) = "!"c OrElse html(pos + 1) = "?"c) Then
                    ' A doctype or other declaration is kept as it is, on its own line.
                    Dim close As Integer = html.IndexOf(">"c, pos)
                    Dim endPos As Integer = If(close < 0, length, close + 1)
                    page.WriteRaw(html.Substring(pos, endPos - pos), True)
                    pos = endPos

                Else
                    Dim tag As HtmlTag = HtmlTag.Read(html, pos)
                    If tag Is Nothing Then
                        ' A "<" that starts no tag is text.
                        page.WriteText("<")
                        pos += 1
                    ElseIf Not tag.IsClosing AndAlso (tag.Name = "script" OrElse tag.Name = "style") Then
                        ' Their content is raw text up to their own end tag, so tags inside it are
                        ' not read.
                        Dim contentStart As Integer = pos
                        Dim closeStart As Integer = If(tag.IsSelfClosing, pos, IndexOfEndTag(html, tag.Name, pos))
                        If Not tag.IsSelfClosing Then
                            Dim closeEnd As Integer = If(closeStart >= length, -1, html.IndexOf(">"c, closeStart))
                            pos = If(closeEnd < 0, length, closeEnd + 1)
                        End If
                        Dim cut As Boolean = _CutTags.Contains(tag.Name) OrElse
                            If(tag.Name = "script", CutScripts.GetValueOrDefault(True), CutStyles.GetValueOrDefault(True))
                        If Not cut Then
                            page.WriteRawElement(tag, html.Substring(contentStart, closeStart - contentStart))
                        End If
                    Else
                        page.WriteTag(tag)
                    End If
                End If
            End While

            page.CloseAll()
            Return page.ToString()
        End Function

        ''' <summary>
        ''' Returns the position of the end tag of name at or after start, or the text length when
        ''' there is none.
        ''' </summary>
        Private Shared Function IndexOfEndTag(ByVal html As String, ByVal name As String, ByVal start As Integer) As Integer
            Dim pos As Integer = html.IndexOf("</" & name, start, StringComparison.OrdinalIgnoreCase)
            While pos >= 0
                Dim after As Integer = pos + 2 + name.Length
                If after >= html.Length OrElse html(after) = ">"c OrElse html(after) = "/"c OrElse Array.IndexOf(SpaceChars, html(after)) >= 0 Then
                    Return pos
                End If
                pos = html.IndexOf("</" & name, after, StringComparison.OrdinalIgnoreCase)
            End While
            Return html.Length
        End Function

        ''' <summary>
        ''' Splits a list on commas, semicolons and white space into a case-insensitive set. Angle
        ''' brackets and slashes are dropped, so "&lt;br/&gt;" gives "br".
        ''' </summary>
        Private Shared Function GetTagSet(ByVal tags As String) As ISet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not String.IsNullOrEmpty(tags) Then
                For Each item As String In tags.Split(New Char() {","c, ";"c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim name As String = item.Trim("<"c, ">"c, "/"c)
                    If name.Length > 0 Then
                        result.Add(name)
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Gives the open tags that a new tag of this name ends, and the tags beyond which they are
        ''' not looked for.
        ''' </summary>
        Private Shared Sub GetImpliedEnd(ByVal name As String, ByRef siblings As ISet(Of String), ByRef barriers As ISet(Of String))
            Select Case name
                Case "td", "th"
                    siblings = GetTagSet("td,th")
                    barriers = GetTagSet("tr,thead,tbody,tfoot,table")
                Case "tr"
                    siblings = GetTagSet("tr")
                    barriers = GetTagSet("thead,tbody,tfoot,table")
                Case "thead", "tbody", "tfoot"
                    siblings = GetTagSet("thead,tbody,tfoot")
                    barriers = GetTagSet("table")
                Case "li"
                    siblings = GetTagSet("li")
                    barriers = GetTagSet("ul,ol,menu")
                Case "dt", "dd"
                    siblings = GetTagSet("dt,dd")
                    barriers = GetTagSet("dl")
                Case "option"
                    siblings = GetTagSet("option")
                    barriers = GetTagSet("select,datalist,optgroup")
                Case "optgroup"
                    siblings = GetTagSet("optgroup")
                    barriers = GetTagSet("select")
                Case Else
                    siblings = GetTagSet(name)
                    barriers = BlockTags
            End Select
        End Sub

        ''' <summary>
        ''' One tag as read from the page. Names are in lower case; an attribute without a value
        ''' has the value Nothing.
        ''' </summary>
        Private NotInheritable Class HtmlTag
            Friend Name As String
            Friend IsClosing As Boolean
            Friend IsSelfClosing As Boolean
            Friend ReadOnly Attributes As New List(Of KeyValuePair(Of String, String))

            ''' <summary>
            ''' Gets the value of the id attribute, or Nothing.
            ''' </summary>
            Friend ReadOnly Property Id As String
                Get
                    For Each pair As KeyValuePair(Of String, String) In Attributes
                        If pair.Key = "id" Then
                            Return pair.Value
                        End If
                    Next
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Reads the tag at pos (a "&lt;") and moves pos past it. Returns Nothing, leaving pos,
            ''' when no letter follows "&lt;" or "&lt;/". A tag without "&gt;" runs to the end.
            ''' </summary>
            Friend Shared Function Read(ByVal html As String, ByRef pos As Integer) As HtmlTag
                Dim length As Integer = html.Length
                Dim i As Integer = pos + 1
                Dim tag As New HtmlTag
                If i < length AndAlso html(i) = "/"c Then
                    tag.IsClosing = True
                    i += 1
                End If
                If i >= length OrElse Not Char.IsLetter(html(i)) Then
                    Return Nothing
                End If

                Dim start As Integer = i
                While i < length AndAlso (Char.IsLetterOrDigit(html(i)) OrElse html(i) = "-"c OrElse html(i) = ":"c OrElse html(i) = "_"c OrElse html(i) = "."c)
                    i += 1
                End While
                tag.Name = html.Substring(start, i - start).ToLowerInvariant()

                If tag.IsClosing Then
                    Dim close As Integer = html.IndexOf(">"c, i)
                    pos = If(close < 0, length, close + 1)
                    Return tag
                End If

                Do
                    While i < length AndAlso Array.IndexOf(SpaceChars, html(i)) >= 0
                        i += 1
                    End While
                    If i >= length Then
                        Exit Do
                    End If
                    Dim c As Char = html(i)
                    If c = ">"c Then
                        i += 1
                        Exit Do
                    End If
                    If c = "/"c Then
                        i += 1
                        If i < length AndAlso html(i) = ">"c Then
                            tag.IsSelfClosing = True
                            i += 1
                            Exit Do
                        End If
                        Continue Do
                    End If

                    start = i
                    While i < length AndAlso html(i) <> "="c AndAlso html(i) <> ">"c AndAlso html(i) <> "/"c AndAlso Array.IndexOf(SpaceChars, html(i)) < 0
                        i += 1
                    End While
                    If i = start Then
                        ' A stray "=" is skipped.
                        i += 1
                        Continue Do
                    End If
                    Dim attributeName As String = html.Substring(start, i - start).ToLowerInvariant()

                    While i < length AndAlso Array.IndexOf(SpaceChars, html(i)) >= 0
                        i += 1
                    End While
                    Dim value As String = Nothing
                    If i < length AndAlso html(i) = "="c Then
                        i += 1
                        While i < length AndAlso Array.IndexOf(SpaceChars, html(i)) >= 0
                            i += 1
                        End While
                        If i < length AndAlso (html(i) = """"c OrElse html(i) = "'"c) Then
                            Dim close As Integer = html.IndexOf(html(i), i + 1)
                            If close < 0 Then
                                close = length
                            End If
                            value = html.Substring(i + 1, close - i - 1)
                            i = Math.Min(close + 1, length)
                        Else
                            start = i
                            While i < length AndAlso html(i) <> ">"c AndAlso Array.IndexOf(SpaceChars, html(i)) < 0
                                i += 1
                            End While
                            value = html.Substring(start, i - start)
                        End If
                    End If
                    tag.Attributes.Add(New KeyValuePair(Of String, String)(attributeName, value))
                Loop

                pos = i
                Return tag
            End Function
        End Class

        ''' <summary>
        ''' Writes the cleaned page and keeps the open elements, the white space still to write and
        ''' the element being cut.
        ''' </summary>
        Private NotInheritable Class PageWriter
            Private ReadOnly Output As New System.Text.StringBuilder
            Private ReadOnly OpenTags As New List(Of String)
            ''' <summary>
            ''' White space was met and is written as one space before the next text or inline tag.
            ''' </summary>
            Private PendingSpace As Boolean
            ''' <summary>
            ''' The last thing written starts or ends a line, so white space after it is dropped.
            ''' </summary>
            Private AfterBlock As Boolean = True
            ''' <summary>
            ''' The number of open pre and textarea elements, whose text is kept as it is.
            ''' </summary>
            Private PreDepth As Integer
            ''' <summary>
            ''' The name of the element being cut, or Nothing.
            ''' </summary>
            Private SkipTag As String
            Private SkipDepth As Integer

            Friend Sub WriteText(ByVal text As String)
                If SkipTag IsNot Nothing OrElse String.IsNullOrEmpty(text) Then
                    Return
                End If
                If PreDepth > 0 Then
                    Output.Append(text)
                    PendingSpace = False
                    AfterBlock = False
                    Return
                End If

                Dim words As String() = text.Split(SpaceChars, StringSplitOptions.RemoveEmptyEntries)
                If Array.IndexOf(SpaceChars, text(0)) >= 0 Then
                    PendingSpace = True
                End If
                If words.Length = 0 Then
                    Return
                End If
                WritePendingSpace()
                Output.Append(String.Join(" ", words))
                AfterBlock = False
                PendingSpace = Array.IndexOf(SpaceChars, text(text.Length - 1)) >= 0
            End Sub

            ''' <summary>
            ''' Writes a comment or declaration as it is; a block one on its own line.
            ''' </summary>
            Friend Sub WriteRaw(ByVal text As String, ByVal isBlock As Boolean)
                If SkipTag IsNot Nothing Then
                    Return
                End If
                If isBlock Then
                    StartLine()
                Else
                    WritePendingSpace()
                End If
                Output.Append(text)
                AfterBlock = isBlock
            End Sub

            ''' <summary>
            ''' Writes a script or style element with its content as it is.
            ''' </summary>
            Friend Sub WriteRawElement(ByVal tag As HtmlTag, ByVal content As String)
                If SkipTag IsNot Nothing Then
                    Return
                End If
                WriteOpenTag(tag, False)
                Output.Append(content)
                Output.Append("</").Append(tag.Name).Append(">"c)
                AfterBlock = _NewLineTags.Contains(tag.Name)
            End Sub

            Friend Sub WriteTag(ByVal tag As HtmlTag)
                Dim isSingle As Boolean = _SingleTags.Contains(tag.Name)

                If SkipTag IsNot Nothing Then
                    If Not tag.IsClosing Then
                        If tag.Name = SkipTag AndAlso Not isSingle AndAlso Not tag.IsSelfClosing Then
                            SkipDepth += 1
                        End If
                        Return
                    End If
                    If tag.Name = SkipTag Then
                        SkipDepth -= 1
                        If SkipDepth = 0 Then
                            SkipTag = Nothing
                        End If
                        Return
                    End If
                    ' The end tag of an enclosing element also ends a cut element left open.
                    If Not OpenTags.Contains(tag.Name) Then
                        Return
                    End If
                    SkipTag = Nothing
                End If

                If tag.IsClosing Then
                    ' End tags of single tags and of elements that are not open are dropped.
                    Dim index As Integer = If(isSingle, -1, OpenTags.LastIndexOf(tag.Name))
                    If index >= 0 Then
                        CloseTo(index)
                    End If
                    Return
                End If

                If _CutTags.Contains(tag.Name) OrElse (tag.Id IsNot Nothing AndAlso _CutIDs.Contains(tag.Id)) Then
                    If Not isSingle AndAlso Not tag.IsSelfClosing Then
                        SkipTag = tag.Name
                        SkipDepth = 1
                    End If
                    Return
                End If

                If _AutoCorrectedTags.Contains(tag.Name) Then
                    CloseImplied(tag.Name)
                End If

                WriteOpenTag(tag, isSingle)
                If isSingle Then
                    Return
                End If
                If tag.IsSelfClosing Then
                    ' An empty element written as <name/> gets its end tag.
                    WriteCloseTag(tag.Name)
                    Return
                End If
                OpenTags.Add(tag.Name)
                If tag.Name = "pre" OrElse tag.Name = "textarea" Then
                    PreDepth += 1
                End If
            End Sub

            ''' <summary>
            ''' Writes the end tags of the elements still open.
            ''' </summary>
            Friend Sub CloseAll()
                If OpenTags.Count > 0 Then
                    CloseTo(0)
                End If
            End Sub

            Public Overrides Function ToString() As String
                Return Output.ToString()
            End Function

            ''' <summary>
            ''' Ends the nearest open sibling of a new tag, and everything open inside it, unless a
            ''' barrier comes first.
            ''' </summary>
            Private Sub CloseImplied(ByVal name As String)
                Dim siblings As ISet(Of String) = Nothing
                Dim barriers As ISet(Of String) = Nothing
                GetImpliedEnd(name, siblings, barriers)
                For i As Integer = OpenTags.Count - 1 To 0 Step -1
                    If siblings.Contains(OpenTags(i)) Then
                        CloseTo(i)
                        Exit For
                    End If
                    If barriers.Contains(OpenTags(i)) Then
                        Exit For
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Writes the end tags of the open elements from the innermost down to index.
            ''' </summary>
            Private Sub CloseTo(ByVal index As Integer)
                For i As Integer = OpenTags.Count - 1 To index Step -1
                    Dim name As String = OpenTags(i)
                    WriteCloseTag(name)
                    If name = "pre" OrElse name = "textarea" Then
                        PreDepth -= 1
                    End If
                    OpenTags.RemoveAt(i)
                Next
            End Sub

            Private Sub WriteOpenTag(ByVal tag As HtmlTag, ByVal isSingle As Boolean)
                Dim isNewLine As Boolean = _NewLineTags.Contains(tag.Name)
                If isNewLine Then
                    StartLine()
                Else
                    WritePendingSpace()
                End If
                Output.Append("<"c).Append(tag.Name)
                For Each pair As KeyValuePair(Of String, String) In tag.Attributes
                    If Not _CutAttributes.Contains(pair.Key) Then
                        Output.Append(" "c).Append(pair.Key)
                        If pair.Value IsNot Nothing Then
                            Output.Append("=""").Append(pair.Value.Replace("""", "&quot;")).Append(""""c)
                        End If
                    End If
                Next
                Output.Append(If(isSingle, " />", ">"))
                AfterBlock = isNewLine
            End Sub

            Private Sub WriteCloseTag(ByVal name As String)
                Dim isNewLine As Boolean = _NewLineTags.Contains(name)
                If isNewLine Then
                    PendingSpace = False
                Else
                    WritePendingSpace()
                End If
                Output.Append("</").Append(name).Append(">"c)
                AfterBlock = isNewLine
            End Sub

            Private Sub WritePendingSpace()
                If PendingSpace AndAlso Not AfterBlock AndAlso PreDepth = 0 Then
                    Output.Append(" "c)
                End If
                PendingSpace = False
            End Sub

            ''' <summary>
            ''' Starts a new line unless the output is empty or already at a line start.
            ''' </summary>
            Private Sub StartLine()
                PendingSpace = False
                If Output.Length > 0 AndAlso Output(Output.Length - 1) <> ControlChars.Lf Then
                    Output.Append(Environment.NewLine)
                End If
            End Sub
        End Class

    End Class

End Namespace
