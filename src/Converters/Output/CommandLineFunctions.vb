' Parses a parameter string of key=value pairs into a case-insensitive dictionary and turns each
' value into a typed object. GetParameterValues splits the string and passes each value to
' GetExpandedParameterValue. That method resolves built-in time functions, the GetNyseDateTime
' adjustment and "File…(…)" functions, which read a file's name, page number, embedded timestamp,
' last write time or text. Any other value falls back to GetTypedValue. The input file name and
' encoding are passed down every call, so a file function with an empty argument works on the
' input file.
Imports System.Text
Namespace Converters.Output
''' <summary>
''' Common utility functions for command line parameters (IDictionary(Of String, Object)).
''' </summary>
Friend NotInheritable Class CommandLineFunctions
    ''' <summary>
    ''' The private constructor blocks instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>Gets command values from a string.</summary>
    Friend Shared Function GetCommandValues(parameters As String, inputFileName As String, inputEncoding As Encoding) As IDictionary(Of String, Object)
        ' Keys compare without case, so "Name=1;name=2" yields one entry; with overwrite set to
        ' True the later value, 2, wins.
        Dim x As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        AddCommandValues(x, parameters, inputFileName, inputEncoding, True)
        Return x
    End Function
    ''' <summary>Adds command values from a string.</summary>
    Friend Shared Sub AddCommandValues(commandValues As IDictionary(Of String, Object), parameters As String, inputFileName As String, inputEncoding As Encoding, ovewrite As Boolean)
        Dim p As IList(Of KeyValuePair(Of String, Object)) = CommandLineFunctions.GetParameterValues(parameters, inputFileName, inputEncoding)
        For Each v As KeyValuePair(Of String, Object) In p
            ' With ovewrite False, keys already present are kept, and so is the first of any
            ' duplicate key within the same string, because it exists by the time the second one
            ' arrives.
            If ovewrite OrElse Not commandValues.ContainsKey(v.Key) Then
                commandValues(v.Key) = v.Value
            End If
        Next
    End Sub
    ''' <summary>Gets a list of parameters from a string.</summary>
    Friend Shared Function GetParameterValues(parameters As String, inputFileName As String, inputEncoding As Encoding) As IList(Of KeyValuePair(Of String, Object))
        ' Pairs keep their source order and duplicates are allowed here; de-duplication happens
        ' only when AddCommandValues writes them into the dictionary.
        Dim y As New List(Of KeyValuePair(Of String, Object))
        If String.IsNullOrEmpty(parameters) Then Return y
        ' Gets semicolon separated parameters.
        Dim equalList As String() = parameters.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Gets comma separated parameters.
        Dim commaList As String() = parameters.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        ' Gets the list of parameters
        Dim z As String() = If(equalList.Length >= commaList.Length, equalList, commaList)
        ' The separator is whichever split gives more pieces, and a tie goes to semicolons:
        ' "a=1,b=2" splits into 2 by commas and 1 by semicolons, so commas are used. Keys and
        ' values are not trimmed.
        For j As Integer = 0 To z.Length - 1
            ' Only the first "=" splits key from value, so "f=a=b" gives key "f" and value "a=b".
            Dim e As Integer = z(j).IndexOf("="c)
            If e < 0 Then
                ' "=" not found
                y.Add(New KeyValuePair(Of String, Object)(z(j), Nothing))
            ElseIf e = z(j).Length - 1 Then
                ' Last character is "="
                y.Add(New KeyValuePair(Of String, Object)(z(j).Substring(0, e), Nothing))
            Else
                ' Adds a parameter
                y.Add(New KeyValuePair(Of String, Object)(z(j).Substring(0, e), GetExpandedParameterValue(z(j).Substring(e + 1), inputFileName, inputEncoding)))
            End If
        Next
        Return y
    End Function
    ''' <summary>Gets the expanded parameter value: typed result value or functions.</summary>
    Friend Shared Function GetExpandedParameterValue(value As String, inputFileName As String, inputEncoding As Encoding) As Object
        ' Function names match case-insensitively and only in the exact argument-less form, e.g.
        ' "now()" but not "NOW( )".
        If String.IsNullOrEmpty(value) Then Return value
        ' Verifies if function.
        Select Case value.ToUpperInvariant
            Case "UTCNOW()", "UTCDATETIME()"
                Return Date.UtcNow
            Case "UTCDATE()"
                Return Date.UtcNow.Date
            Case "UTCTIME()"
                Return Date.UtcNow.TimeOfDay
            Case "NOW()", "DATETIME()"
                Return Date.Now
            Case "DATE()"
                Return Date.Now.Date
            Case "TIME()"
                Return Date.Now.TimeOfDay
            Case "NYSEDATETIME()"
                Return GetNyseDateTime(Date.Now)
            Case "NYSEDATE()"
                Return GetNyseDateTime(Date.Now).Date
            Case "NYSETIME()"
                Return GetNyseDateTime(Date.Now).TimeOfDay
            Case Else
                ' Anything starting with "File" and ending in ")" is treated as a file function.
                ' An unrecognised one, such as "FileFoo(x)", comes back as the raw string and is
                ' not typed.
                If value.StartsWith("File", StringComparison.OrdinalIgnoreCase) AndAlso value.EndsWith(")", StringComparison.Ordinal) Then
                    Return GetFileParameterValue(value, inputFileName, inputEncoding)
                Else
                    Return GetTypedValue(value)
                End If
        End Select
    End Function
    ''' <summary>Gets a typed value from a string: string, number or date.</summary>
    Friend Shared Function GetTypedValue(s As String) As Object
        If String.IsNullOrEmpty(s) Then Return Nothing
        ' Verifies a number.
        Dim a As Double
        ' Number parsing runs before date parsing, so a numeric string never becomes a date. Every
        ' number is returned as a Double: "42" gives 42.0.
        If IsNumeric(s) AndAlso Double.TryParse(s, a) Then Return a
        ' Verifies if a date.
        Dim d As Date
        If IsDate(s) AndAlso Date.TryParse(s, d) Then Return d
        ' Returns the original string.
        Return s
    End Function
    ''' <summary>
    ''' Functions that only use a name are handled before the File.Exists check, so they work for
    ''' files that do not exist. Functions that need the last write time or the text return Nothing
    ''' when the file is missing. The "(" in each prefix keeps names like "FileDate(" and
    ''' "FileDateTime(" from matching each other.
    ''' </summary>
    Private Shared Function GetFileParameterValue(value As String, inputFileName As String, inputEncoding As Encoding) As Object
        If Not value.EndsWith(")", StringComparison.Ordinal) Then Return value
        If Not value.StartsWith("File", StringComparison.OrdinalIgnoreCase) Then Return value
        ' Gets the file name from the value or the parameter one.
        Dim s As String = GetFunctionFileName(value, inputFileName)
        If String.IsNullOrEmpty(s) Then
            ' With no file name at all, FilePage still defaults to page 1.
            If value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then Return 1
            Return Nothing
        ElseIf value.StartsWith("FileName(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.Path.GetFileName(s)
        ElseIf value.StartsWith("FileNameWithoutExtension(", StringComparison.OrdinalIgnoreCase) OrElse value.StartsWith("FileNameOnly(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.Path.GetFileNameWithoutExtension(s)
        ElseIf value.StartsWith("FileNameWithoutPage(", StringComparison.OrdinalIgnoreCase) Then
            ' Removes "-" + digits
            Dim t As String = IO.Path.GetFileNameWithoutExtension(s)
            If String.IsNullOrEmpty(t) Then
                Return t
            Else
                ' Strips a numeric suffix after the last hyphen: "report-12.pdf" gives "report".
                ' "report-a" and "-12" are returned whole, because the suffix is not an integer or
                ' the hyphen is at position 0.
                Dim i As Integer = t.LastIndexOf("-"c)
                Dim n As Integer
                If i > 0 AndAlso i < t.Length - 1 AndAlso Integer.TryParse(t.Substring(i + 1), n) Then
                    Return t.Substring(0, i)
                Else
                    Return t
                End If
            End If
        ElseIf value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then
            ' Gets the digits after "-"
            Dim t As String = IO.Path.GetFileNameWithoutExtension(inputFileName)
            If String.IsNullOrEmpty(t) Then
                Return 1
            Else
                Dim i As Integer = t.LastIndexOf("-"c)
                Dim n As Integer
                If i > 0 AndAlso i < t.Length - 1 AndAlso Integer.TryParse(t.Substring(i + 1), n) Then
                    Return n
                Else
                    Return 1
                End If
            End If
        ElseIf value.StartsWith("FileNameDateTime(", StringComparison.OrdinalIgnoreCase) Then
            Dim dt As DateTime
            ' The timestamp comes from the input file's name without its extension. Nothing is
            ' returned when no candidate parses.
            If GetFileNameDateTime(IO.Path.GetFileNameWithoutExtension(inputFileName), dt) Then Return dt
            Return Nothing
        ElseIf value.StartsWith("FileNameDate(", StringComparison.OrdinalIgnoreCase) Then
            Dim dt As DateTime
            If GetFileNameDateTime(IO.Path.GetFileNameWithoutExtension(inputFileName), dt) Then Return dt.Date
            Return Nothing
        ElseIf value.StartsWith("FileNameTime(", StringComparison.OrdinalIgnoreCase) Then
            Dim dt As DateTime
            If GetFileNameDateTime(IO.Path.GetFileNameWithoutExtension(inputFileName), dt) Then Return dt.TimeOfDay
            Return Nothing
        ElseIf Not IO.File.Exists(s) Then
            Return Nothing
        ElseIf value.StartsWith("FileDateTime(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTime(s)
        ElseIf value.StartsWith("FileDate(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTime(s).Date
        ElseIf value.StartsWith("FileTime(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTime(s).TimeOfDay
        ElseIf value.StartsWith("FileDateTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTimeUtc(s)
        ElseIf value.StartsWith("FileDateUtc(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTimeUtc(s).Date
        ElseIf value.StartsWith("FileTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
            Return IO.File.GetLastWriteTimeUtc(s).TimeOfDay
        ElseIf value.StartsWith("FileDateTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
            Return GetNyseDateTime(IO.File.GetLastWriteTime(s))
        ElseIf value.StartsWith("FileDateNyse(", StringComparison.OrdinalIgnoreCase) Then
            Return GetNyseDateTime(IO.File.GetLastWriteTime(s)).Date
        ElseIf value.StartsWith("FileTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
            Return GetNyseDateTime(IO.File.GetLastWriteTime(s)).TimeOfDay
        ElseIf value.StartsWith("FileText(", StringComparison.OrdinalIgnoreCase) Then
            ' With no encoding given, ReadAllText detects the encoding itself.
            If inputEncoding Is Nothing Then
                Return IO.File.ReadAllText(s)
            Else
                Return IO.File.ReadAllText(s, inputEncoding)
            End If
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' Builds candidate substrings for each length in 15, 14, 10, 8, 6, longest first. For each
    ''' length it takes first the characters right after the last hyphen, when that many exist, then
    ''' the last characters of the name. The first candidate that parses exactly with any format in
    ''' f, under the invariant culture, is returned in dt.
    ''' </summary>
    Private Shared Function GetFileNameDateTime(s As String, ByRef dt As DateTime) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        Dim f As String() = {"yyyyMMddHHmmss", "yyyyMMdd-HHmmss", "yyyyMMddTHHmmss", "yyyy-MM-dd", "yyyyMMdd", "HHmmss"}
        Dim i As Integer() = {15, 14, 10, 8, 6}
        Dim k As New List(Of String)
        Dim m As Integer = s.LastIndexOf("-"c)
        For Each n As Integer In i
            If m > 0 AndAlso m < s.Length - n Then
                k.Add(s.Substring(m + 1, n))
            End If
            If s.Length >= n Then
                k.Add(s.Substring(s.Length - n, n))
            End If
        Next
        For Each t As String In k
            ' NoCurrentDateDefault makes a time-only match such as "HHmmss" fall on the minimum
            ' date rather than today.
            If DateTime.TryParseExact(t, f, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' An empty or missing argument in the function call falls back to the given file name.
    ''' </summary>
    Private Shared Function GetFunctionFileName(s As String, fileName As String) As String
        s = GetFunctionFileName(s)
        Return If(String.IsNullOrEmpty(s), fileName, s)
    End Function
    Private Shared Function GetFunctionFileName(s As String) As String
        If String.IsNullOrEmpty(s) Then Return Nothing
        Dim i As Integer = s.IndexOf("("c)
        ' Returns Nothing when there is no "(", nothing between the parentheses, or no closing
        ' ")". For example, "FileName()" has "(" at index 8 of 10 characters.
        If i < 0 OrElse i >= s.Length - 2 OrElse Not s.EndsWith(")", StringComparison.Ordinal) Then Return Nothing
        s = s.Substring(i + 1, s.Length - i - 2)
        ' "FileName('')" counts as empty. Surrounding single quotes are removed, so
        ' "FileText('a.txt')" gives "a.txt".
        If s = "''" Then Return Nothing
        If s.StartsWith("'", StringComparison.Ordinal) AndAlso s.EndsWith("'", StringComparison.Ordinal) Then
            s = s.Substring(1, s.Length - 2)
        End If
        Return s
    End Function
    ''' <summary>Gets the NYSE previous datetime.</summary>
    Friend Shared Function GetNyseDateTime(value As Date) As Date
        Dim x As Date = value
        ' Converts the local time to the "Eastern Standard Time" zone. If the zone id cannot be
        ' resolved and the conversion throws, the unconverted value is returned without any
        ' weekday adjustment.
        Try
            ' Eastern Standard Time (GMT-05:00).
            x = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(value, TimeZoneInfo.Local.Id, "Eastern Standard Time")
        Catch ex As Exception
            Return x
        End Try
        ' Gets previous closing.
        Select Case x.DayOfWeek
            Case DayOfWeek.Monday
                If x.TimeOfDay < New TimeSpan(9, 30, 0) Then Return x.Date.AddDays(-2).AddSeconds(-1)
            Case DayOfWeek.Sunday
                Return x.Date.AddDays(-1).AddSeconds(-1)
            Case DayOfWeek.Saturday
                Return x.Date.AddSeconds(-1)
        End Select
        ' On any other day, a time before 09:30 maps to 23:59:59 of the previous day; otherwise
        ' the converted time is returned unchanged.
        Return If(x.TimeOfDay < New TimeSpan(9, 30, 0), x.Date.AddSeconds(-1), x)
    End Function
End Class
End Namespace
