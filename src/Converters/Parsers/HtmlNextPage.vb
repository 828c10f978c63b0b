Namespace Global.Galtario.HTML

    ''' <summary>
    ''' Finds the link to the next page in an HTML page: a link or anchor with rel="next" first,
    ''' then an anchor whose text, aria-label or title reads as "next" ("Next", "Next page", "»",
    ''' "›", "&gt;" and the like). Relative links are resolved against the page URL.
    ''' </summary>
    Friend NotInheritable Class HtmlNextPage

        ''' <summary>
        ''' Link texts that mean the next page, compared after trimming, ignoring case.
        ''' </summary>
        Private Shared ReadOnly NextTexts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "next", "next page", "next »", "next ›", "next >", "next >>", "»", "›", ">", ">>"}

        Private Shared ReadOnly LinkTagRegex As New System.Text.RegularExpressions.Regex(
            "<(?:a|link)\b([^>]*)>",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Private Shared ReadOnly AnchorRegex As New System.Text.RegularExpressions.Regex(
            "<a\b([^>]*)>(.*?)</a\s*>",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

        Private Shared ReadOnly AttributeRegex As New System.Text.RegularExpressions.Regex(
            "([\w:-]+)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Private Shared ReadOnly TagOrSpaceRegex As New System.Text.RegularExpressions.Regex("<[^>]*>|\s+")

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sets nextUrl to the absolute URL of the next page, or to Nothing when the page has none.
        ''' url is the address of the page, used to resolve relative links.
        ''' </summary>
        Friend Shared Sub GetNextLink(ByVal text As String, ByVal url As String, ByRef nextUrl As String)
            nextUrl = Nothing
            If String.IsNullOrEmpty(text) Then
                Return
            End If

            For Each m As System.Text.RegularExpressions.Match In LinkTagRegex.Matches(text)
                Dim attributes As IDictionary(Of String, String) = GetAttributes(m.Groups(1).Value)
                Dim rel As String = Nothing
                If attributes.TryGetValue("rel", rel) AndAlso
                    rel.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Contains("next", StringComparer.OrdinalIgnoreCase) Then
                    nextUrl = GetAbsoluteUrl(attributes, url)
                    If nextUrl IsNot Nothing Then
                        Return
                    End If
                End If
            Next

            For Each m As System.Text.RegularExpressions.Match In AnchorRegex.Matches(text)
                Dim attributes As IDictionary(Of String, String) = GetAttributes(m.Groups(1).Value)
                Dim label As String = Nothing
                If IsNextText(m.Groups(2).Value) OrElse
                    (attributes.TryGetValue("aria-label", label) AndAlso IsNextText(label)) OrElse
                    (attributes.TryGetValue("title", label) AndAlso IsNextText(label)) Then
                    nextUrl = GetAbsoluteUrl(attributes, url)
                    If nextUrl IsNot Nothing Then
                        Return
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads the attributes of a tag; later duplicates win. Values are HTML-decoded.
        ''' </summary>
        Private Shared Function GetAttributes(ByVal tagText As String) As IDictionary(Of String, String)
            Dim attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each m As System.Text.RegularExpressions.Match In AttributeRegex.Matches(tagText)
                Dim value As String
                If m.Groups(2).Success Then
                    value = m.Groups(2).Value
                ElseIf m.Groups(3).Success Then
                    value = m.Groups(3).Value
                Else
                    value = m.Groups(4).Value
                End If
                attributes(m.Groups(1).Value) = System.Net.WebUtility.HtmlDecode(value).Trim()
            Next
            Return attributes
        End Function

        ''' <summary>
        ''' Tells whether a link text, with its tags dropped and spaces collapsed, means "next".
        ''' </summary>
        Private Shared Function IsNextText(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False
            End If
            value = System.Net.WebUtility.HtmlDecode(TagOrSpaceRegex.Replace(value, " ")).Trim()
            Return NextTexts.Contains(value)
        End Function

        ''' <summary>
        ''' Returns the href as an absolute URL, or Nothing for a missing, in-page or script link,
        ''' or a relative one without a page URL to resolve it against.
        ''' </summary>
        Private Shared Function GetAbsoluteUrl(ByVal attributes As IDictionary(Of String, String), ByVal url As String) As String
            Dim href As String = Nothing
            If Not attributes.TryGetValue("href", href) OrElse String.IsNullOrEmpty(href) OrElse
                href.StartsWith("#", StringComparison.Ordinal) OrElse
                href.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Dim absolute As Uri = Nothing
            If Uri.TryCreate(href, UriKind.Absolute, absolute) AndAlso
                (absolute.Scheme = Uri.UriSchemeHttp OrElse absolute.Scheme = Uri.UriSchemeHttps) Then
                Return absolute.AbsoluteUri
            End If

            Dim baseUri As Uri = Nothing
            If Not String.IsNullOrEmpty(url) AndAlso Uri.TryCreate(url, UriKind.Absolute, baseUri) AndAlso
                Uri.TryCreate(baseUri, href, absolute) Then
                Return absolute.AbsoluteUri
            End If
            Return Nothing
        End Function

    End Class

End Namespace
