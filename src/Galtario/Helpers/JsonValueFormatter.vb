' Turns .NET values into JSON text. Each Format overload renders one scalar as a finished JSON
' token, with dates and times already wrapped in quotes and 0, 3 or 7 fraction digits chosen from
' the ticks. GetJson builds a one-shot Formatter whose constructor walks the value recursively. It
' checks an exact-type table first, then dictionaries, other enumerables and value types, and
' falls back to public properties read by reflection. JsonEncode and the Formatter's string writer
' share QuotedChars and the same right-to-left escaping.
Imports Galtario.Data
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Xml

Namespace Global.Galtario.Helpers

Friend NotInheritable Class JsonValueFormatter

    ''' <summary>
    ''' Every format opens and closes with a quoted '"' literal, so the Format methods return
    ''' complete JSON strings that the writer appends with no further quoting.
    ''' </summary>
    Friend Const DateFormat As String = "'""'yyyy'-'MM'-'dd'""'" 'Round trip date [yyyy-MM-dd] wq extra qoutations ["2022-08-22"]
    ''' <summary>
    ''' For a TimeSpan, hh is only the hours part (0 to 23), so Format(TimeSpan) sends anything with
    ''' whole days to FormatDuration.
    ''' </summary>
    Friend Const TimeFormat0 As String = "'""'hh':'mm':'ss'""'" 'Round trip time [hh:mm:ss]
    Friend Const TimeFormat3 As String = "'""'hh':'mm':'ss'.'fff'""'" 'Round trip time [hh:mm:ss.mmm]
    Friend Const TimeFormat7 As String = "'""'hh':'mm':'ss'.'fffffff'""'" 'Round trip time [hh:mm:ss.fffffff]
    ' Does not include timezone
    Friend Const DateTimeFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'" '[yyyy-MM-ddTHH:mm:ss]
    Friend Const DateTimeFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'" '[yyyy-MM-ddTHH:mm:ss.mmm]
    Friend Const DateTimeFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'" 'Round trip datetime [yyyy-MM-ddTHH:mm:ss.fffffff]
    ''' <summary>
    ''' The Z is plain text: the clock value is written unchanged whatever its Kind.
    ''' </summary>
    Friend Const DateTimeZFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z''""'" 'Round trip datetime UTC/GMT [yyyy-MM-ddTHH:mm:ssZ]
    Friend Const DateTimeZFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z''""'" 'Round trip datetime UTC/GMT [yyyy-MM-ddTHH:mm:ss.lllZ]
    Friend Const DateTimeZFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z''""'" 'Round trip datetime UTC/GMT [yyyy-MM-ddTHH:mm:ss.fffffffZ]
    ''' <summary>
    ''' zzz writes the offset as sign, hours and minutes, e.g. +02:00.
    ''' </summary>
    Friend Const DateTimeOffsetFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'" 'Round trip date time offset [yyyy-MM-ddTHH:mm:ssZ]
    Friend Const DateTimeOffsetFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'" 'Round trip date time offset [yyyy-MM-ddTHH:mm:ss.fffZ]
    Friend Const DateTimeOffsetFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'" 'Round trip date time offset [yyyy-MM-ddTHH:mm:ss.fffffffZ]
    ''' <summary>
    ''' Backslash, double quote and every control character below U+0020: the characters escaped
    ''' by JsonEncode and Formatter.
    ''' </summary>
    Friend Shared ReadOnly QuotedChars() As Char = Enumerable.Range(0, 32).Select(Function(i) ChrW(i)).Concat({ChrW(92), ChrW(34)}).ToArray

    ''' <summary>
    ''' Maps an exact runtime type to a writer category for Formatter.Add: 1 string, 2 integer, 3
    ''' floating, 4 to 7 the Format overloads, 8 dictionary, 9 list, 10 quoted ToString. The lookup
    ''' uses value.GetType(), so subclasses and other generic instantiations miss the table and fall
    ''' to the later checks.
    ''' </summary>
    Private Shared ReadOnly GenericTypes As Dictionary(Of Type, Integer) = New Dictionary(Of Type, Integer) From {
            {GetType(String), 1},
            {GetType(Char), 1},
            {GetType(Integer), 2},
            {GetType(Long), 2},
            {GetType(Short), 2},
            {GetType(UInteger), 2},
            {GetType(ULong), 2},
            {GetType(UShort), 2},
            {GetType(Byte), 2},
            {GetType(SByte), 2},
            {GetType(Double), 3},
            {GetType(Decimal), 3},
            {GetType(Single), 3},
            {GetType(DateTime), 4},
            {GetType(DateTimeOffset), 5},
            {GetType(TimeSpan), 6},
            {GetType(Boolean), 7},
            {GetType(Dictionary(Of String, Object)), 8},
            {GetType(IDictionary(Of String, Object)), 8},
            {GetType(List(Of Object)), 9},
            {GetType(IList(Of Object)), 9},
            {GetType(PhysicalAddress), 10},
            {GetType(Net.IPAddress), 10},
            {GetType(Guid), 10}}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a quoted JSON string literal, or unquoted null for Nothing. Escapes are made from
    ''' the last special character backwards, so each insertion only shifts text already handled,
    ''' and positions found in value still match the builder. Example: x, TAB, y becomes "x\ty" in
    ''' quotes.
    ''' </summary>
    Friend Shared Function JsonEncode(value As String) As String
        If value Is Nothing Then
            Return "null"
        End If
        Dim index As Integer
        index = value.LastIndexOfAny(QuotedChars)
        If index < 0 Then
            Return """"c + value + """"c
        End If
        Dim sb As New StringBuilder(value)
        Do While index >= 0
            Select Case sb(index)
                Case ChrW(13)
                    sb(index) = "r"c
                Case ChrW(10)
                    sb(index) = "n"c
                Case ChrW(9)
                    sb(index) = "t"c
                Case ChrW(12)
                    sb(index) = "f"c
                Case ChrW(92), ChrW(34)
                Case Else
                    sb(index) = "u"c
                    ' The code is read from value because the builder character was just
                    ' overwritten with u.
                    sb.Insert(index + 1, AscW(value(index)).ToString("x4", CultureInfo.InvariantCulture))
            End Select
            sb.Insert(index, "\"c)
            ' Stops at 0 because LastIndexOfAny rejects a start index of -1.
            If index = 0 Then
                Exit Do
            End If
            index = value.LastIndexOfAny(QuotedChars, index - 1)
        Loop
        sb.Insert(0, """"c)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    Friend Shared Function Format(value As Boolean) As Object
        If value = False Then
            Return "false"
        End If
        Return "true"
    End Function

    ''' <summary>
    ''' A value exactly at midnight is written as a date only, e.g. 2022-08-22 00:00 gives
    ''' "2022-08-22"; any other time goes through FormatDateTime.
    ''' </summary>
    Friend Shared Function Format(value As Date) As Object
        If value.Date = value Then
            Return value.ToString(DateFormat, CultureInfo.InvariantCulture)
        End If
        Return FormatDateTime(value)
    End Function

    ''' <summary>
    ''' Precision comes from the sub-second ticks, at 10,000 per millisecond. Example: 10:00:00.5
    ''' leaves 5,000,000 over the second and 0 over the millisecond, so it is written with .500.
    ''' Whole seconds get no fraction, and finer values get 7 digits.
    ''' </summary>
    Friend Shared Function FormatDateTime(value As DateTime) As Object
        Dim fraction As Boolean = (value.Ticks Mod TimeSpan.TicksPerSecond > 0L)
        If fraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0L Then
            Return value.ToString(DateTimeFormat7, CultureInfo.InvariantCulture)
        ElseIf fraction Then
            Return value.ToString(DateTimeFormat3, CultureInfo.InvariantCulture)
        End If
        Return value.ToString(DateTimeFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Same precision rule as FormatDateTime, with a literal Z after the digits.
    ''' </summary>
    Friend Shared Function FormatDateTimeOffset(value As DateTime) As Object
        Dim fraction As Boolean = (value.Ticks Mod TimeSpan.TicksPerSecond > 0L)
        If fraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0L Then
            Return value.ToString(DateTimeZFormat7, CultureInfo.InvariantCulture)
        ElseIf fraction Then
            Return value.ToString(DateTimeZFormat3, CultureInfo.InvariantCulture)
        End If
        Return value.ToString(DateTimeZFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Ticks counts the clock time, and offsets are whole minutes, so only the local time decides
    ''' the precision.
    ''' </summary>
    Friend Shared Function Format(value As DateTimeOffset) As Object
        Dim fraction As Boolean = (value.Ticks Mod TimeSpan.TicksPerSecond > 0L)
        If fraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0L Then
            Return value.ToString(DateTimeOffsetFormat7, CultureInfo.InvariantCulture)
        ElseIf fraction Then
            Return value.ToString(DateTimeOffsetFormat3, CultureInfo.InvariantCulture)
        End If
        Return value.ToString(DateTimeOffsetFormat0, CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function Format(value As TimeSpan) As Object
        ' Negative spans and spans of a day or more don't fit hh:mm:ss, so they are written as an
        ' ISO 8601 duration instead.
        If value < TimeSpan.Zero OrElse value.Days > 0 Then
            Return FormatDuration(value)
        End If
        Dim fraction As Boolean = (value.Ticks Mod TimeSpan.TicksPerSecond > 0L)
        If fraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0L Then
            Return value.ToString(TimeFormat7, CultureInfo.InvariantCulture)
        ElseIf fraction Then
            Return value.ToString(TimeFormat3, CultureInfo.InvariantCulture)
        End If
        Return value.ToString(TimeFormat0, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' XmlConvert writes the xs:duration form, e.g. 26 hours gives "P1DT2H".
    ''' JsonValueParser.GetTypedValue finds no '-' or ':' after the first character of such text and
    ''' returns it as a String.
    ''' </summary>
    Friend Shared Function FormatDuration(value As TimeSpan) As Object
        Return """"c + XmlConvert.ToString(value) + """"c
    End Function

    Friend Shared Function Format(value As Guid) As Object
        Return """"c + value.ToString() + """"c
    End Function

    ''' <summary>
    ''' ignoreNulls drops null dictionary values and null properties, but not null list items.
    ''' </summary>
    Friend Shared Function GetJson(value As Object, ignoreNulls As Boolean) As String
        Return New Formatter(value, ignoreNulls).Result
    End Function

    ''' <summary>
    ''' The constructor does all the work and leaves the text in Result. The Add overloads append to
    ''' the shared Sb and call each other for nested values.
    ''' </summary>
    Private Class Formatter

        Private ReadOnly IgnoreNulls As Boolean

        Friend ReadOnly Result As String

        Private ReadOnly Sb As StringBuilder

        Public Sub New(value As Object, ignoreNullValues As Boolean)
            Me.IgnoreNulls = ignoreNullValues
            If value Is Nothing Then
                Me.Result = "null"
                Return
            End If
            Me.Sb = New StringBuilder()
            Me.Add(value)
            Me.Result = Me.Sb.ToString()
        End Sub

        ''' <summary>
        ''' Dispatch order matters. The table comes first so strings, which are also enumerables of
        ''' Char, are written as strings. Both dictionary checks precede IEnumerable because
        ''' dictionaries are enumerable too. Only reference types that match none of these reach
        ''' reflection.
        ''' </summary>
        Private Sub Add(value As Object)
            If value Is Nothing Then
                Me.Sb.Append("null")
                Return
            End If
            Dim t As Type = value.[GetType]()
            Dim index As Integer
            If JsonValueFormatter.GenericTypes.TryGetValue(t, index) Then
                Select Case index
                    Case 1
                        ' CStr turns a Char into a one-character String for the escaping overload.
                        Me.Add(CStr(value))
                        Return
                    Case 2
                        Me.Sb.Append(value)
                        Return
                    Case 3
                        Dim text As String = CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                        ' NaN and infinities have no JSON number form and are written as null.
                        If Not Char.IsDigit(text(text.Length - 1)) Then
                            Me.Sb.Append("null")
                            Return
                        End If
                        Me.Sb.Append(text)
                        ' Whole values gain .0 so they still read as floating, e.g. Double 3.0
                        ' gives "3" and is written 3.0; 1E+20 and 2.50 stay as they are.
                        If text.IndexOfAny(".E".ToCharArray()) < 0 Then
                            Me.Sb.Append(".0")
                        End If
                        Return
                    Case 4
                        Me.Sb.Append(JsonValueFormatter.Format(CDate(value)))
                        Return
                    Case 5
                        Me.Sb.Append(JsonValueFormatter.Format(CType(value, DateTimeOffset)))
                        Return
                    Case 6
                        Me.Sb.Append(JsonValueFormatter.Format(CType(value, TimeSpan)))
                        Return
                    Case 7
                        Me.Sb.Append(JsonValueFormatter.Format(CBool(value)))
                        Return
                    Case 8
                        Me.Add(CType(value, IDictionary(Of String, Object)))
                        Return
                    Case 9
                        ' The cast to IEnumerable selects the array overload.
                        Me.Add(CType(CType(value, IList(Of Object)), IEnumerable))
                        Return
                End Select
                ' Category 10 (Guid, IPAddress, PhysicalAddress) has no case and lands here as
                ' quoted ToString text.
                Me.Sb.Append(""""c)
                Me.Sb.Append(value)
                Me.Sb.Append(""""c)
                Return
            End If
            Dim genericDictionary As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
            If genericDictionary IsNot Nothing Then
                Me.Add(genericDictionary)
                Return
            End If
            Dim dictionary As IDictionary = TryCast(value, IDictionary)
            If dictionary IsNot Nothing Then
                Me.Add(dictionary)
                Return
            End If
            Dim enumerable As IEnumerable = TryCast(value, IEnumerable)
            If enumerable IsNot Nothing Then
                Me.Add(enumerable)
                Return
            End If
            ' Enums and structs not in the table are written as quoted ToString text, e.g. an enum
            ' value Red gives "Red".
            If t.IsPrimitive OrElse t.IsValueType Then
                Me.Sb.Append(""""c)
                Me.Sb.Append(value)
                Me.Sb.Append(""""c)
                Return
            End If
            Me.Add(value, t)
        End Sub

        Private Sub Add(obj As IDictionary(Of String, Object))
            Me.Sb.Append("{"c)
            For Each item As KeyValuePair(Of String, Object) In obj
                If item.Value IsNot Nothing OrElse Me.IgnoreNulls = False Then
                    Me.Add(item.Key)
                    Me.Sb.Append(":"c)
                    Me.Add(item.Value)
                    Me.Sb.Append(","c)
                End If
            Next
            ' A trailing comma is overwritten by the closing brace. If no entry was written, the
            ' last character is the opening brace, and the result is {}.
            If Me.Sb(Me.Sb.Length - 1) = ","c Then
                Me.Sb(Me.Sb.Length - 1) = "}"c
            Else
                Me.Sb.Append("}"c)
            End If
        End Sub

        ''' <summary>
        ''' Keys may be of any type and are written through the general Add.
        ''' </summary>
        Private Sub Add(obj As IDictionary)
            Me.Sb.Append("{"c)
            For Each key As Object In obj.Keys
                Dim value As Object = obj(key)
                If value IsNot Nothing OrElse Me.IgnoreNulls = False Then
                    ' Keys go through the general Add; any key written unquoted is then quoted.
                    Dim keyStart As Integer = Me.Sb.Length
                    Me.Add(key)
                    If Me.Sb(keyStart) <> """"c Then
                        Me.Sb.Insert(keyStart, """"c)
                        Me.Sb.Append(""""c)
                    End If
                    Me.Sb.Append(":"c)
                    Me.Add(value)
                    Me.Sb.Append(","c)
                End If
            Next
            If Me.Sb(Me.Sb.Length - 1) = ","c Then
                Me.Sb(Me.Sb.Length - 1) = "}"c
            Else
                Me.Sb.Append("}"c)
            End If
        End Sub

        ''' <summary>
        ''' Elements are written without checking IgnoreNulls, so nulls stay. An empty sequence
        ''' gives [].
        ''' </summary>
        Private Sub Add(arr As IEnumerable)
            Me.Sb.Append("["c)
            For Each o As Object In arr
                Me.Add(o)
                Me.Sb.Append(","c)
            Next
            If Me.Sb(Me.Sb.Length - 1) = ","c Then
                Me.Sb(Me.Sb.Length - 1) = "]"c
            Else
                Me.Sb.Append("]"c)
            End If
        End Sub

        ''' <summary>
        ''' Properties follow the order GetProperties returns. A type with no public instance
        ''' properties is written as null, not {}.
        ''' </summary>
        Private Sub Add(obj As Object, t As Type)
            Dim propertyInfoArray As Reflection.PropertyInfo() = t.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            Dim length As Integer = propertyInfoArray.Length
            If length <= 0 Then
                Me.Sb.Append("null")
                Return
            End If
            Me.Sb.Append("{"c)
            For Each propertyInfo As Reflection.PropertyInfo In propertyInfoArray
                Dim value As Object = propertyInfo.GetValue(obj)
                If value IsNot Nothing OrElse Me.IgnoreNulls = False Then
                    Me.Add(propertyInfo.Name)
                    Me.Sb.Append(":"c)
                    Me.Add(value)
                    Me.Sb.Append(","c)
                End If
            Next
            If Me.Sb(Me.Sb.Length - 1) = ","c Then
                Me.Sb(Me.Sb.Length - 1) = "}"c
            Else
                Me.Sb.Append("}"c)
            End If
        End Sub

        ''' <summary>
        ''' Same escaping as JsonEncode, done in Sb. length marks where value starts, so position
        ''' num in value is num + length in the builder, because only text to the right has changed
        ''' yet.
        ''' </summary>
        Private Sub Add(value As String)
            If value Is Nothing Then
                Me.Sb.Append("null")
                Return
            End If
            Dim num As Integer = value.LastIndexOfAny(JsonValueFormatter.QuotedChars)
            If num < 0 Then
                Me.Sb.Append(""""c)
                Me.Sb.Append(value)
                Me.Sb.Append(""""c)
                Return
            End If
            Me.Sb.Append(""""c)
            Dim length As Integer = Me.Sb.Length
            Me.Sb.Append(value)
            Do While num >= 0
                Select Case Me.Sb(num + length)
                    Case ChrW(13)
                        Me.Sb(num + length) = "r"c
                    Case ChrW(10)
                        Me.Sb(num + length) = "n"c
                    Case ChrW(9)
                        Me.Sb(num + length) = "t"c
                    Case ChrW(12)
                        Me.Sb(num + length) = "f"c
                    Case ChrW(92), ChrW(34)
                    Case Else
                        Me.Sb(num + length) = "u"c
                        Me.Sb.Insert(num + length + 1, AscW(value(num)).ToString("x4", CultureInfo.InvariantCulture))
                End Select
                Me.Sb.Insert(num + length, "\"c)
                If num = 0 Then
                    Exit Do
                End If
                num = value.LastIndexOfAny(JsonValueFormatter.QuotedChars, num - 1)
            Loop
            Me.Sb.Append(""""c)
        End Sub

    End Class

End Class

End Namespace
