Namespace Converters.Parsers.JSON

    ''' <summary>
    ''' Orders price columns as open, high, low, close, adjusted close and volume, after all other
    ''' columns. Other names compare equal, so short lists keep their order among them.
    ''' </summary>
    Friend Class ColumnNameComparer
        Implements IComparer(Of String)

        ''' <summary>
        ''' Price column names, in output order; "Op", "Hp" and "Lp" are the short forms.
        ''' </summary>
        Private Shared ReadOnly Ranks As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"open", 1}, {"Op", 1},
            {"high", 2}, {"Hp", 2},
            {"low", 3}, {"Lp", 3},
            {"close", 4},
            {"adjclose", 5}, {"adj_close", 5},
            {"volume", 6}}

        Friend Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Return GetRank(x).CompareTo(GetRank(y))
        End Function

        Private Shared Function GetRank(ByVal name As String) As Integer
            Dim rank As Integer
            If name IsNot Nothing AndAlso Ranks.TryGetValue(name, rank) Then
                Return rank
            End If
            Return 0
        End Function

    End Class

End Namespace
