' Holds one command-text token's string and a WhiteSpaced flag; debugger shows Value.
Namespace SqlHelper.Core

<System.Diagnostics.DebuggerDisplay("{Value}")>
Friend Class CommandTextToken
    Friend Sub New(p_value As String)
        Me.Value = p_value
    End Sub
    Friend Value As String
    Friend WhiteSpaced As Boolean
End Class

End Namespace
