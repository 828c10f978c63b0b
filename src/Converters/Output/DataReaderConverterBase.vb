' Turns rows from a database reader or a two-dimensional object array into display strings, for
' derived converters that write the actual output. ConvertDataReader and ConvertArray first derive
' every date, time and time-span format from OutputCulture and the base formats, then pass each
' source, wrapped as an IDataSource, to the overridable DoConvertDataReader. Helpers available to
' an override split the work: CalculateOutputColumns builds OutputColumns from the requested
' columns, aliases and constant values; CalculateOutputFormats picks a format type per column;
' GetReaderValue and GetValue render each cell. SetOutputColumns and AddValues must be called
' before a conversion, because CalculateOutputColumns reads the lists they fill.
Imports Galtario.Data.DbCore

Namespace Converters.Output
''' <summary>
''' Base class to format a DataReader or an array with the column values
'''    used for SQL queries of SELECT type
''' </summary>
Friend Class DataReaderConverterBase
    Implements IDataReaderConverter

    ''' <summary>
    ''' Read only by the DateTimeOffset formatter, which converts values to offset zero for one
    ''' server type.
    ''' </summary>
    Public Property ServerType As DbServerType Implements IDataReaderConverter.ServerType

    ''' <summary>
    ''' These three defaults are copied into DateTimeFormat, DateFormat and TimeFormat by
    ''' SetOutputFormats when those are empty; "G" and "d" are standard .NET specifiers, so their
    ''' result follows OutputCulture.
    ''' </summary>
    Friend Property DefaultDateTimeFormat As String = "G"
    Friend Property DefaultDateFormat As String = "d"
    Friend Property DefaultTimeFormat As String = "HH:mm:ss"

    ''' <summary>
    ''' First character of OutputCulture's decimal separator, refreshed by SetOutputFormats;
    ''' GetFormattedNumber searches for it to count fractional digits, so it must match the culture
    ''' the numbers are printed with.
    ''' </summary>
    Private DecimalSeparator As Char = "."c
    ''' <summary>
    ''' Stays Nothing until the first conversion, where SetOutputFormats falls back to the invariant
    ''' culture.
    ''' </summary>
    Friend Property OutputCulture As Globalization.CultureInfo
    ''' <summary>
    ''' The suffixed fields are derived in SetOutputFormats: names ending in 3 add milliseconds,
    ''' those ending in 7 add all seven tick digits, and the Tz variants append the UTC offset.
    ''' </summary>
    Public DateFormat As String
    Public TimeFormat As String, TimeFormat3 As String, TimeFormat7 As String
    Public TimeFormatTz As String, TimeFormatTz3 As String, TimeFormatTz7 As String
    Public TimeSpanFormat As String, TimeSpanFormat3 As String, TimeSpanFormat7 As String
    Public DateTimeFormat As String, DateTimeFormat3 As String, DateTimeFormat7 As String
    Public DateTimeOffsetFormat As String, DateTimeOffsetFormat3 As String, DateTimeOffsetFormat7 As String

    ''' <summary>
    ''' If true, don't include the row number
    ''' </summary>
    Public Property SkipRowNumber As Boolean = True
    Public Property SkipHeaderOutput As Boolean = False
    ''' <summary>
    ''' The NewLine string to use in the output when concatenating rows 
    ''' </summary>
    Public Property NewLine As String = Environment.NewLine

    ''' <summary>
    ''' When True, Decimal values keep every digit from "G29" and skip the Single-based shortening
    ''' in GetFormattedNumber.
    ''' </summary>
    Friend Property NoRound As Boolean
    ''' <summary>
    ''' Maximum number of records to output (-1 for no limit)
    ''' </summary>
    Friend Property Limit As Integer
    ''' <summary>
    ''' First row to output when applying Limit (0-based)
    ''' </summary>
    Friend Property Offset As Integer
    ''' <summary>
    ''' if true the output is going to be a single stream
    ''' if false each table or resultset must start from zero when putting
    '''  items in a buffer
    ''' If filtering is set to true it must be single task
    ''' </summary>
    Friend Property IsSingleTask As Boolean
    ''' <summary>
    ''' If IsSingleTask is true this must contain the result when all the tasks complete
    ''' </summary>
    Public Property Result As String Implements IDataReaderConverter.Result

    Public Property DetectDatesInStrings As Boolean Implements IDataReaderConverter.DetectDatesInStrings

    ''' <summary>
    ''' A format is accepted when formatting the current time with it raises neither FormatException
    ''' nor ArgumentOutOfRangeException; other exceptions propagate to the caller.
    ''' </summary>
    Private Function CheckFormat(value As String) As Boolean
        ' Value is optional
        If String.IsNullOrEmpty(value) Then
            ' An empty value passes, so the setter clears the field and SetOutputFormats later
            ' replaces it with the default.
            Return True
        End If
        Try
            ' The result is discarded; the call only proves that the pattern is usable. While
            ' OutputCulture is still Nothing, .NET uses the current culture here.
            Now.ToString(value, OutputCulture)
            Return True
        Catch ex As FormatException
        Catch ex As ArgumentOutOfRangeException
        End Try
        ' Reached only after one of the two caught exceptions, so the setter leaves the previous
        ' format in place.
        Return False
    End Function

    ''' <summary>
    ''' Only the base formats can be set; the 3, 7, Tz and offset variants are rebuilt from them on
    ''' every conversion, so changing them between conversions takes effect next time.
    ''' </summary>
    Public Sub SetDateTimeFormat(value As String)
        If CheckFormat(value) Then
            DateTimeFormat = value
        End If
    End Sub
    Public Sub SetDateFormat(value As String)
        If CheckFormat(value) Then
            DateFormat = value
        End If
    End Sub
    Public Sub SetTimeFormat(value As String)
        If CheckFormat(value) Then
            TimeFormat = value
        End If
    End Sub
    ''' <summary>
    ''' Runs at the start of each ConvertDataReader and ConvertArray call, so every format field is
    ''' set before GetValue reads any of them.
    ''' </summary>
    Private Sub SetOutputFormats()
        If OutputCulture Is Nothing Then OutputCulture = Globalization.CultureInfo.InvariantCulture
        ' With an empty separator the previous character, '.' at first, is kept.
        If Not String.IsNullOrEmpty(OutputCulture.NumberFormat.NumberDecimalSeparator) Then
            DecimalSeparator = OutputCulture.NumberFormat.NumberDecimalSeparator(0)
        End If
        If String.IsNullOrEmpty(DateFormat) Then
            DateFormat = DefaultDateFormat
        End If
        If String.IsNullOrEmpty(TimeFormat) Then
            TimeFormat = DefaultTimeFormat
        End If
        If String.IsNullOrEmpty(DateTimeFormat) Then
            DateTimeFormat = DefaultDateTimeFormat
        End If

        ' Fraction digits are inserted after "ss"; from the default "HH:mm:ss" this gives
        ' "HH:mm:ss.fff", "HH:mm:ss.fffffff" and, with the offset, "HH:mm:ss zzz". A pattern
        ' without "ss", such as the default "G", is left unchanged in every variant.
        TimeFormat3 = TimeFormat.Replace("ss", "ss.fff")
        TimeFormat7 = TimeFormat.Replace("ss", "ss.fffffff")
        TimeFormatTz = TimeFormat & " zzz"
        TimeFormatTz3 = TimeFormat3 & " zzz"
        TimeFormatTz7 = TimeFormat7 & " zzz"
        DateTimeFormat3 = DateTimeFormat.Replace("ss", "ss.fff")
        DateTimeFormat7 = DateTimeFormat.Replace("ss", "ss.fffffff")
        ' The offset follows the seconds directly when the pattern has a 'T' after its first
        ' character, otherwise after a space: "yyyy-MM-dd'T'HH:mm:ss" becomes
        ' "yyyy-MM-dd'T'HH:mm:sszzz", while "yyyy-MM-dd HH:mm:ss" becomes "yyyy-MM-dd HH:mm:ss
        ' zzz".
        DateTimeOffsetFormat = DateTimeFormat.Replace("ss", "ss" & If(DateTimeFormat.IndexOf("T"c) > 0, "zzz", " zzz"))
        DateTimeOffsetFormat3 = DateTimeOffsetFormat.Replace("ss", "ss.fff")
        DateTimeOffsetFormat7 = DateTimeOffsetFormat.Replace("ss", "ss.fffffff")
        ' TimeSpan custom formats need literal separators and use "hh": "HH:mm:ss" becomes "hh:mm"
        ' then "hh':'mm':'ss". The last two replacements turn separators that were already escaped
        ' or quoted back into a single quoted ':'.
        TimeSpanFormat = TimeFormat.Replace("H", "h").Replace(":", "':'").Replace("\':'", "':'").Replace("'':''", "':'")
        TimeSpanFormat3 = TimeSpanFormat.Replace("ss", "ss'.'fff")
        TimeSpanFormat7 = TimeSpanFormat.Replace("ss", "ss'.'fffffff")
    End Sub

    ''' <summary>
    ''' Header text of the generated row-number column; its source name is always "_RowNum".
    ''' </summary>
    Private Protected RowNumName As String = "#"
    ''' <summary>
    ''' Value returned for any output column whose DataIndex is -1.
    ''' </summary>
    Protected RowNumber As Integer

    ''' <summary>
    ''' Patterns for recognising ISO-like strings under the invariant culture; "FFFFFFF" accepts
    ''' zero to seven fraction digits, so each pattern matches both with and without fractional
    ''' seconds.
    ''' </summary>
    Private Shared ReadOnly StringDateTimeOffsetFormats As String() = {
        "yyyy-MM-dd HH:mm:ss zzz", "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz",
        "yyyy-MM-dd HH:mm:sszzz", "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz",
        "yyyy-MM-dd'T'HH:mm:sszzz", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz"
    }
    Private Shared ReadOnly StringDateTimeFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}
    Private Shared ReadOnly StringDateFormats As String() = {"yyyy-MM-dd"}
    Private Shared ReadOnly StringTimeFormats As String() = {"HH:mm:ss", "HH:mm:ss.FFFFFFF"}
    ''' <summary>
    ''' "zz" matches an hour-only offset such as +02, a time-of-day with a zone.
    ''' </summary>
    Private Shared ReadOnly StringTimeTzFormats As String() = {"HH:mm:sszz", "HH:mm:ss.FFFFFFFzz"}

    ''' <summary>
    ''' Keys are source column names; a matching entry overrides type detection in
    ''' DetectOutputFormatByDbType. The default dictionary compares keys case-sensitively, unlike
    ''' the lookups in CalculateOutputColumns.
    ''' </summary>
    Public Property ColumnTypes As IDictionary(Of String, DbTypeEx) = New Dictionary(Of String, DbTypeEx)(4) Implements IDataReaderConverter.ColumnTypes
    ''' <summary>
    ''' Columns and Aliases are parallel lists of equal length, filled only by SetOutputColumns; an
    ''' empty Columns list means every field of the source is output.
    ''' </summary>
    Private ReadOnly Columns As New List(Of String), Aliases As New List(Of String)
    ''' <summary>
    ''' Rebuilt for each source by CalculateOutputColumns; each entry records where its value comes
    ''' from (DataIndex) and how it is rendered (FormatType, Format).
    ''' </summary>
    Friend ReadOnly OutputColumns As New List(Of OutputColumn)
    ''' <summary>
    ''' Indexed by the integer value of a DbTypeEx, so positions must stay in the enum's declaration
    ''' order; adding an enum member needs an entry at the matching position.
    ''' </summary>
    Private ReadOnly DbTypeOutputFormatTypes As OutputFormatType() = {
            OutputFormatType.Object, OutputFormatType.String, OutputFormatType.String, OutputFormatType.Binary,
            OutputFormatType.Binary, OutputFormatType.Boolean, OutputFormatType.Integer, OutputFormatType.Double,
            OutputFormatType.Date, OutputFormatType.DateTimeUnknown, OutputFormatType.DateTimeUnknown, OutputFormatType.DateTimeOffset,
            OutputFormatType.Double, OutputFormatType.Double, OutputFormatType.TimeSpan, OutputFormatType.Guid,
            OutputFormatType.Binary, OutputFormatType.Integer, OutputFormatType.Integer, OutputFormatType.Integer,
            OutputFormatType.String, OutputFormatType.Object, OutputFormatType.Object, OutputFormatType.Integer,
            OutputFormatType.Double, OutputFormatType.Binary, OutputFormatType.String, OutputFormatType.String,
            OutputFormatType.TimeSpan, OutputFormatType.Integer, OutputFormatType.Integer, OutputFormatType.Integer,
            OutputFormatType.Double, OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
            OutputFormatType.String, OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
            OutputFormatType.String, OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
            OutputFormatType.String, OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
            OutputFormatType.String, OutputFormatType.String, OutputFormatType.Object
        }

    ''' <summary>
    ''' A reader without fields produces nothing, not even format setup.
    ''' </summary>
    Public Sub ConvertDataReader(reader As System.Data.Common.DbDataReader) Implements IDataReaderConverter.ConvertDataReader
        If reader Is Nothing OrElse reader.FieldCount = 0 Then Exit Sub
        SetOutputFormats()
        Do
            ' Each result set gets its own wrapper; Do...Loop While processes the current set
            ' before NextResult advances, so a single-set reader is converted once.
            Dim rdr As New DataReaderSource(reader)
            DoConvertDataReader(rdr)
        Loop While reader.NextResult()
    End Sub

    ''' <summary>
    ''' Unlike ConvertDataReader there is no null or empty guard; whether the first row holds
    ''' headers is decided later by SetArrayHasHeaders.
    ''' </summary>
    Public Sub ConvertArray(data(,) As Object, transposed As Boolean) Implements IDataReaderConverter.ConvertArray
        SetOutputFormats()
        Dim src As New ArrayDataSource(data, transposed)
        DoConvertDataReader(src)
    End Sub

    ''' <summary>
    ''' Does nothing here; an override supplies the per-source output, called once per result set or
    ''' once for an array.
    ''' </summary>
    Private Protected Overridable Sub DoConvertDataReader(reader As IDataSource)

    End Sub

    ''' <summary>
    ''' Previous columns, aliases and computed OutputColumns are all discarded first, so a null or
    ''' empty list returns to outputting all source fields.
    ''' </summary>
    Public Sub SetOutputColumns(columns As IList(Of String), aliases As IList(Of String)) Implements IDataReaderConverter.SetOutputColumns
        Me.Columns.Clear()
        Me.Aliases.Clear()
        Me.OutputColumns.Clear()
        If columns Is Nothing OrElse columns.Count = 0 Then
            Exit Sub
        End If
        Me.Columns.AddRange(columns)
        ' Missing aliases fall back to the column names themselves.
        If aliases Is Nothing OrElse aliases.Count = 0 Then
            Me.Aliases.AddRange(columns)
        ElseIf aliases.Count = Me.Columns.Count Then
            Me.Aliases.AddRange(aliases)
        Else
            ' Aliases are matched by position and padded with column names: columns a, b, c with
            ' aliases X give X, b, c; aliases beyond the column count are ignored.
            For i = 0 To columns.Count - 1
                If i < aliases.Count Then
                    Me.Aliases.Add(aliases(i))
                Else
                    Me.Aliases.Add(columns(i))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Name/value pairs output as constant columns; a key naming a requested column turns that
    ''' column into a constant.
    ''' </summary>
    Private Protected ReadOnly AddedValues As New List(Of KeyValuePair(Of String, Object))
    ''' <summary>
    ''' The previous list is replaced, not merged; passing Nothing makes AddRange throw
    ''' ArgumentNullException after the list is already cleared.
    ''' </summary>
    Public Sub AddValues(values As IList(Of KeyValuePair(Of String, Object))) Implements IDataReaderConverter.AddValues
        AddedValues.Clear()
        AddedValues.AddRange(values)
    End Sub

    ''' <summary>
    ''' Builds OutputColumns in output order. DataIndex -1 means the row number, -2 means a constant
    ''' held in Value, and 0 or more is a field index in the source.
    ''' </summary>
    Private Protected Sub CalculateOutputColumns(reader As IDataSource)
        ' For arrays the header decision must be made before GetName is used to match columns.
        If TypeOf reader Is ArrayDataSource Then
            SetArrayHasHeaders(reader)
        End If
        ' Lookup from source column name, case-insensitive, to its output column; later entries
        ' with the same name overwrite earlier ones, so only the last duplicate can be bound.
        Dim columnsByAlias As New Dictionary(Of String, OutputColumn)(StringComparer.OrdinalIgnoreCase)
        OutputColumns.Clear()
        Dim i As Integer, count As Integer
        If Me.Columns.Count > 0 Then
            'We have a defined list of columns
            count = 0
            For i = 0 To Me.Columns.Count - 1
                ' A requested "_RowNum" column gets the row number; every other column starts as a
                ' constant until a source field or added value claims it.
                Dim outCol As New OutputColumn(Me.Columns(i), Me.Aliases(i),
                                               If(String.Equals(Me.Columns(i), "_RowNum", StringComparison.OrdinalIgnoreCase), -1, -2))
                OutputColumns.Add(outCol)
                Dim name As String = Me.Columns(i)
                ' Empty names are numbered "empty::1", "empty::2" in request order, matching the
                ' same numbering of unnamed source fields below, so the nth empty request binds to
                ' the nth unnamed field.
                If String.IsNullOrEmpty(name) Then
                    count += 1
                    name = "empty::" & count.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
                End If
                columnsByAlias(name) = outCol
            Next
            'Now set the constant values
            For Each av In AddedValues
                Dim outCol As OutputColumn = Nothing
                ' A matched added value fills the column's constant and leaves the lookup, so a
                ' source field of the same name cannot later replace it.
                If columnsByAlias.TryGetValue(av.Key, outCol) Then
                    outCol.Value = av.Value
                    columnsByAlias.Remove(av.Key)
                End If
            Next
            'and assign to the existing columns the index in the reader
            count = 0
            ' Only sources with headers get the "empty::" numbering for unnamed fields.
            If reader.HasHeaders Then
                For i = 0 To reader.FieldCount - 1
                    Dim outCol As OutputColumn = Nothing
                    Dim name As String = reader.GetName(i)
                    If String.IsNullOrEmpty(name) Then
                        'No column name in the resultset (for example "SELECT 1")
                        count += 1
                        name = "empty::" & count.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    ' Requested columns with no matching field keep DataIndex -2 and output their
                    ' constant value.
                    If columnsByAlias.TryGetValue(name, outCol) Then
                        outCol.DataIndex = i
                    End If
                Next
            Else
                For i = 0 To reader.FieldCount - 1
                    Dim outCol As OutputColumn = Nothing
                    If columnsByAlias.TryGetValue(reader.GetName(i), outCol) Then
                        outCol.DataIndex = i
                    End If
                Next
            End If
            ' With an explicit column list the automatic row number and the appending of
            ' unrequested fields below are skipped.
            Exit Sub
        End If
        'Add Row number
        If Not SkipRowNumber Then
            ' Added first, so it is OutputColumns(0) when the leading-field check below binds it.
            Dim rowOutCol As New OutputColumn("_RowNum", RowNumName, -1)
            OutputColumns.Add(rowOutCol)
            columnsByAlias(rowOutCol.SourceColumnName) = rowOutCol
        End If
        For Each av In AddedValues
            ' Each added value becomes a constant column placed before the source fields.
            Dim rowOutCol As New OutputColumn(av.Key, av.Value)
            OutputColumns.Add(rowOutCol)
            columnsByAlias(rowOutCol.SourceColumnName) = rowOutCol
        Next
        ' With no fields the output holds only the row number and constant columns.
        If reader.FieldCount = 0 Then
            Exit Sub
        End If
        Dim skipStart As Boolean
        ' A leading "_RowNum" field is never output as data; it feeds the row-number column when
        ' that is shown and is dropped otherwise.
        If String.Equals(reader.GetName(0), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
            skipStart = True
            If Not SkipRowNumber Then
                OutputColumns(0).DataIndex = 0
            End If
        Else
            skipStart = False
        End If
        For i = If(skipStart, 1, 0) To reader.FieldCount - 1
            Dim name As String = reader.GetName(i)
            ' Unnamed fields get 1-based positional names, e.g. the third field becomes "F3".
            If String.IsNullOrEmpty(name) Then
                name = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                     "F{0}", i + 1)
            End If
            Dim rowOutCol As New OutputColumn(name, i)
            ' Fields whose name is already used by the row number or an added value are skipped,
            ' so the constant wins over the source data.
            If String.IsNullOrEmpty(rowOutCol.SourceColumnName) OrElse Not columnsByAlias.ContainsKey(rowOutCol.SourceColumnName) Then
                OutputColumns.Add(rowOutCol)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Must run after CalculateOutputColumns, since it fills FormatType and Format on the entries
    ''' already in OutputColumns; quoteChar wraps string values in the resulting Format.
    ''' </summary>
    Private Protected Sub CalculateOutputFormats(reader As IDataSource, quoteChar As String)
        If TypeOf reader Is ArrayDataSource Then
            CalculateArrayOutputFormats(reader, quoteChar)
            Exit Sub
        End If
        CalculateDataReaderOutputFormats(reader, quoteChar)
    End Sub

    ''' <summary>
    ''' Sets FormatType and Format for every column bound to a source field; row-number and constant
    ''' columns are left as they are.
    ''' </summary>
    Private Sub CalculateDataReaderOutputFormats(reader As IDataSource, quoteChar As String)
        For Each outCol In OutputColumns
            If outCol.DataIndex < 0 Then Continue For
            ' A type from ColumnTypes takes precedence; otherwise the field's .NET type name
            ' decides, and types not listed keep their current FormatType.
            If Not DetectOutputFormatByDbType(outCol) Then
                Dim frt As Type = reader.GetFieldType(outCol.DataIndex)
                Select Case frt.Name
                    Case "String"
                        outCol.FormatType = OutputFormatType.String
                    Case "Decimal", "Double", "Single"
                        outCol.FormatType = OutputFormatType.Double
                    Case "DateTime"
                        ' Providers report date and time columns as DateTime, so the database type
                        ' name separates them; other names become DateTimeUnknown.
                        Select Case reader.GetDataTypeName(outCol.DataIndex)?.ToLowerInvariant()
                            Case "date"
                                outCol.FormatType = OutputFormatType.Date
                            Case "time"
                                outCol.FormatType = OutputFormatType.Time
                            Case Else
                                If Not DetectOutputFormatByDbType(outCol) Then
                                    outCol.FormatType = OutputFormatType.DateTimeUnknown
                                End If
                        End Select
                    Case "TimeSpan"
                        outCol.FormatType = OutputFormatType.TimeSpan
                    Case "DateTimeOffset"
                        outCol.FormatType = OutputFormatType.DateTimeOffset
                    Case "Byte[]"
                        outCol.FormatType = OutputFormatType.Binary
                    Case "Guid"
                        outCol.FormatType = OutputFormatType.Guid
                    Case "BitArray"
                        outCol.FormatType = OutputFormatType.Integer
                End Select
            End If

            ' With quoteChar "'" string columns get "'{0}'"; every other type is the bare
            ' placeholder.
            If outCol.FormatType = OutputFormatType.String Then
                outCol.Format = quoteChar & "{0}" & quoteChar
            Else
                outCol.Format = "{0}"
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns False, leaving FormatType untouched, when the column has no entry in ColumnTypes.
    ''' </summary>
    Private Function DetectOutputFormatByDbType(c As OutputColumn) As Boolean

        Dim dbt As DbTypeEx
        If Not Me.ColumnTypes.TryGetValue(c.SourceColumnName, dbt) Then Return False
        ' The enum value is used as an array index, so an out-of-range DbTypeEx raises
        ' IndexOutOfRangeException.
        c.FormatType = DbTypeOutputFormatTypes(dbt)
        Return True

    End Function

    ''' <summary>
    ''' Obtains the default format type for columns (when the column formating is not explicit)
    ''' 1- if it contains a value, the type of the value
    ''' 2- If it is a column name for an incoming datatable, data provider initial type of column
    ''' 3- In both cases, the datatype converted to the destination provider(SQLite, MySql, SqlServer) data type 
    ''' </summary>
    Private Sub CalculateArrayOutputFormats(data As IDataSource, quoteChar As String)
        ' Re-evaluated here because the first row may have changed since the column calculation.
        SetArrayHasHeaders(data)
        ' A header row with no data rows gives nothing to inspect, so Format is left unset for
        ' every column.
        If data.HasHeaders AndAlso data.RowCount = 1 Then Exit Sub
        For Each outCol In OutputColumns
            ' Constant columns keep the FormatType set when they were built and only get quotes if
            ' that type is String.
            If outCol.DataIndex < 0 Then
                ' can have a fixed value already set on format initialization
                If outCol.FormatType = OutputFormatType.String Then
                    outCol.Format = quoteChar & "{0}" & quoteChar
                End If
            Else
                ' Need to detect format per column
                If outCol.FormatType = OutputFormatType.Unknown Then
                    ' An explicitly set format type is kept; only Unknown columns are detected
                    ' from the data.
                    outCol.FormatType = GetArrayOutputFormat(data, outCol.DataIndex)
                End If
                If outCol.FormatType = OutputFormatType.String Then
                    outCol.Format = quoteChar & "{0}" & quoteChar
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' detect if the array values in the first row are all strings, 
    '''  and they are not date or time values
    ''' </summary>
    Friend Shared Sub SetArrayHasHeaders(data As IDataSource)
        ' The first row counts as headers only when every value in it is Nothing, a String, or a
        ' whole Double printed with 1, 2 or 4 characters; with no fields it stays True.
        data.HasHeaders = True
        For i = 0 To data.FieldCount - 1
            Dim firstValue As Object = data.Value(0, i)
            If firstValue Is Nothing OrElse TypeOf firstValue Is String Then
                Continue For
            End If
            If TypeOf firstValue Is Double Then
                If DirectCast(firstValue, Double) = Math.Truncate(DirectCast(firstValue, Double)) Then
                    Dim len As Integer = CDbl(firstValue).ToString("G", System.Globalization.CultureInfo.InvariantCulture).Length
                    ' For example 12 ("12") and 1234 ("1234") are accepted, while 123 or 12.5 mark
                    ' the row as data.
                    If (len >= 1 AndAlso len <= 2) OrElse len = 4 Then
                        ' Accept years as headers
                        Continue For
                    End If
                End If
            End If

            ' The first non-header value ends the scan; later cells are not examined.
            data.HasHeaders = False
            Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Guesses a column's format from its non-null values, skipping the header row; a negative
    ''' column index gives Unknown.
    ''' </summary>
    Friend Shared Function GetArrayOutputFormat(data As IDataSource, col As Integer) As OutputFormatType
        If col < 0 Then Return OutputFormatType.Unknown
        Dim testRow As Integer, value As Object = Nothing, type As String = Nothing
        Dim startRow As Integer = data.RowCount + 1
        ' Finds the first non-null cell; startRow becomes its row so the type checks below start
        ' there.
        For testRow = If(data.HasHeaders, 1, 0) To data.RowCount - 1
            value = data.Value(testRow, col)
            If value IsNot Nothing Then
                startRow = testRow
                Exit For
            End If
        Next
        ' An all-null column, or one with no data rows, gets Default.
        If value Is Nothing Then Return OutputFormatType.Default
        type = value.GetType().Name
        Select Case type
            Case "String"
                ' assume string
                Dim processed As Integer = 0
                ' At most five non-null values are checked; any non-string among them gives
                ' Default.
                For testRow = startRow To data.RowCount - 1
                    value = data.Value(testRow, col)
                    If value IsNot Nothing Then
                        processed += 1
                        If Not TypeOf value Is String Then
                            Return OutputFormatType.Default
                        End If
                        If processed = 5 Then Exit For
                    End If
                Next
                Return OutputFormatType.String

            Case "DateTime"
                ' it can be date, time or datetime
                Dim hasDate As Boolean = True
                Dim needsDateTime As Boolean
                ' Every non-null value is checked: all must be DateTime, a value with both a time
                ' and a real date gives DateTime at once, time-only values count as times.
                For testRow = startRow To data.RowCount - 1
                    value = data.Value(testRow, col)
                    If value IsNot Nothing Then
                        If Not TypeOf value Is DateTime Then
                            Return OutputFormatType.Default
                        End If
                        Dim dt As DateTime = CType(value, DateTime)
                        Dim d As DateTime = dt.Date
                        If dt <> d Then
                            ' A time stored on the minimum date (day one of year one) is taken as
                            ' a bare time of day.
                            If d = Nothing OrElse d = Date.MinValue Then
                                ' Don't process the date for date and time
                                hasDate = False
                            Else
                                Return OutputFormatType.DateTime
                            End If
                        End If
                    End If
                Next
                ' Values at midnight count as dates, so a column mixing dates and time-only values
                ' comes out as Time.
                If hasDate Then
                    Return OutputFormatType.Date
                Else
                    Return OutputFormatType.Time
                End If

            Case "Double"
                ' we can have integers, doubles or currency (because of conversions)
                Dim paddingLen As Integer = 0
                Dim currentLen As Integer
                Dim processed As Integer = 0
                ' Up to ten non-null values are inspected; paddingLen becomes the largest number
                ' of decimals, up to six, needed to represent any of them.
                For testRow = startRow To data.RowCount - 1
                    value = data.Value(testRow, col)
                    If value IsNot Nothing Then
                        processed += 1
                        If Not TypeOf value Is Double Then
                            Return OutputFormatType.Default
                        End If
                        Dim dbl As Double = CType(value, Double)
                        ' Starting at the current paddingLen means it never shrinks. For 1.25:
                        ' Round to 0 and 1 digits differ (1 versus 1.2), as do 1 and 2 digits (1.2
                        ' versus 1.25), so paddingLen becomes 2.
                        For currentLen = paddingLen To 5
                            If Math.Round(dbl, currentLen) <> Math.Round(dbl, currentLen + 1) Then
                                paddingLen = currentLen + 1
                            End If
                        Next
                        If processed = 10 Then Exit For
                    End If
                Next

                ' Check currency
                If paddingLen < 1 Then Return OutputFormatType.Default
                ' Whole numbers (0) give Default, one or two decimals give Double, three or four
                ' give Currency, five or more give Default.
                If paddingLen < 3 Then Return OutputFormatType.Double
                If paddingLen < 5 Then Return OutputFormatType.Currency
                Return OutputFormatType.Default
            Case Else
                Return OutputFormatType.Default
        End Select
    End Function

    ''' <summary>
    ''' Checks the first nonnull value in the field to detect if the real format
    '''  for the column is different from the use of a generic object,
    '''  also detects datetimeoffset and time values
    ''' </summary>
    ''' <param name="value">value in a generic output column</param>
    ''' <param name="currentType">current estimated format</param>
    ''' <returns>new format to use</returns>
    ''' <remarks> This code is shared with SqliteReaderConverter and with ListDataReader</remarks>
    Friend Shared Function DetectActualStringFormat(value As Object, currentType As OutputFormatType) As OutputFormatType
        ' Only strings containing '-' or ':' are tested, in this order: date-time, date, time,
        ' then date-time with offset; the first match wins and anything else keeps currentType.
        Dim s As String = TryCast(value, String)
        If s Is Nothing Then
            Return currentType
        End If
        ' we are treating sqlite values, so numbers as strings are not expected
        '  to reach here
        If s.IndexOfAny(New Char() {"-"c, ":"c}) < 0 Then
            Return currentType
        End If
        ' NoCurrentDateDefault makes a time-only string parse onto the minimum date instead of
        ' today's date.
        Dim d As DateTime
        If DateTime.TryParseExact(s, StringDateTimeFormats, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then
            Return OutputFormatType.DateTime
        End If
        If DateTime.TryParseExact(s, StringDateFormats, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then
            Return OutputFormatType.Date
        End If
        If DateTime.TryParseExact(s, StringTimeFormats, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then
            Return OutputFormatType.Time
        End If
        Dim dto As DateTimeOffset
        ' A string carrying an offset fails the exact DateTime patterns above and is only matched
        ' here.
        If DateTimeOffset.TryParseExact(s, StringDateTimeOffsetFormats, System.Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.None, dto) Then
            Return OutputFormatType.DateTimeOffset
        End If

        Return currentType
    End Function

    ''' <summary>
    ''' Dispatches on DataIndex: -2 returns the column's constant, -1 the current RowNumber,
    ''' anything else the source field.
    ''' </summary>
    Protected Function GetReaderValue(reader As IDataSource, c As OutputColumn) As Object
        Select Case c.DataIndex
            Case -2
                Return c.Value
            Case -1
                Return RowNumber
            Case Else
                Return GetReaderValue(reader, c.DataIndex)
        End Select
    End Function
    Private Shared Function GetReaderValue(reader As IDataSource, col As Integer) As Object
        ' Database nulls become Nothing, which GetValue renders as an empty string.
        If reader.IsDBNull(col) Then Return Nothing
        Select Case True
            Case Else
                Return reader.GetValue(col)
        End Select
    End Function

    ''' <summary>
    ''' The overridable Get*Value members let a derived converter adjust escaping or literals for
    ''' strings, booleans, GUIDs and binary data; these base versions return plain text.
    ''' </summary>
    Private Protected Overridable Function GetStringValue(value As String) As String
        Return value
    End Function
    Private Protected Overridable Function GetBooleanValue(value As Boolean) As String
        Return value.ToString()
    End Function
    Private Protected Overridable Function GetGuidValue(value As Guid) As String
        Return GetGuidValue(value.ToString())
    End Function
    Private Protected Overridable Function GetGuidValue(value As String) As String
        Return value
    End Function
    Private Protected Overridable Function GetBinaryValue(value As Byte()) As String
        ' A byte array becomes a hexadecimal string with the "0x" prefix.
        Return DbDataReaderCommonFunctions.ConvertByteArrayToHexString(value, "0x", Nothing)
    End Function
    Private Protected Overridable Function GetBinaryValue(value As String) As String
        If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then
            Return value
        End If
        ' Normalises text-encoded binary to the "0x" form: "\x1F" becomes "0x1F" and "X'1F'"
        ' becomes "0x1F"; strings shorter than three characters or with another prefix are
        ' returned unchanged.
        Select Case value.Substring(0, 2)
            Case "0x"
                ' ok
                Return value
            Case "\x"
                ' MySql blob format
                Return "0" + value.Substring(1)
            Case "X'"
                ' SqLite blob Format
                Return "0x" + value.Substring(2, value.Length - 3)
            Case Else
                ' No valid blob format detected, just return original value
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Renders one cell. Strings are parsed according to the column's FormatType and fall back to
    ''' plain text when parsing fails; other values are dispatched on their runtime type name.
    ''' alignRight is set for numeric output so the caller can right-align it.
    ''' </summary>
    Private Protected Function GetValue(value As Object, c As OutputColumn, ByRef alignRight As Boolean) As String
        Dim valueType As OutputFormatType = c.FormatType
        alignRight = False
        If value Is Nothing Then
            Return String.Empty
        End If
        Select Case value.GetType().Name
            Case "String"
                Dim stringValue As String = DirectCast(value, String)
                Select Case c.FormatType
                    Case OutputFormatType.DateTime, OutputFormatType.Date, OutputFormatType.Time, OutputFormatType.DateTimeUnknown
                        Dim date1 As New DateTime
                        ' A string that does not fit the patterns for its expected kind is output
                        ' as is.
                        If Not TryParseTypedValue(stringValue, valueType, date1) Then GoTo default1
                        Return GetFormattedValue(date1, valueType)

                    Case OutputFormatType.TimeSpan
                        Dim timeSpan As TimeSpan
                        If Not ValueParser.TryParse(stringValue, System.Globalization.CultureInfo.InvariantCulture, timeSpan) Then GoTo default1
                        Return GetFormattedValue(timeSpan)

                    Case OutputFormatType.DateTimeOffset
                        Dim d As DateTimeOffset
                        ' Full date-time strings with an offset are tried first, then time-of-day
                        ' strings with an hour-only offset.
                        If DateTimeOffset.TryParseExact(stringValue, StringDateTimeOffsetFormats,
                            Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then

                            Return GetFormattedValue(d)
                        End If
                        If DateTimeOffset.TryParseExact(stringValue, StringTimeTzFormats,
                            Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then

                            Return GetFormattedTimeTz(d)
                        End If
                        GoTo default1

                    ' Numeric strings are right-aligned even when parsing fails and the raw text
                    ' is returned.
                    Case OutputFormatType.Double, OutputFormatType.Currency
                        alignRight = True
                        Dim num As Double, dec As Decimal
                        If Not ValueParser.TryParse(stringValue, System.Globalization.CultureInfo.InvariantCulture, num, dec) Then GoTo default1
                        ' A zero decimal result selects formatting of the double; otherwise the
                        ' decimal is formatted, which keeps its exact digits.
                        If dec = 0 Then
                            Return GetFormattedNumber(num, "Double", valueType)
                        Else
                            Return GetFormattedNumber(dec, "Decimal", valueType)
                        End If

                    ' Integer strings are passed through unchanged but right-aligned.
                    Case OutputFormatType.Integer
                        alignRight = True
                        Return stringValue

                    Case OutputFormatType.Boolean
                        Dim b As Boolean
                        If Not ValueParser.TryParse(stringValue, b) Then GoTo default1
                        Return GetBooleanValue(CType(value, Boolean))

                    Case OutputFormatType.Guid
                        Return GetGuidValue(CType(value, String))

                    Case OutputFormatType.Binary
                        Return GetBinaryValue(stringValue)

                    Case Else
' Shared fallback for every failed parse above, reached through GoTo.
default1:                   Return GetStringValue(stringValue)
                End Select
            Case "DateTime"
                Return GetFormattedValue(CType(value, DateTime), valueType)
            Case "DateTimeOffset"
                Return GetFormattedValue(CType(value, DateTimeOffset))
            Case "TimeSpan"
                Return GetFormattedValue(CType(value, TimeSpan))
            Case "MySqlDateTime"
                ' The provider-specific date-time type named here is converted by a helper; a
                ' DateTime result is formatted like any DateTime and any other result is cast to
                ' String.
                value = DbDataReaderSpecificFunctions.ConvertMySqlDateTime(value)
                If TypeOf value Is DateTime Then
                    Return GetFormattedValue(CType(value, DateTime), valueType)
                End If
                Return CType(value, String)
            Case "Boolean"
                Return GetBooleanValue(CType(value, Boolean))
            Case "Guid"
                Return GetGuidValue(CType(value, Guid))
            Case "Byte[]"
                ' For Integer columns a byte array is read as an unsigned integer instead of being
                ' shown as hexadecimal.
                If valueType = OutputFormatType.Integer Then
                    alignRight = True
                    Return DbDataReaderCommonFunctions.ConvertByteArrayToULong(value).ToString()
                End If
                Return GetBinaryValue(CType(value, Byte()))
            Case "BitArray"
                Return CType(DbDataReaderCommonFunctions.ConvertBitArrayToString(value), String)
            Case Else
                ' Remaining types, such as integers, Single, Double and Decimal, are treated as
                ' numbers and formatted by type name.
                alignRight = True
                Return GetFormattedNumber(value, value.GetType.Name, valueType)
        End Select
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and the fixed ISO-like patterns for the requested kind;
    ''' Date accepts only the date pattern, Time only the time patterns; other format types always
    ''' return False.
    ''' </summary>
    Private Shared Function TryParseTypedValue(s As String, valueType As OutputFormatType, ByRef dt As DateTime) As Boolean
        Select Case valueType
            ' Other cases are processed with the generic case
            Case OutputFormatType.Date
                If DateTime.TryParseExact(s, StringDateFormats, System.Globalization.CultureInfo.InvariantCulture,
                    Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then

                    Return True
                End If
            Case OutputFormatType.Time
                If DateTime.TryParseExact(s, StringTimeFormats, System.Globalization.CultureInfo.InvariantCulture,
              Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then

                    Return True
                End If
            Case OutputFormatType.DateTime, OutputFormatType.DateTimeUnknown
                If DateTime.TryParseExact(s, StringDateTimeFormats, System.Globalization.CultureInfo.InvariantCulture,
                    Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then

                    Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Chooses the precision by the value's ticks: 10,000,000 ticks make a second and 10,000 a
    ''' millisecond. 12:00:00.5 has a sub-second part that is whole milliseconds, so the 3-digit
    ''' pattern is used; 12:00:00.5000001 needs the 7-digit one.
    ''' </summary>
    Private Function GetFormattedValue(dt As DateTime, valueType As OutputFormatType) As String
        If valueType = OutputFormatType.Date Then
            Return dt.ToString(Me.DateFormat, Me.OutputCulture)
        End If
        Dim hasMicroSeconds As Boolean = (dt.Ticks Mod 10000000) > 0
        Dim hasNanoSeconds As Boolean = hasMicroSeconds AndAlso (dt.Ticks Mod 10000) > 0
        If valueType = OutputFormatType.Time Then
            If hasNanoSeconds Then
                Return dt.ToString(Me.TimeFormat7, Me.OutputCulture)
            End If
            If hasMicroSeconds Then
                Return dt.ToString(Me.TimeFormat3, Me.OutputCulture)
            End If
            Return dt.ToString(Me.TimeFormat, Me.OutputCulture)
        End If
        If hasNanoSeconds Then
            Return dt.ToString(Me.DateTimeFormat7, Me.OutputCulture)
        End If
        If hasMicroSeconds Then
            Return dt.ToString(Me.DateTimeFormat3, Me.OutputCulture)
        End If
        Return dt.ToString(Me.DateTimeFormat, Me.OutputCulture)
    End Function

    Private Function GetFormattedValue(dto As DateTimeOffset) As String
        ' A year of 1 marks a time of day with an offset and no real date, so only the time and
        ' zone are printed.
        If dto.Year = 1 Then
            Return GetFormattedTimeTz(dto)
        End If
        ' some providers (postgreSql and sqlite) has no interest in representing the local time zone
        ' so convert it to UTC
        If Me.ServerType = DbServerType.PostgreSQL Then
            ' Rebuilding from UtcDateTime gives offset zero, so the printed offset is +00:00.
            dto = New DateTimeOffset(dto.UtcDateTime)
        End If
        Dim hasMicroSeconds As Boolean = (dto.Ticks Mod 10000000) > 0
        Dim hasNanoSeconds As Boolean = hasMicroSeconds AndAlso (dto.Ticks Mod 10000) > 0
        If hasNanoSeconds Then
            Return dto.ToString(Me.DateTimeOffsetFormat7, Me.OutputCulture)
        End If
        If hasMicroSeconds Then
            Return dto.ToString(Me.DateTimeOffsetFormat3, Me.OutputCulture)
        End If
        Return dto.ToString(Me.DateTimeOffsetFormat, Me.OutputCulture)
    End Function

    Private Function GetFormattedTimeTz(dto As DateTimeOffset) As String
        Dim hasMicroSeconds As Boolean = (dto.Ticks Mod 10000000) > 0
        Dim hasNanoSeconds As Boolean = hasMicroSeconds AndAlso (dto.Ticks Mod 10000) > 0
        If hasNanoSeconds Then
            Return dto.ToString(Me.TimeFormatTz7, Me.OutputCulture)
        End If
        If hasMicroSeconds Then
            Return dto.ToString(Me.TimeFormatTz3, Me.OutputCulture)
        End If
        Return dto.ToString(Me.TimeFormatTz, Me.OutputCulture)
    End Function

    Private Function GetFormattedValue(ts As TimeSpan) As String
        ' The custom TimeSpan patterns show only hours, minutes and seconds and no sign, so spans
        ' of a day or more, or negative spans, use the general "G" form, e.g. 1.02:03:04 prints as
        ' 1:02:03:04.0000000 under the invariant culture.
        If ts.Days <> 0 OrElse ts < TimeSpan.Zero Then
            Return ts.ToString("G", Me.OutputCulture)
        End If
        Dim hasMicroSeconds As Boolean = (ts.Ticks Mod 10000000) > 0
        Dim hasNanoSeconds As Boolean = hasMicroSeconds AndAlso (ts.Ticks Mod 10000) > 0
        If hasNanoSeconds Then
            Return ts.ToString(Me.TimeSpanFormat7, Me.OutputCulture)
        End If
        If hasMicroSeconds Then
            Return ts.ToString(Me.TimeSpanFormat3, Me.OutputCulture)
        End If
        Return ts.ToString(Me.TimeSpanFormat, Me.OutputCulture)
    End Function

    Private Function GetFormattedNumber(value As Object, typeName As String, valueType As OutputFormatType) As String
        ' Currency always shows four decimals, e.g. 0.75 becomes "0.7500"; the value is converted
        ' to Double first.
        If valueType = OutputFormatType.Currency Then
            Return CType(value, Double).ToString("F4", Me.OutputCulture)
        End If
        Select Case typeName
            Case "Double"
                Dim d As Double = CType(value, Double)
                Dim currentValue As String = d.ToString("G", Me.OutputCulture)
                ' A "G" string with an exponent ending in a two-digit power, such as "1E-05", is
                ' rewritten as a plain decimal ("0.00001") when the value fits in a Decimal and
                ' converts back to the identical Double.
                If currentValue.Length > 4 AndAlso currentValue(currentValue.Length - 4) = "E"c AndAlso Math.Abs(d) < CDbl(Decimal.MaxValue) Then
                    Dim decValue As Decimal = d
                    If CDbl(decValue) = d Then currentValue = decValue.ToString("G29", Me.OutputCulture)
                End If
                Return currentValue
            Case "Single"
                Return CType(value, Single).ToString("G", Me.OutputCulture)
            Case "Decimal"
                ' Note: By default the driver returns single as doubles to simplify the reading of data
                Dim valueDecimal As Decimal = CType(value, Decimal)
                ' "G29" prints every significant digit of the Decimal without an exponent.
                Dim currentValue As String = valueDecimal.ToString("G29", Me.OutputCulture)
                If Me.NoRound Then Return currentValue
                ' Fewer than five digits after the separator, or none at all, are printed as they
                ' are.
                Dim dotPos As Integer = currentValue.IndexOf(Me.DecimalSeparator)
                ' If the column detection logic worked OK, it is unlikely that we have three decimal figures
                If dotPos < 0 OrElse currentValue.Length - dotPos - 1 < 5 Then Return currentValue  ' No need to round
                ' Long number, most likely a Single, recover the single value to output and format it again
                Dim valueSingle As Single = System.Convert.ToSingle(valueDecimal)
                ' Five or more decimals are taken as a widened Single; re-printing through Single
                ' recovers its short form, e.g. 0.7499999999999999999 becomes "0.75".
                Dim currentSingleValue As String = valueSingle.ToString("G", Me.OutputCulture)
                Dim len As Integer = currentSingleValue.Length
                ' If currency format was detected the value was not quite precise (0.7499999999999999999 instead of 0.75 for example)
                If len > 4 AndAlso currentSingleValue(len - 4) = "E"c Then
                    Return currentValue
                End If
                ' The shortened value is padded to an even number of decimals up to four: "3"
                ' becomes "3.00", "1.5" becomes "1.50", "0.125" becomes "0.1250"; an exponent form
                ' or more than four digits falls back to the full Decimal string.
                dotPos = currentSingleValue.IndexOf(Me.DecimalSeparator)
                If dotPos < 0 Then
                    Return currentSingleValue & DecimalSeparator & "00"
                Else
                    Select Case len - dotPos - 1
                        Case 0
                            Return currentSingleValue
                        Case 1
                            Return currentSingleValue & "0"
                        Case 2
                            Return currentSingleValue
                        Case 3
                            Return currentSingleValue & "0"
                        Case 4
                            Return currentSingleValue
                        Case Else
                            Return currentValue
                    End Select
                End If
            Case Else
                ' Any other numeric type, such as Int32 or Int64, is printed with the composite
                ' format under OutputCulture.
                Return String.Format(Me.OutputCulture, "{0}", value)
        End Select
    End Function

End Class
End Namespace
