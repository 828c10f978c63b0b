Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' Finds the next-page link of a JSON answer, property by property. A link is either a URL
    ''' under a next-link name (@odata.nextLink, nextLink, next, next_page_url, links.next and the
    ''' like), a "next" object holding an href ({"next":{"href":"..."}}), or an object pairing a
    ''' relation "next" with an address ({"rel":"next","href":"..."}). Values may be raw JSON
    ''' text, still in their quotes.
    ''' </summary>
    Friend Class ParserJsonNextLink

        ''' <summary>
        ''' Property names whose URL value is the next page.
        ''' </summary>
        Private Shared ReadOnly LinkNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "@odata.nextLink", "odata.nextLink", "@nextLink", "nextLink", "__next", "next",
            "next_page", "nextPage", "next_page_url", "nextPageUrl", "next_url", "nextUrl",
            "next_href", "nextHref"}

        ''' <summary>
        ''' Property names that hold a link's relation.
        ''' </summary>
        Private Shared ReadOnly RelationNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "rel", "relation"}

        ''' <summary>
        ''' Property names that hold a link's address.
        ''' </summary>
        Private Shared ReadOnly AddressNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "href", "url", "uri", "link"}

        ''' <summary>
        ''' The relation "next" was seen in the current object.
        ''' </summary>
        Private IsNextRelation As Boolean
        ''' <summary>
        ''' The value of a next-link name is an object, so its address is the link.
        ''' </summary>
        Private IsNextObject As Boolean
        ''' <summary>
        ''' An address seen in the current object before its relation.
        ''' </summary>
        Private Address As String

        ''' <summary>
        ''' Gets the last link found.
        ''' </summary>
        Friend Property NextLink As String

        ''' <summary>
        ''' Tests one property. Returns True when it completes a next-page link, which is then in
        ''' NextLink. The state of a rel/href pair lasts until Reset, which the caller runs at the
        ''' end of each object.
        ''' </summary>
        Friend Function TestLink(ByVal name As String, ByVal value As Object) As Boolean
            If String.IsNullOrEmpty(name) Then
                Return False
            End If

            If TypeOf value Is IDictionary(Of String, Object) Then
                If LinkNames.Contains(name) Then
                    IsNextObject = True
                End If
                Return False
            End If

            Dim s As String = GetStringValue(value)
            If s Is Nothing Then
                Return False
            End If

            If LinkNames.Contains(name) Then
                If ParserUtils.IsUrl(s) Then
                    NextLink = s
                    Return True
                End If
                Return False
            End If

            If RelationNames.Contains(name) Then
                If String.Equals(s, "next", StringComparison.OrdinalIgnoreCase) Then
                    IsNextRelation = True
                    If Address IsNot Nothing Then
                        NextLink = Address
                        Return True
                    End If
                End If
                Return False
            End If

            If AddressNames.Contains(name) AndAlso ParserUtils.IsUrl(s) Then
                If IsNextRelation OrElse IsNextObject Then
                    NextLink = s
                    Return True
                End If
                Address = s
            End If
            Return False
        End Function

        ''' <summary>
        ''' Forgets the pair state of the object just left. NextLink is kept.
        ''' </summary>
        Friend Sub Reset()
            IsNextRelation = False
            IsNextObject = False
            Address = Nothing
        End Sub

        ''' <summary>
        ''' Walks a parsed JSON value in document order and stops at the first next-page link.
        ''' name is the property name of the value, Nothing for the root or an array item.
        ''' </summary>
        Friend Function ParseJsonNextLink(ByVal json As Object, ByVal name As String) As Boolean
            If TestLink(name, json) Then
                Return True
            End If

            Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
            If obj IsNot Nothing Then
                For Each pair As KeyValuePair(Of String, Object) In obj
                    If ParseJsonNextLink(pair.Value, pair.Key) Then
                        Return True
                    End If
                Next
                Reset()
                Return False
            End If

            Dim list As IList(Of Object) = TryCast(json, IList(Of Object))
            If list IsNot Nothing Then
                For Each item As Object In list
                    If ParseJsonNextLink(item, Nothing) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns the text of a string value, unquoted and unescaped when it is raw JSON, or
        ''' Nothing for other values.
        ''' </summary>
        Private Shared Function GetStringValue(ByVal value As Object) As String
            Dim s As String = TryCast(value, String)
            If s Is Nothing Then
                Return Nothing
            End If
            If s.Length >= 2 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
                Return Global.Galtario.Helpers.JsonHelper.UnquoteValue(s.Substring(1, s.Length - 2))
            End If
            Return s
        End Function

    End Class

End Namespace
