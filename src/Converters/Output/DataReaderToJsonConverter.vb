' Writes the rows of a data source as a Json array with one object per row, keyed by the column
' aliases. Each column's key text is built once before the row loop; every row begins with a
' comma, and after the loop the first comma becomes an opening bracket and a closing bracket is
' added. The overridden Get…Value functions quote Guids, binary text and strings, and JsonEncode
' escapes string content. A single value that already looks like Json is passed through unwrapped.
Imports Galtario.Data.DbCore

Namespace Converters.Output

''' <summary>
''' Converts a DbDataReader object to a Json string.
''' </summary>

Friend Class DataReaderToJsonConverter
    Inherits DataReaderConverterBase

    ''' <summary>
    ''' Characters that need a backslash: the 32 control characters, backslash, slash and double
    ''' quote.
    ''' </summary>
    Private Shared ReadOnly QuotedChars As Char() = Enumerable.Range(0, 32).Select(Function(i) ChrW(i)).Concat({"\"c, "/"c, """"c}).ToArray


    Friend Sub New()

        ' The quoted literal segments put a double quote on each side of the date, so dates come
        ' out as Json strings.
        Me.DefaultDateTimeFormat = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'"
        Me.DefaultDateFormat = "'""'yyyy'-'MM'-'dd'""'"
        Me.DefaultTimeFormat = "'""'HH':'mm':'ss'""'"

    End Sub


    Private Protected Overrides Sub DoConvertDataReader( reader As IDataSource)

        Me.CalculateOutputColumns( reader)
        Me.CalculateOutputFormats( reader, Nothing)

        Dim cols = Me.OutputColumns.Count
        Dim value As Object = Nothing
        Dim stringValue As String

        Dim val(cols - 1) As String
        Dim sTerm(cols - 1) As String

        For col = 0 To cols - 1

            ' XmlConvert.EncodeName escapes characters not allowed in XML names, so an alias
            ' containing a space gets _x0020_ in its key.
            Dim s = Xml.XmlConvert.EncodeName( Me.OutputColumns(col).AliasColumnName)
            ' Each key is prefixed by a comma, the first by a comma and an opening brace, so two
            ' rows of columns a and b each give ,{"a":1,"b":2} followed by a line break.
            val(col) = (If( col = 0, ",{""", ",""")) & s & """:"
            sTerm(col) = (If( col = cols - 1, "}" & Me.NewLine, Nothing))

        Next

        '  Output the Json Array
        Dim sb = New Text.StringBuilder()

        ' Limit N stops at the read of row N+1, so N rows are written; after the first Offset rows
        ' are skipped.
        Dim rowLimit = If(Me.Limit > 0, Me.Limit + 1, Integer.MaxValue - 1)
        Me.RowNumber = 0

        For j = 0 To Me.Offset - 1
            If Not reader.Read() Then Exit For
        Next

        While reader.Read()

            Me.RowNumber += 1
            If Me.RowNumber = rowLimit Then Exit While

            For col = 0 To cols - 1

                '  Add a line to the string per column.
                Dim col1 = Me.OutputColumns(col)
                value = Me.GetReaderValue( reader, col1)

                If value Is Nothing Then
                    stringValue = "null"
                Else
                    If Not col1.FormatDetected Then
                        col1.FormatDetected = True
                        If Me.DetectDatesInStrings Then
                            col1.FormatType = DataReaderConverterBase.DetectActualStringFormat( value, col1.FormatType)
                        End If
                    End If
                    stringValue = Me.GetValue( value, col1, False)
                End If

                sb.Append(val(col))
                sb.Append(stringValue)
                sb.Append(sTerm(col))

            Next

        End While

        ' With no rows nothing is added to Result, not even an empty array.
        If sb.Length = 0 Then Return

        sb.Replace(","c, "["c, 0, 1)
        sb.Append("]"c)
        sb.Append(Me.NewLine)

        '  A single value that is already a Json string is output as is.
        If cols = 1 AndAlso Me.RowNumber = 1 Then
            ' value still holds the only value read; a string that starts with { or [ after
            ' leading whitespace is written as is, without the array and key around it.
            If value Is Nothing Then Exit Sub
            Dim s = TryCast(value, String)

            If s IsNot Nothing AndAlso (s.TrimStart.StartsWith("{", StringComparison.Ordinal) OrElse
                    s.TrimStart.StartsWith("[", StringComparison.Ordinal)) Then
                Me.Result += s
                Return
            End If

        End If

        Me.Result += sb.ToString()

    End Sub


    Private Protected Overrides Function GetBooleanValue(ByVal value As Boolean) As String
        Return value.ToString.ToLowerInvariant
    End Function
    Private Protected Overrides Function GetGuidValue(ByVal value As Guid) As String
        Return """" & value.ToString & """"
    End Function
    Private Protected Overrides Function GetBinaryValue( value As Byte() ) As String
        Return """" & DbCore.DbDataReaderCommonFunctions.ConvertByteArrayToHexString( value, "0x", Nothing) & """"
    End Function
    Private Protected Overrides Function GetBinaryValue( value As String ) As String

        ' Values shorter than three characters are returned unchanged and unquoted.
        If [String].IsNullOrEmpty(value) OrElse value.Length < 3 Then Return value

        ' \xAB becomes "0xAB", and X'AB' becomes "0xAB" by dropping X' and the closing quote; any
        ' other text is encoded as an ordinary string.
        Select Case value.Substring(0, 2)
            Case "0x"
                Return """" & value & """"
            Case "\x"
                Return """0" & value.Substring(1) & """"
            Case "X'"
                Return """0x" & value.Substring(2, value.Length - 3) & """"
        End Select

        Return Me.GetStringValue(value)

    End Function
    Private Protected Overrides Function GetGuidValue(ByVal value As String) As String
        Return """" & value & """"
    End Function

    Private Protected Overrides Function GetStringValue(ByVal value As String) As String
        Return JsonEncode( value)
    End Function

    Friend Shared Function JsonEncode( ByVal value As String) As String

        ' Nothing gives the Json literal null, without quotes.
        If value Is Nothing Then Return "null"

        '  Add a backslash to all chars in the string that require a backslash.
        Dim pos = value.LastIndexOfAny(QuotedChars)
        If pos < 0 Then Return """" & value & """"

        Dim sb = New Text.StringBuilder( value)

        ' Positions are handled from the end backwards, so each insertion only shifts text after
        ' pos and every index found in value still points at the same character in sb.
        While pos >= 0

            ' Control characters are replaced by their escape letter before the backslash goes in,
            ' so CR becomes \r, and other control characters by u and four hex digits. Backslash,
            ' slash and quote simply get a backslash in front: a"b becomes "a\"b".
            Select Case sb(pos)
                Case ChrW( &HD) : sb(pos) = "r"c
                Case ChrW( &HA) : sb(pos) = "n"c
                Case ChrW( &H9) : sb(pos) = "t"c
                Case ChrW( &HC) : sb(pos) = "f"c
                Case "\"c, "/"c, """"c
                Case Else : sb(pos) = "u"c : sb.Insert(pos + 1, AscW(value(pos)).ToString("x4", Globalization.CultureInfo.InvariantCulture))
            End Select

            sb.Insert( pos, "\"c)
            ' Stopping at position 0 keeps the next search from starting at -1.
            If pos = 0 Then Exit While
            pos = value.LastIndexOfAny(QuotedChars, pos - 1)

        End While

        sb.Insert( 0, """"c)
        sb.Append( """"c)
        Return sb.ToString

    End Function


End Class

End Namespace
