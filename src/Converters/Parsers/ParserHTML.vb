' Detects and parses HTML pages into the same (column, row) array form used by the other parsers.
' The constructor turns the RootPath parameter into table indexes for the table parser. ParseText
' sends tab-based div content to ParserHtmlMsn and everything else to ParserHtmlTable, passing
' along the row-number and header flags. GetNextUrl looks for a next-page link in the page and
' falls back to a URL-derived guess.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Imports Galtario.HTML

Namespace Converters.Parsers
    Friend Class ParserHTML
        Implements IParser

        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow

        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames

        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        Friend Property RootPath As String
        ''' <summary>
        ''' This stays Nothing when no parameters are given or RootPath is empty.
        ''' </summary>
        Friend Property TableIndexes As Integer()

        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)

            If parserParameters IsNot Nothing Then
                ParserUtils.SetParserValue(parserParameters, "RootPath", RootPath)
                If Not String.IsNullOrEmpty(RootPath) Then
                    ' Empty entries are dropped and non-numbers become -1, so "2,x,,5" yields 2,
                    ' -1, 5.
                    Dim list As String() = RootPath.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ReDim TableIndexes(list.Length - 1)
                    For i As Integer = 0 To list.Length - 1
                        If Not Integer.TryParse(list(i), TableIndexes(i)) Then
                            TableIndexes(i) = -1
                        End If
                    Next
                End If
            End If
        End Sub

        Friend Shared Function IsHtml(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            ' Tags are matched only in all-lower or all-upper case; pages need html with body, or
            ' both div and p.
            Dim position As Integer = text.IndexOf("<html", StringComparison.Ordinal)
            If position < 0 Then
                position = text.IndexOf("<HTML", StringComparison.Ordinal)
            End If

            If position >= 0 Then
                If text.IndexOf("<body", StringComparison.Ordinal) >= 0 OrElse text.IndexOf("<BODY", StringComparison.Ordinal) >= 0 Then
                Else
                    Return False
                End If
            Else
                If (text.IndexOf("<div", StringComparison.Ordinal) >= 0 OrElse text.IndexOf("<DIV", StringComparison.Ordinal) >= 0) AndAlso
                    (text.IndexOf("<p", StringComparison.Ordinal) >= 0 OrElse text.IndexOf("<P", StringComparison.Ordinal) >= 0) Then
                Else
                    Return False
                End If
            End If

            ' For now, exclude CSV here
            If ParserCsv.GetColumnSeparator(text) <> vbNullChar Then
                ' Any text whose first line yields a separator guess is left to the CSV parser,
                ' e.g. a first line containing a comma.
                Return False
            End If

            Return True
        End Function

        Friend Sub ParseText(ByVal text As String, ByRef arr(,) As [Object], ByRef nextUrl As String) Implements IParser.ParseText
            If String.IsNullOrEmpty(text) Then
                ' Empty text leaves both arr and nextUrl untouched.
                Return
            End If

            ' The index test cannot hit 0 because the trimmed text must begin with "<div".
            If text.IndexOf("tabber-data-content", StringComparison.Ordinal) > 0 AndAlso
                text.TrimStart().StartsWith("<div", StringComparison.OrdinalIgnoreCase) Then
                HTML.ParserHtmlMsn.ParseHtmlContent(text, arr, AddRowNum, RowNumBase, FirstRowHasNames)
            Else
                ParserHtmlTable.ParseText(text, arr, TableIndexes, AddRowNum, RowNumBase, FirstRowHasNames)
            End If
            nextUrl = Nothing
        End Sub

        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            ' The incoming nextUrl is the current page URL; it is copied first because GetNextLink
            ' writes nextUrl, and the copy feeds the fallback.
            Dim url As String = nextUrl
            HtmlNextPage.GetNextLink(text, url, nextUrl)
            If String.IsNullOrEmpty(nextUrl) Then
                nextUrl = ParserUtils.GetNextPageUrl(url)
            End If
        End Sub


        Friend Overloads Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            Return "Not implemented"
        End Function

    End Class
End Namespace
