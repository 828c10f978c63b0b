Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' The place where ParserJson hands JSON answers of a known special shape. No such shape is
    ''' known here, so the parsed data and the next-page rules of ParserJson stay as they are.
    ''' </summary>
    Friend NotInheritable Class ParserJsonSpecial

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Changes the values of a special answer in the rows after startRow (unless -AsIs). Other
        ''' answers are left as parsed.
        ''' </summary>
        Friend Shared Sub ChangeSpecialFormats(ByVal text As String, ByVal arr As Object(,), ByVal startRow As Integer)
        End Sub

        ''' <summary>
        ''' Returns the next-page URL of a special answer, or Nothing, so the caller goes on with
        ''' its own rules (links in the data, then ParserUtils.GetNextPageUrl).
        ''' </summary>
        Friend Shared Function GetNextUrl(ByVal text As String, ByVal url As String) As String
            Return Nothing
        End Function

    End Class

End Namespace
