Namespace DbCore

    ''' <summary>
    ''' Walks a stream line by line in the enumerator style: MoveNext reads the next line and
    ''' ReadLine returns it, so a script file is executed without loading it whole.
    ''' </summary>
    Friend NotInheritable Class LineStreamReader
        Private ReadOnly Reader As IO.StreamReader
        Private CurrentLine As String

        ''' <summary>
        ''' The reader stays owned by the caller, which disposes it.
        ''' </summary>
        Friend Sub New(reader As IO.StreamReader)
            Me.Reader = reader
        End Sub

        ''' <summary>
        ''' Reads the next line; False at the end of the stream.
        ''' </summary>
        Friend Function MoveNext() As Boolean
            CurrentLine = Reader.ReadLine()
            Return CurrentLine IsNot Nothing
        End Function

        ''' <summary>
        ''' The line read by the last MoveNext, without its line break; Nothing before the first
        ''' MoveNext and after the end.
        ''' </summary>
        Friend Function ReadLine() As String
            Return CurrentLine
        End Function
    End Class

End Namespace
