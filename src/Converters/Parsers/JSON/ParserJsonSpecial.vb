Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' Handles JSON answers of a known shape: page tokens that stand for a next-page URL, and
    ''' chart data whose times are Unix seconds.
    ''' </summary>
    Friend NotInheritable Class ParserJsonSpecial

        ''' <summary>
        ''' Unix time zero; results keep Kind Unspecified.
        ''' </summary>
        Private Shared ReadOnly EpochZero As New Date(1970, 1, 1)

        ''' <summary>
        ''' Page-token properties and the query parameter that sends each back, e.g. Google's
        ''' nextPageToken goes back as pageToken.
        ''' </summary>
        Private Shared ReadOnly PageTokens As String(,) = {
            {"nextPageToken", "pageToken"},
            {"next_page_token", "page_token"},
            {"next_cursor", "cursor"}}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Chart answers ({"chart":{"result":[{"timestamp":[...],...}]}}) give their times as
        ''' Unix seconds: the integer values of a "timestamp" column in the rows after startRow
        ''' become dates.
        ''' </summary>
        Friend Shared Sub ChangeSpecialFormats(ByVal text As String, ByVal arr As Object(,), ByVal startRow As Integer)
            If arr Is Nothing OrElse String.IsNullOrEmpty(text) Then
                Return
            End If
            If text.IndexOf("""chart""", StringComparison.Ordinal) < 0 OrElse
                text.IndexOf("""timestamp""", StringComparison.Ordinal) < 0 Then
                Return
            End If

            For col As Integer = 0 To arr.GetUpperBound(0)
                If String.Equals(TryCast(arr(col, 0), String), "timestamp", StringComparison.OrdinalIgnoreCase) Then
                    For row As Integer = startRow + 1 To arr.GetUpperBound(1)
                        Dim value As Object = arr(col, row)
                        If TypeOf value Is Integer OrElse TypeOf value Is Long Then
                            arr(col, row) = EpochZero.AddSeconds(CLng(value))
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns url with the page token of the text as its query parameter, or Nothing when the
        ''' text has no token or an empty one (the last page).
        ''' </summary>
        Friend Shared Function GetNextUrl(ByVal text As String, ByVal url As String) As String
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(url) Then
                Return Nothing
            End If

            For i As Integer = 0 To PageTokens.GetUpperBound(0)
                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(text,
                    """" & System.Text.RegularExpressions.Regex.Escape(PageTokens(i, 0)) & """\s*:\s*""((?:[^""\\]|\\.)*)""")
                If m.Success Then
                    Dim token As String = Global.Galtario.Helpers.JsonHelper.UnquoteValue(m.Groups(1).Value)
                    If String.IsNullOrEmpty(token) Then
                        Return Nothing
                    End If
                    Return SetQueryParameter(url, PageTokens(i, 1), token)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets a query parameter, replacing its value when the url has it and adding it
        ''' otherwise. The value is escaped.
        ''' </summary>
        Private Shared Function SetQueryParameter(ByVal url As String, ByVal name As String, ByVal value As String) As String
            value = Uri.EscapeDataString(value)

            Dim fragment As String = String.Empty
            Dim hash As Integer = url.IndexOf("#"c)
            If hash >= 0 Then
                fragment = url.Substring(hash)
                url = url.Substring(0, hash)
            End If

            Dim query As Integer = url.IndexOf("?"c)
            If query >= 0 Then
                For Each prefix As String In {"?", "&"}
                    Dim pos As Integer = url.IndexOf(prefix & name & "=", query, StringComparison.OrdinalIgnoreCase)
                    If pos >= 0 Then
                        Dim start As Integer = pos + prefix.Length + name.Length + 1
                        Dim finish As Integer = url.IndexOf("&"c, start)
                        If finish < 0 Then
                            finish = url.Length
                        End If
                        Return url.Remove(start, finish - start).Insert(start, value) & fragment
                    End If
                Next
            End If

            Return url & If(query >= 0, If(url.EndsWith("?", StringComparison.Ordinal) OrElse url.EndsWith("&", StringComparison.Ordinal), "", "&"), "?") &
                name & "=" & value & fragment
        End Function

    End Class

End Namespace
