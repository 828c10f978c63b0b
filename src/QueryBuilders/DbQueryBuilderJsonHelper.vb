' Serializes builder parameters and row values as JSON text for the query builders. GetJsonColumns
' and GetJsonValues walk the same parameter list. Both store a JSON-encoded Name in a parameter's
' SqlName when it is empty, so the column array and the keys of value objects match. Each value
' goes through GetJsonValue, which picks a JSON form from the parameter's Excel type, and every
' string output ends in JsonEncode.
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Friend NotInheritable Class DbQueryBuilderJsonHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' These characters get a backslash escape in JsonEncode; CR, LF, tab and form feed are written
    ''' as r, n, t and f, other control characters as u and four hex digits.
    ''' </summary>
    Private Shared ReadOnly QuotedChars As Char() = Enumerable.Range(0, 32).Select(Function(i) ChrW(i)).Concat({"\"c, "/"c, """"c}).ToArray

    ''' <summary>
    ''' Produces a JSON array of the parameters' SqlName values, such as ["a","b"]. A null list
    ''' gives Nothing rather than an empty array.
    ''' </summary>
    Friend Shared Function GetJsonColumns(ByVal fields As IList(Of DbQueryBuilderParameter)) As String
        If fields Is Nothing Then Return Nothing

        Dim builder As New StringBuilder
        builder.Append("["c)
        For Each parameter As DbQueryBuilderParameter In fields
            ' A length above 1 means an item already follows the opening bracket, so a comma is
            ' needed first.
            If builder.Length > 1 Then
                builder.Append(","c)
            End If
            If String.IsNullOrEmpty(parameter.SqlName) Then
                parameter.SqlName = JsonEncode(parameter.Name)
            End If
            builder.Append(parameter.SqlName)
        Next
        builder.Append("]"c)
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Builds one row as a JSON array, or as an object keyed by SqlName when asObject is set. A
    ''' null field list yields the literal null.
    ''' </summary>
    Friend Shared Function GetJsonValues(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer, ByVal inverseArray As Boolean, ByVal culture As CultureInfo, ByVal rowNumberOffset As Integer, ByVal fields As IList(Of DbQueryBuilderParameter), ByVal asObject As Boolean) As String
        If fields Is Nothing Then Return "null"

        Dim builder As New StringBuilder
        builder.Append(If(asObject, "{"c, "["c))
        For Each f As DbQueryBuilderParameter In fields
            Dim value As Object
            Dim currentCulture As CultureInfo = culture
            ' A non-negative TableColumn reads the source table; otherwise a positive LoadedColumn
            ' reads the loaded data. inverseArray swaps the two indexes, so the arrays are
            ' addressed column first.
            If f.TableColumn >= 0 Then
                value = If(inverseArray, tableData(f.TableColumn, tableRow), tableData(tableRow, f.TableColumn))
            ElseIf f.LoadedColumn > 0 Then
                value = If(inverseArray, loadedData(f.LoadedColumn, loadedRow), loadedData(loadedRow, f.LoadedColumn))
            Else
                ' Other values come from the arguments or the parameter: -3 gives row, -2 gives
                ' tableRow plus rowNumberOffset (tableRow 4 with offset 1 gives 5), and any other
                ' number gives the fixed Value. These values are converted with no culture.
                Select Case f.TableColumn
                    Case -3
                        value = row
                    Case -2
                        value = tableRow + rowNumberOffset
                    Case Else
                        value = f.Value
                End Select
                currentCulture = Nothing
            End If
            If String.IsNullOrEmpty(f.SqlName) Then
                f.SqlName = JsonEncode(f.Name)
            End If
            If builder.Length > 1 Then
                builder.Append(","c)
            End If
            If asObject Then
                builder.Append(f.SqlName)
                builder.Append(":"c)
            End If
            builder.Append(GetJsonValue(value, f.ExcelType, currentCulture))
        Next
        builder.Append(If(asObject, "}"c, "]"c))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' When excelType is Unknown, the detected type is written back through the ByRef argument,
    ''' while Object is detected again on every call. Any other declared type must parse through
    ''' TryParseExcelValue; otherwise the raw text is emitted as a JSON string.
    ''' </summary>
    Friend Shared Function GetJsonValue(ByVal value As Object, ByRef excelType As DbExcelType, ByVal culture As CultureInfo) As String
        If value Is Nothing Then Return "null"
        Dim val As Object = value
        Dim type As DbExcelType = excelType
        If excelType = DbExcelType.Object Then
            type = DbSqlValueHelper.GetExcelType(value)
        ElseIf excelType = DbExcelType.Unknown Then
            type = DbSqlValueHelper.GetExcelType(value)
            excelType = type
        ElseIf Not ExcelValueHelper.TryParseExcelValue(value, excelType, culture, val) Then
            Return JsonEncode(value.ToString)
        End If
        Select Case type
            Case DbExcelType.Double, DbExcelType.Integer
                ' Numbers use the invariant culture, so the decimal separator is always a dot.
                Return Convert.ToString(val, CultureInfo.InvariantCulture)
            Case DbExcelType.Date
                Return CDate(val).ToString("'""'yyyy'-'MM'-'dd'""'", CultureInfo.InvariantCulture)
            Case DbExcelType.DateTime
                Dim dateTime = CDate(val)
                ' Precision follows the ticks. Whole seconds print no fraction, a whole number of
                ' milliseconds prints three digits, and any finer remainder prints seven. For
                ' 12:00:00.5 the remainder per second is 5,000,000 ticks and per millisecond 0,
                ' giving .500.
                Dim useTicks As Boolean = dateTime.Ticks Mod TimeSpan.TicksPerSecond > 0
                If useTicks AndAlso dateTime.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
                    Return dateTime.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'", CultureInfo.InvariantCulture)
                ElseIf useTicks Then
                    Return dateTime.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'", CultureInfo.InvariantCulture)
                Else
                    Return dateTime.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'", CultureInfo.InvariantCulture)
                End If
            Case DbExcelType.Time
                Dim timeValue As TimeSpan = CType(val, TimeSpan)
                ' The time span follows the same precision rule as DateTime.
                Dim useTicks As Boolean = timeValue.Ticks Mod TimeSpan.TicksPerSecond > 0
                If useTicks AndAlso timeValue.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
                    Return timeValue.ToString("'""'hh':'mm':'ss'.'fffffff'""'", CultureInfo.InvariantCulture)
                ElseIf useTicks Then
                    Return timeValue.ToString("'""'hh':'mm':'ss'.'fff'""'", CultureInfo.InvariantCulture)
                Else
                    Return timeValue.ToString("'""'hh':'mm':'ss'""'", CultureInfo.InvariantCulture)
                End If
            Case DbExcelType.DateTimeOffset
                Dim offsetValue As DateTimeOffset = CType(val, DateTimeOffset)
                ' The same precision rule applies here, and zzz appends the offset, such as
                ' +02:00.
                Dim useTicks As Boolean = offsetValue.Ticks Mod TimeSpan.TicksPerSecond > 0
                If useTicks AndAlso offsetValue.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
                    Return offsetValue.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'", CultureInfo.InvariantCulture)
                ElseIf useTicks Then
                    Return offsetValue.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'", CultureInfo.InvariantCulture)
                Else
                    Return offsetValue.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'", CultureInfo.InvariantCulture)
                End If
            Case DbExcelType.Boolean
                ' Booleans become the numbers 1 and 0, not JSON true and false.
                Return If(CBool(val), "1", "0")
            Case DbExcelType.Guid
                Return """" & CType(val, System.Guid).ToString & """"
            Case Else
                Return JsonEncode(val.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Returns a quoted JSON string, or the literal null for Nothing. Text without special
    ''' characters is only wrapped in quotes.
    ''' </summary>
    Friend Shared Function JsonEncode(ByVal value As String) As String
        Dim builder As StringBuilder
        If value Is Nothing Then
            Return "null"
        End If
        Dim index As Integer = value.LastIndexOfAny(QuotedChars)
        If index < 0 Then
            Return """" & value & """"
        End If
        builder = New StringBuilder(value)
        ' Scanning from the end leaves every position before index unchanged in the builder, so
        ' value(index) still reads the original character while escapes are inserted. For "ab", a
        ' tab, then "c", the tab at position 2 becomes t and a backslash is inserted before it.
        While index >= 0
            Select Case builder.Chars(index)
                Case ControlChars.Cr
                    builder(index) = "r"c
                Case ControlChars.Lf
                    builder(index) = "n"c
                Case ControlChars.Tab
                    builder(index) = "t"c
                Case ControlChars.FormFeed
                    builder(index) = "f"c
                ' Backslash, slash and quote keep their character and only get the backslash
                ' inserted below.
                Case "\"c, "/"c, """"c
                Case Else
                    builder(index) = "u"c
                    builder.Insert(index + 1, AscW(value(index)).ToString("x4", CultureInfo.InvariantCulture))
            End Select
            builder.Insert(index, "\"c)
            ' Stops at the start, since LastIndexOfAny with a start index of -1 would throw.
            If index = 0 Then Exit While
            index = value.LastIndexOfAny(QuotedChars, index - 1)
        End While
        builder.Insert(0, """"c)
        builder.Append(""""c)
        Return builder.ToString
    End Function

End Class
End Namespace
