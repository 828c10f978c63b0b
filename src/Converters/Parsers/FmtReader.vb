' Parses a non-XML bulk-copy format file into a list of FmtField records. The constructor reads
' all lines with the given encoding, or the system default when none is passed, and skips the
' first two lines and any blank ones. Each remaining trimmed line goes to ReadLine, which pulls
' eight tokens in a fixed order through ReadField.
Imports System.IO, System.Text, System.Globalization

Namespace Converters.Parsers

    Friend Class FmtReader
        Private _Fields As List(Of FmtField)
        Friend ReadOnly Property Fields As List(Of FmtField)
            Get
                Return _Fields
            End Get
        End Property

        ''' <summary>
        ''' Reads one token at position, then moves position past the token and any spaces after it.
        ''' A token that opens with a double quote runs to the next quote not preceded by a
        ''' backslash and keeps its quotes. For example, "1 SQLCHAR" at position 0 yields "1" and
        ''' leaves position at 2. When position is already at or past the end, value and position
        ''' are left unchanged.
        ''' </summary>
        Private Shared Sub ReadField(s As String, ByRef position As Integer, ByRef value As String)
            If position < s.Length Then
                Dim q As Integer
                If s(position) = Chr(34) Then

                    q = s.IndexOf(Chr(34), position + 1)
                    While q > 0 AndAlso s(q - 1) = "\"c
                        q = s.IndexOf(Chr(34), q + 1)
                    End While
                    q = q + 1
                Else
                    q = s.IndexOf(" "c, position + 1)
                    If q < 0 Then q = s.Length
                End If

                value = s.Substring(position, q - position)
                position = q + 1

                'skip spaces 
                While position < s.Length AndAlso s(position) = " "c
                    position = position + 1
                End While
            End If
        End Sub

        ''' <summary>
        ''' Tokens are assigned in format-line column order. Tokens missing at the end of a line
        ''' leave the remaining fields at their defaults.
        ''' </summary>
        Private Sub ReadLine(s As String)
            Dim p As Integer = 0

            Dim o As New FmtField
            ReadField(s, p, o.Number)
            ReadField(s, p, o.DataType)
            ReadField(s, p, o.F)
            ReadField(s, p, o.Size)
            ReadField(s, p, o.Separator)
            ReadField(s, p, o.Order)
            ReadField(s, p, o.Name)
            ReadField(s, p, o.Collation)
            _Fields.Add(o)
        End Sub

        Friend Sub New(fileName As String, inputEncoding As Encoding)
            _Fields = New List(Of FmtField)
            If String.IsNullOrEmpty(fileName) Then Return
            If Not File.Exists(fileName) Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, "File {0} not exists", fileName))
            Dim t As IList(Of String) = File.ReadAllLines(fileName, If(inputEncoding, System.Text.Encoding.Default))

            'ignore first 2 lines
            For i As Integer = 2 To t.Count - 1
                ' Lines are trimmed before parsing, so leading indentation does not create empty
                ' tokens.
                If Not String.IsNullOrEmpty(t(i).Trim) Then ReadLine(t(i).Trim)
            Next
        End Sub

    End Class

End Namespace
