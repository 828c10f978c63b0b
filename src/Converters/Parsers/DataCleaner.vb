' Infers a column type for each column of a two-dimensional object array indexed as (column, row),
' with row 0 as the header, and then converts number and date cells in place. GetColumns samples
' each column's rows through TestType, which narrows private copies of the candidate number
' cultures and date formats. TestCanDouble and TestCanDate do that narrowing row by row, and
' InputColumn records the outcome for CleanArray. The empty-value set and the KeepLongAsString
' switch are shared static state that every call reads.
Imports System.Globalization

Namespace Converters.Parsers
Partial Friend NotInheritable Class DataCleaner

#Region "Private Members"

    ''' <summary>
    ''' Read by TestCanDouble: when True, any sampled string longer than 15 characters makes the
    ''' whole column non-numeric.
    ''' </summary>
    Private Shared _KeepLongAsString As Boolean
    ''' <summary>
    ''' Shared across all callers and uses the default case-sensitive comparer, so "null" counts as
    ''' empty but "NULL" or "n/a" does not.
    ''' </summary>
    Private Shared _EmptyValues As HashSet(Of String) = New HashSet(Of String) From {"--", "-", "N/A", "null", "n.a."}

    ''' <summary>
    ''' The class only has shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Internal Members"

    '''<exclude/>
    Friend Shared Function GetNumberFormats() As IList(Of CultureInfo)

        ' Each call builds four fresh invariant-culture copies with writable NumberFormat. The
        ' combinations are dot decimal with comma grouping, dot with space, comma with dot, and
        ' comma with space. Callers prune their own copies, so the list must not be shared between
        ' calls.
        Dim list As List(Of CultureInfo) = New List(Of CultureInfo) From {New CultureInfo(""), New CultureInfo(""), New CultureInfo(""), New CultureInfo("")}

        With list(0).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = ","
            .CurrencyGroupSeparator = ","
        End With

        With list(1).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        With list(2).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = "."
            .CurrencyGroupSeparator = "."
        End With

        With list(3).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        Return list

    End Function

    '''<exclude/>
    Friend Shared Function GetDateFormats() As IList(Of Tuple(Of CultureInfo, String))

        ' List order is priority: TestType picks dateFormats(0) among the formats that survive.
        ' The thirteen en-US standard specifiers come first, so their month-first "d" pattern
        ' outranks the custom patterns below.
        Dim list As List(Of Tuple(Of CultureInfo, String)) = New List(Of Tuple(Of CultureInfo, String))

        ' Ease of development for now, just one culture supported
        Dim cult As CultureInfo = New CultureInfo("en-US")

        ' Add specific formats

        list.Add(New Tuple(Of CultureInfo, String)(cult, "g"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "G"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "D"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "f"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "F"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "O"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "R"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "s"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "t"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "T"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "u"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "U"))

        ' The same standard specifiers are then repeated under the invariant culture, followed by
        ' explicit custom patterns.
        cult = CultureInfo.InvariantCulture

        ' Add specific formats
        list.Add(New Tuple(Of CultureInfo, String)(cult, "g"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "G"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "D"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "f"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "F"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "O"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "R"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "s"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "t"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "T"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "u"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "U"))
        ' Year-first patterns, from full milliseconds down to date only. TryParseExact needs the
        ' whole string to match, so each time precision needs its own entry.
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyy-MM-dd HH:mm:ss.fff"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyy-MM-dd HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyy-MM-dd HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyy-MM-dd"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyyMMdd HH:mm:ss.fff"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyyMMdd HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyyMMdd HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "yyyyMMdd"))

        ' The backslash escapes make "/" and "." literal characters instead of the culture's date
        ' separator. Day-first and month-first variants can both survive for a value like
        ' "3/4/2020", and list position then decides.
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\/M\/yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\/M\/yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\/M\/yyyy"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\/M\/yy"))

        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\.M\.yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\.M\.yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d\.M\.yyyy"))

        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\/d\/yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\/d\/yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\/d\/yyyy"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\/d\/yy"))

        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\.d\.yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\.d\.yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "M\.d\.yyyy"))

        ' "MMM" is matched against the invariant culture's abbreviated English month names, for
        ' example "5-Mar-2021".
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yyyy"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "d-MMM-yy"))

        list.Add(New Tuple(Of CultureInfo, String)(cult, "MMM d, yyyy HH:mm:ss"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "MMM d, yyyy HH:mm"))
        list.Add(New Tuple(Of CultureInfo, String)(cult, "MMM d, yyyy"))

        list.Add(New Tuple(Of CultureInfo, String)(cult, "dd MMM yyyy"))

        Return list

    End Function

    '''<exclude/>
    Friend Shared Function GetEmptyValues() As ISet(Of String)
        ' Returns a new set on every call, separate from the shared instance behind EmptyValues.
        Return New HashSet(Of String) From {"--", "-", "N/A", "null", "n.a."}
    End Function

    '''<exclude/>
    Friend Shared ReadOnly Property EmptyValues As HashSet(Of String)
        Get
            ' Returns the shared instance itself, so adding to it changes empty-value handling for
            ' every later inference and conversion.
            Return _EmptyValues
        End Get
    End Property

    '''<exclude/>
    Friend Shared Function GetFieldSet(stringFields As String) As ISet(Of String)

        ' Field names are matched ignoring case, so "Price" and "PRICE" are the same entry. Null
        ' or empty input yields an empty set.
        Dim fields As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(stringFields) Then
            Return fields
        Else
            ' Splits on both separators and keeps whichever gives more entries; a tie goes to
            ' semicolons. Example: "a,b;c" gives two entries either way, so the result is {"a,b",
            ' "c"}.
            Dim arr1() As String = stringFields.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim arr2() As String = stringFields.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim arr() As String
            If arr2.Length >= arr1.Length Then
                arr = arr2
            Else
                arr = arr1
            End If
            ' Entries are not trimmed, so "a, b" stores " b" with its leading space, and that
            ' entry will not match a header "b".
            For Each field In arr
                fields.Add(field)
            Next
            Return fields
        End If

    End Function

    '''<exclude/>
    Friend Shared Property KeepLongAsString As Boolean
        Get
            ' Changing this affects every later GetColumns call, because TestCanDouble reads it
            ' directly.
            Return _KeepLongAsString
        End Get
        Set(value As Boolean)
            _KeepLongAsString = value
        End Set
    End Property

    '''<exclude/>
    Friend Shared Sub CleanArray(arr As Object(,))
        ' Runs inference without a preferred date format or any forced string or number columns.
        CleanArray(arr, Nothing, Nothing, Nothing)
    End Sub

    '''<exclude/>
    Friend Shared Sub CleanArray(arr As Object(,), inputDateFormat As String, stringColumns As ISet(Of String), numberColumns As ISet(Of String))
        ' The inferred column list is only used for the conversion and is dropped afterwards;
        ' callers who need it pass their own list to the next overload.
        Dim columns As List(Of InputColumn) = New List(Of InputColumn)
        CleanArray(arr, inputDateFormat, stringColumns, numberColumns, columns)
    End Sub

    '''<exclude/>
    Friend Shared Sub CleanArray(arr As Object(,), inputDateFormat As String, stringColumns As ISet(Of String), numberColumns As ISet(Of String), columns As IList(Of InputColumn))
        ' Inference must run first: the conversion pass only acts on the types and formats that
        ' GetColumns stores.
        GetColumns(arr, inputDateFormat, stringColumns, numberColumns, columns)
        CleanArray(arr, columns)
    End Sub

    '''<exclude/>
    Friend Shared Sub CleanArray(arr As Object(,), columns As IList(Of InputColumn))

        ' With no column metadata the array is left untouched.
        If columns Is Nothing OrElse columns.Count = 0 Then
            Exit Sub
        End If

        For Each column In columns

            ' Only number and date columns are converted. Boolean, string and still-unknown
            ' columns keep their original cell values.
            Select Case column.DataType
                Case DataType.NumberType
                    ChangeToDouble(arr, column.DataIndex, EmptyValues, column.Culture, column.DataType)
                Case DataType.DateTimeType
                    ChangeToDate(arr, column.DataIndex, EmptyValues, column.DateFormat, column.DataType)
            End Select

        Next

    End Sub

    '''<exclude/>
    Friend Shared Sub GetColumns(arr As Object(,), inputDateFormat As String, stringColumns As ISet(Of String), numberColumns As ISet(Of String), columns As IList(Of InputColumn))

        ' Caps how many data rows each column samples, so inference cost does not grow with the
        ' row count.
        Const MAXTESTROWS As Integer = 100

        ' The caller's list is always emptied, even when the array is empty.
        columns.Clear()

        ' Dimension 0 counts columns and dimension 1 counts rows; arr(j, 0) is the header of
        ' column j.
        If arr Is Nothing OrElse arr.GetLength(0) = 0 Then
            Exit Sub
        End If

        Dim numberFormats As IList(Of CultureInfo) = GetNumberFormats()
        Dim dateFormats As IList(Of Tuple(Of CultureInfo, String)) = GetDateFormats()
        ' Last sampled row index. With 250 rows this is 100, so rows 1 to 100 are tested; with 10
        ' rows it is 9. With only a header row it is 0, and TestType then samples row 0 itself.
        Dim maxRow As Integer = If(arr.GetLength(1) > MAXTESTROWS, MAXTESTROWS, arr.GetLength(1) - 1)
        ' Remembers the culture found for the last column that resolved one; it is later given to
        ' number columns whose culture stayed undecided.
        Dim lastCultureRead As CultureInfo = Nothing

        For j = 0 To arr.GetLength(0) - 1

            ' DataIndex keeps the array's first index, which is what CleanArray uses to find the
            ' column's cells.
            Dim column As InputColumn = New InputColumn() With {.ColumnName = CStr(arr(j, 0)), .DataIndex = j}
            columns.Add(column)

            ' Named string columns skip type testing entirely.
            If Not String.IsNullOrEmpty(column.ColumnName) AndAlso stringColumns IsNot Nothing AndAlso stringColumns.Contains(column.ColumnName) Then
                column.DataType = DataType.StringType
            Else

                ' Copy list because all columns need the same list of candidates
                Dim numbersToCheck As List(Of CultureInfo) = New List(Of CultureInfo)(numberFormats)
                ' TestType removes formats from these lists as values fail, so each column needs
                ' its own full copy.
                Dim datesToCheck As List(Of Tuple(Of CultureInfo, String)) = New List(Of Tuple(Of CultureInfo, String))(dateFormats)

                ' DataType, Culture and DateFormat are passed ByRef, so TestType's assignments are
                ' copied back into the column.
                If TestType(arr, j, maxRow, EmptyValues, numbersToCheck, datesToCheck, column.DataType, column.Culture, column.DateFormat, inputDateFormat) Then
                    If column.Culture IsNot Nothing Then
                        lastCultureRead = column.Culture
                    End If
                    ' Columns listed in numberColumns are forced to number
                    If Not String.IsNullOrEmpty(column.ColumnName) AndAlso numberColumns IsNot Nothing AndAlso numberColumns.Contains(column.ColumnName) Then
                        ' A named number column becomes NumberType even if inference chose date or
                        ' boolean, while keeping any culture inference found.
                        column.DataType = DataType.NumberType
                    End If
                Else
                    ' Forcing also applies when inference failed; Culture then stays Nothing until
                    ' the fallback below.
                    If Not String.IsNullOrEmpty(column.ColumnName) AndAlso numberColumns IsNot Nothing AndAlso numberColumns.Contains(column.ColumnName) Then
                        column.DataType = DataType.NumberType
                    End If
                End If


            End If

        Next

        ' Example: column A resolves comma-decimal while column B only had "1,234", which fits
        ' both separator styles and left Culture Nothing; B then borrows A's culture.
        If lastCultureRead IsNot Nothing Then
            For Each col In columns
                If col.DataType = DataType.NumberType AndAlso col.Culture Is Nothing Then
                    col.Culture = lastCultureRead
                End If
            Next
        End If

    End Sub

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Converts one cell in place and reports whether it is acceptable for a number column.
    ''' hasDecimals is only ever set to True, so a caller can pass it across many cells and learn
    ''' whether any cell had a fraction.
    ''' </summary>
    Private Shared Function ChangeToDouble(ByRef value As Object, emptySet As ISet(Of String), culture As CultureInfo, ByRef hasDecimals As Boolean) As Boolean

        ' A missing cell counts as a valid empty number.
        If value Is Nothing Then
            Return True
        End If

        Dim s As String = TryCast(value, String)

        If s Is Nothing Then
            ' Values that are already not strings are accepted as they are; only Double and
            ' Decimal are checked for a fractional part.
            If TypeOf value Is Double Then
                Dim d As Double = CDbl(value)
                If Math.Floor(d) <> Math.Ceiling(d) Then
                    hasDecimals = True
                End If
            ElseIf TypeOf value Is Decimal Then
                Dim d As Decimal = CDec(value)
                If Math.Floor(d) <> Math.Ceiling(d) Then
                    hasDecimals = True
                End If
            End If
            Return True
        Else
            ' Empty strings, entries in emptySet and the exact lowercase "nan" all become Nothing
            ' rather than failing.
            If String.IsNullOrEmpty(s) Then
                value = Nothing
                Return True
            Else
                If emptySet.Contains(s) Then
                    ' Blank suele ser un cero, quizá mejor no tocarlo
                    value = Nothing
                    Return True
                ElseIf String.Equals(s, "nan", StringComparison.Ordinal) Then
                    value = Nothing
                    Return True
                Else

                    ' Handle percentages
                    Dim isPercentage As Boolean = False
                    ' A trailing "%" is removed and the result is scaled. Example: "12,5%" under a
                    ' comma-decimal culture parses as 12.5, is stored as 0.125, and sets
                    ' hasDecimals. A lone "%" is not stripped and fails to parse.
                    If s.Length > 1 AndAlso s.EndsWith("%", StringComparison.Ordinal) Then
                        isPercentage = True
                        s = s.Substring(0, s.Length - 1)
                    End If
                    ' Strings of 16 or more characters are parsed as Decimal, which keeps digits
                    ' that a Double would round away. The length is measured after any "%" is
                    ' removed.
                    If s.Length < 16 Then
                        Dim d As Double
                        ' The column culture is tried first and the invariant culture second. A
                        ' Nothing culture makes TryParse use the current culture.
                        If Double.TryParse(s, NumberStyles.Any, culture, d) OrElse Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                            If isPercentage Then
                                d *= 0.01
                            End If
                            value = d
                            If Not hasDecimals Then
                                If Math.Floor(d) <> Math.Ceiling(d) Then
                                    hasDecimals = True
                                End If
                            End If
                            Return True
                        End If
                    Else
                        Dim d As Decimal
                        If Decimal.TryParse(s, NumberStyles.Any, culture, d) OrElse Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                            If isPercentage Then
                                d *= 0.01D
                            End If
                            value = d
                            If Not hasDecimals Then
                                If Math.Floor(d) <> Math.Ceiling(d) Then
                                    hasDecimals = True
                                End If
                            End If
                            Return True
                        End If
                    End If

                End If

            End If

        End If

        ' On failure the cell keeps its original string.
        Return False

    End Function

    ''' <summary>
    ''' Converts one cell in place using the single format TestType chose for the column, and
    ''' returns False when the text does not match.
    ''' </summary>
    Private Shared Function ChangeToDate(ByRef value As Object, emptySet As ISet(Of String), dateFormat As Tuple(Of CultureInfo, String)) As Boolean

        If value Is Nothing Then
            Return True
        End If

        ' Non-string cells go through CStr and are then parsed as text against the chosen pattern.
        Dim s As String = CStr(value)

        ' An empty string is not in the default set, so it reaches TryParseExact, fails, and
        ' returns False with the cell unchanged.
        If emptySet.Contains(s) Then
            value = Nothing

        ElseIf String.Equals(s, "nan", StringComparison.Ordinal) Then
            value = Nothing

        Else
            Dim result As DateTime
            ' NoCurrentDateDefault gives a time-only value the date 0001-01-01 instead of today's
            ' date.
            If DateTime.TryParseExact(s, dateFormat.Item2, dateFormat.Item1, DateTimeStyles.NoCurrentDateDefault, result) Then
                value = result
            Else
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Decides one column's type from rows up to testValueCount. numberFormats and dateFormats are
    ''' pruned in place as values fail, and the survivors set culture and dateFormat. It returns
    ''' True only when a type was decided.
    ''' </summary>
    Private Shared Function TestType(arr(,) As Object, columnIndex As Integer, testValueCount As Integer, emptySet As ISet(Of String), numberFormats As IList(Of CultureInfo), dateFormats As IList(Of Tuple(Of CultureInfo, String)), ByRef columnDatatype As DataType, ByRef culture As CultureInfo, ByRef dateFormat As Tuple(Of CultureInfo, String), preferredDateFormat As String) As Boolean

        ' A column that already has a type is not tested again.
        If columnDatatype <> DataType.UnknownType Then
            Return False
        End If

        ' Test canUseComma and canUseDot option for Number Types
        Dim canNumberGroupComma As Boolean = True
        Dim canNumberGroupDot As Boolean = True

        ' Test minDateFormat option for Dates Types
        Dim minDate As DateTime = DateTime.MaxValue
        Dim maxDate As DateTime = DateTime.MinValue

        Dim testedValues As Integer = 0

        ' Each counter counts tested values that still fit that type. A type is accepted only when
        ' its count equals testedValues, which means every non-empty sample fitted.
        Dim numberCheckedRows As Integer = 0
        Dim dateCheckedRows As Integer = 0
        Dim boolCheckedRows As Integer = 0

        Dim canDouble As Boolean = True
        Dim canDate As Boolean = True
        Dim canBool As Boolean = True

        ' Row 0 is the header and is skipped unless testValueCount is 0, in which case only row 0
        ' is read.
        For i = If(testValueCount <> 0, 1, 0) To testValueCount

            Dim obj As Object = arr(columnIndex, i)
            If obj Is Nothing Then
                Continue For
            End If

            ' Already-typed cells decide the candidate types directly, without any culture or
            ' format parsing.
            If Not TypeOf obj Is String Then

                testedValues += 1
                If IsNumeric(obj) Then
                    canDate = False
                    canBool = False
                    numberCheckedRows += 1
                ElseIf IsDate(obj) Then
                    canDouble = False
                    canBool = False
                    dateCheckedRows += 1
                ElseIf TypeOf obj Is Boolean Then
                    canDouble = False
                    canDate = False
                End If
                ' The scan stops once neither number nor date is still possible.
                If canDouble OrElse canDate Then
                    Continue For
                Else
                    Exit For
                End If

            Else

                Dim s As String = CStr(obj)
                ' Blank, empty-set and "nan" strings are neither counted nor tested, so they do
                ' not affect the type.
                If String.IsNullOrEmpty(s) OrElse emptySet.Contains(s) OrElse String.Equals(s, "nan", StringComparison.Ordinal) Then
                    Continue For
                End If

                testedValues += 1

                ' Once a test fails its flag stays False, so later rows are not checked for that
                ' type again.
                If canDouble Then
                    TestCanDouble(s, numberFormats, canNumberGroupComma, canNumberGroupDot, canDouble)
                End If

                If canDouble Then
                    numberCheckedRows += 1
                End If

                If canDate Then
                    TestCanDate(s, dateFormats, minDate, maxDate, canDate)
                End If

                If canDate Then
                    dateCheckedRows += 1
                End If

                ' Only "true" or "false" in any letter case keep a column boolean.
                If canBool Then
                    If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then
                        boolCheckedRows += 1
                    Else
                        canBool = False
                    End If
                End If

                ' Stops early once nothing is left to test for number, date or boolean.
                If numberFormats.Count = 0 AndAlso dateFormats.Count = 0 AndAlso Not canBool Then
                    Exit For
                End If

            End If

        Next

        ' Boolean wins only when at least one true/false string was seen and no value fitted
        ' number or date.
        If boolCheckedRows > 0 AndAlso canBool <> False AndAlso numberCheckedRows = 0 AndAlso dateCheckedRows = 0 Then
            columnDatatype = DataType.BooleanType
            Return True
        End If

        If numberCheckedRows > 0 Then

            ' Iterating backwards keeps the remaining indexes valid while removing. Formats with
            ' space grouping are never removed here.
            For i = numberFormats.Count - 1 To 0 Step -1
                ' Remove formats whose group separator was ruled out
                If numberFormats(i).NumberFormat.NumberGroupSeparator = "," AndAlso Not canNumberGroupComma Then
                    numberFormats.RemoveAt(i)
                ElseIf numberFormats(i).NumberFormat.NumberGroupSeparator = "." AndAlso Not canNumberGroupDot Then
                    numberFormats.RemoveAt(i)
                End If
            Next

        End If

        ' Resolves values that parse as both number and date, such as "20210315". Date is chosen
        ' when more than five rows were sampled and every parsed date falls between 1970-01-01 and
        ' five years from now.
        If dateCheckedRows > 0 AndAlso dateFormats.Count > 0 AndAlso numberCheckedRows > 0 AndAlso numberFormats.Count > 0 AndAlso testValueCount > 5 AndAlso minDate >= New DateTime(1970, 1, 1) Then
            If maxDate < (Now.AddYears(5)) Then
                columnDatatype = DataType.DateTimeType
                dateFormat = dateFormats(0)
                Return True
            End If
        End If

        ' Example: "1,234" parses under both dot-decimal and comma-decimal formats. The survivors
        ' disagree on the decimal separator, so culture stays Nothing.
        If numberCheckedRows > 0 AndAlso numberFormats.Count > 0 Then
            ' Si la lista de formatos tiene mas de uno habrá que:
            ' revisar si todos tienen el mismo separador para el punto decimal.
            culture = numberFormats(0)
            Dim numberDecimalSeparator As String = numberFormats(0).NumberFormat.NumberDecimalSeparator
            For i = 1 To numberFormats.Count - 1
                If Not String.Equals(numberDecimalSeparator, numberFormats(i).NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal) Then
                    culture = Nothing
                    Exit For
                End If
            Next
        End If

        If dateCheckedRows > 0 AndAlso dateFormats.Count > 0 Then
            ' - if precise format finds one date only, continue. If finds ambiguous, get the most convenient
            If dateFormats.Count = 1 OrElse String.IsNullOrEmpty(preferredDateFormat) Then
                dateFormat = dateFormats(0)
            Else
                ' Only the first character of the preferred format is compared, ignoring case.
                ' "dd/MM/yyyy" picks the first surviving custom format that starts with "d"; the
                ' one-letter standard formats ("d" is en-US month first) are names, not patterns.
                Dim preferredFormatLetter As String = preferredDateFormat.Substring(0, 1)
                dateFormat = dateFormats(0)
                For Each kvp In dateFormats
                    If kvp.Item2.Length > 1 AndAlso String.Equals(kvp.Item2.Substring(0, 1), preferredFormatLetter, StringComparison.OrdinalIgnoreCase) Then
                        dateFormat = kvp
                        Exit For
                    End If
                Next
            End If
        End If

        ' When both counts cover every tested value, number is preferred over date.
        If numberCheckedRows > 0 AndAlso numberCheckedRows = testedValues Then
            columnDatatype = DataType.NumberType
        ElseIf dateCheckedRows > 0 AndAlso dateCheckedRows = testedValues Then
            columnDatatype = DataType.DateTimeType
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Prunes numberFormats to the cultures that can parse s, and clears the grouping flags when
    ''' s's digit pattern rules out that separator. It sets canDouble to False when s cannot be a
    ''' number.
    ''' </summary>
    Private Shared Sub TestCanDouble(s As String, numberFormats As IList(Of CultureInfo), ByRef canNumberGroupComma As Boolean, ByRef canNumberGroupDot As Boolean, ByRef canDouble As Boolean)

        ' Long digit strings stay strings when KeepLongAsString is on.
        If s.Length > 15 AndAlso KeepLongAsString Then
            canDouble = False

        ElseIf s.StartsWith("0", StringComparison.Ordinal) AndAlso Not s.StartsWith("0.", StringComparison.Ordinal) AndAlso Not s.StartsWith("0,", StringComparison.Ordinal) AndAlso Not String.Equals(s, "0", StringComparison.Ordinal) Then
            canDouble = False

        Else
            ' Eliminamos los valores positivos con + opcional para el signo porque containers los considera numeros
            If s.Length > 1 AndAlso s.StartsWith("+", StringComparison.Ordinal) Then
                s = s.Substring(1)
            End If
            ' Percentages
            If s.Length > 1 AndAlso s.EndsWith("%", StringComparison.Ordinal) Then
                s = s.Substring(0, s.Length - 1)
            End If

            If numberFormats.Count > 0 Then

                ' Failing indexes are collected from highest to lowest, so removing them in that
                ' order never shifts an index that has not been removed yet.
                Dim indexes As List(Of Integer) = New List(Of Integer)()
                Dim d As Double
                For i = numberFormats.Count - 1 To 0 Step -1
                    If Not Double.TryParse(s, NumberStyles.Any, numberFormats(i), d) Then
                        indexes.Add(i)
                    End If
                Next

                ' Si entre todas las culturas se quedan sin ninguna: para neutro o con dos puntos decimales, por ejemplo
                If indexes.Count = numberFormats.Count Then
                    canDouble = False

                    ' Si algun formato no lo reconoce, descontarlo de la lista
                Else
                    For Each index In indexes
                        numberFormats.RemoveAt(index)
                    Next

                    If numberFormats.Count = 1 AndAlso numberFormats(0).NumberFormat.NumberGroupSeparator = "." AndAlso s.Split(New Char() {"."c}).Length = 4 Then
                        numberFormats.RemoveAt(0)
                    End If

                    canDouble = canDouble AndAlso numberFormats.Count > 0
                End If
            End If

            ' The grouping check only runs while more than one culture is left to separate.
            If canDouble AndAlso numberFormats.Count > 1 Then

                ' Test number of digits after number group separator EU
                If canNumberGroupComma OrElse canNumberGroupDot Then

                    ' Example: "1,5" has its last comma at index 1, which is greater than the
                    ' length minus 4 (-1). Fewer than three digits follow, so comma grouping is
                    ' ruled out. For "1,2345" a fourth digit follows the comma, which also rules
                    ' it out.
                    Dim index As Integer = s.IndexOf(","c)
                    Dim pointIndex As Integer = s.IndexOf("."c)
                    If index > 0 AndAlso pointIndex < 0 Then
                        index = s.LastIndexOf(","c)
                        If index > s.Length - 4 Then
                            canNumberGroupComma = False
                        ElseIf index < s.Length - 4 AndAlso "0123456789".IndexOf(s(index + 4)) >= 0 Then
                            canNumberGroupComma = False
                        End If
                    ElseIf pointIndex > 0 AndAlso index < 0 Then
                        ' The same digit-count rule is applied to the last dot when the value has
                        ' no comma.
                        pointIndex = s.LastIndexOf("."c)
                        If pointIndex > s.Length - 4 Then
                            canNumberGroupDot = False
                        ElseIf pointIndex < s.Length - 4 AndAlso "0123456789".IndexOf(s(pointIndex + 4)) >= 0 Then
                            canNumberGroupDot = False
                        End If
                    End If

                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Prunes dateFormats to the patterns that exactly match s and widens minDate and maxDate with
    ''' every successful parse. If no pattern matches, it sets canDate to False and leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub TestCanDate(s As String, dateFormats As IList(Of Tuple(Of CultureInfo, String)), ByRef minDate As DateTime, ByRef maxDate As DateTime, ByRef canDate As Boolean)

        If dateFormats.Count > 0 Then
            ' Strings of four characters or fewer without a colon, such as "2021" or "12", are
            ' rejected as dates.
            If s.Length <= 4 AndAlso s.IndexOfAny(New Char() {":"c}) < 0 Then
                canDate = False
            Else
                Dim indexes As List(Of Integer) = New List(Of Integer)()
                Dim result As DateTime
                ' The descending loop lets the later removals go by index without shifting the
                ' entries still to be removed.
                For i = dateFormats.Count - 1 To 0 Step -1
                    If Not DateTime.TryParseExact(s, dateFormats(i).Item2, dateFormats(i).Item1, DateTimeStyles.NoCurrentDateDefault, result) Then
                        indexes.Add(i)
                    Else
                        ' The range covers all matching patterns, so an ambiguous value adds every
                        ' date it could mean.
                        If minDate > result Then
                            minDate = result
                        End If
                        If maxDate < result Then
                            maxDate = result
                        End If
                    End If
                Next

                ' Si entre todas las culturas se quedan sin ninguna: para neutro o con dos puntos decimales, por ejemplo
                If indexes.Count = dateFormats.Count Then
                    canDate = False

                Else
                    ' Si algun formato no lo reconoce, descontarlo de la lista
                    For Each index In indexes
                        ' Removing only the failed formats means the list is never emptied here.
                        dateFormats.RemoveAt(index)
                    Next
                    canDate = True
                End If
            End If
        End If

    End Sub

#End Region

End Class

''' <summary>
''' Holds a field definition's attributes as raw strings, plus a helper that strips surrounding
''' quotes.
''' </summary>
Friend Class FmtField
    Public Number As String
    Public DataType As String
    Public F As String
    Public Size As String
    Public Separator As String
    Public Order As String
    Public Name As String
    Public Collation As String
    ''' <summary>
    ''' Removes one pair of surrounding double quotes. Example: "\"abc\"" becomes "abc", while a
    ''' two-character value of two quotes is returned unchanged because its length is not greater
    ''' than 2.
    ''' </summary>
    Public Shared Function GetUnquotedValue(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        ElseIf value.Length > 2 AndAlso value.StartsWith("""", StringComparison.Ordinal) AndAlso value.EndsWith("""", StringComparison.Ordinal) Then
            Return value.Substring(1, value.Length - 2)
        End If
        Return value
    End Function
End Class

End Namespace
