' Wraps a two-dimensional data array whose first dimension is the column and whose second is the
' row, with row 0 holding the field names. The array comes either from parsing text through
' InputConverter.GetTextData, which also supplies the parser, or from an array given directly.
' FieldNames and FieldColumns are built from row 0 on first use and then cached, unless
' ApplyFormatFile has already filled them from a format file.
Namespace Converters.Parsers

    Friend Class CsvData

        Friend Property Data As Object(,)
        Friend ReadOnly Property Parser As IParser

        Friend ReadOnly Property ColumnSeparator As String
            Get
                ' When the parser is not a ParserCsv, or no parser was set, vbNullChar is returned
                ' instead of a separator.
                Dim csvParser As ParserCsv = TryCast(Parser, ParserCsv)
                If csvParser Is Nothing Then
                    Return vbNullChar
                Else
                    Return csvParser.ColumnSeparator
                End If
            End Get
        End Property

        Private ReadOnly _FieldNames As New List(Of String)
        Friend ReadOnly Property FieldNames As IList(Of String)
            Get
                If _FieldNames.Count = 0 Then
                    For i As Integer = 0 To Data.GetLength(0) - 1
                        _FieldNames.Add(CStr(Data(i, 0)))
                    Next
                End If
                Return _FieldNames
            End Get
        End Property

        Friend ReadOnly Property IsFixedLength As Boolean
            Get
                Return TypeOf Parser Is ParserText
            End Get
        End Property

        Friend ReadOnly Property FixedLengthColumns As IList(Of TextColumn)
            Get
                Dim textParser As ParserText = TryCast(Parser, ParserText)
                Return If(textParser Is Nothing, Nothing, textParser.Columns)
            End Get
        End Property

        Private _SkippedColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property SkippedColumns As HashSet(Of String)
            Get
                Return _SkippedColumns
            End Get
        End Property

        Private ReadOnly _FieldColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property FieldColumns As IDictionary(Of String, Integer)
            Get
                ' Names are matched without regard to case; if two headers repeat or differ only
                ' in case, the later column index wins.
                If _FieldColumns.Count = 0 Then
                    For i As Integer = 0 To FieldNames.Count - 1
                        _FieldColumns(FieldNames(i)) = i
                    Next
                End If
                Return _FieldColumns
            End Get
        End Property

        Friend Sub New(text As String, parserParameters As IDictionary(Of String, Object))
            If parserParameters Is Nothing Then
                parserParameters = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            InputConverter.GetTextData(text, parserParameters, Data, _Parser, False)
        End Sub

        Friend Sub New(data(,) As Object)
            Me.Data = data
        End Sub

        ''' <summary>
        ''' Returns True with nothing changed when no format file is named or the file lists no
        ''' fields. Otherwise the cached names are replaced: fields of size "0" are left out, and
        ''' fields of order "0" are kept but also added to SkippedColumns, which is not cleared
        ''' between calls. False means the array's column count differs from the kept names; for
        ''' example, sizes 10, 0 and 5 keep two names, so a three-column array gives False.
        ''' </summary>
        Friend Function ApplyFormatFile(fmtFileName As String, inputEncoding As System.Text.Encoding) As Boolean

            If String.IsNullOrEmpty(fmtFileName) Then Return True
            Dim reader As FmtReader = New FmtReader(fmtFileName, inputEncoding)
            If reader.Fields.Count = 0 Then Return True

            _FieldNames.Clear()
            ' Cleared so that FieldColumns is rebuilt from the new names on its next use.
            _FieldColumns.Clear()
            For Each field As FmtField In reader.Fields
                If field.Size <> "0" Then
                    Dim fieldName As String = FmtField.GetUnquotedValue(field.Name)
                    _FieldNames.Add(fieldName)
                    If field.Order = "0" Then SkippedColumns.Add(fieldName)
                End If
            Next

            If Data Is Nothing Then Return True
            If Data.GetLength(0) <> _FieldNames.Count Then Return False
            Return True

        End Function

    End Class

End Namespace
