' Reads one column of the reader's current row by ordinal and maps database NULL to a fixed
' result: Nothing for reference and nullable results, 0 or False for plain numbers and booleans,
' or a caller-given default. Each reader calls IsDBNull before GetValue, so the reader must
' already be positioned on a row. The time-span and boolean readers accept several stored shapes.
' The plain TimeSpan and Boolean variants delegate to their nullable or defaulted counterparts.
Namespace DbCore
Friend NotInheritable Class DataReaderHelper
    Private Sub New()
        ' prevent instantiating this class
    End Sub

#Region " GetImmutableValue "

    ''' <summary>
    ''' Returns the raw provider value and maps DBNull to Nothing, so callers never receive
    ''' DBNull.Value.
    ''' </summary>
    Friend Shared Function GetObject(ByVal reader As IDataReader, ByVal ordinal As Integer) As Object
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return reader.GetValue(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Any non-null value is converted with ToString and then trimmed, so padded text such as "ab
    ''' " comes back as "ab". An all-space value becomes an empty string, which stays distinct from
    ''' Nothing for NULL.
    ''' </summary>
    Friend Shared Function GetString(ByVal reader As IDataReader, ByVal ordinal As Integer) As String
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return reader.GetValue(ordinal).ToString.Trim
        End If
    End Function

    ''' <summary>
    ''' NULL yields 0, which cannot be told apart from a stored zero; use GetNullableInteger when
    ''' that matters. CInt rounds fractional values (2.5 gives 2) and throws OverflowException
    ''' outside the Int32 range.
    ''' </summary>
    Friend Shared Function GetInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer
        If reader.IsDBNull(ordinal) = True Then
            Return 0
        Else
            Return CInt(reader.GetValue(ordinal))
        End If
    End Function

    Friend Shared Function GetNullableInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return CInt(reader.GetValue(ordinal))
        End If
    End Function

    ''' <summary>
    ''' Follows the same NULL-to-0 rule as GetInteger, widened to 64 bits through CLng.
    ''' </summary>
    Friend Shared Function GetInt64(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long
        If reader.IsDBNull(ordinal) = True Then
            Return 0
        Else
            Return CLng(reader.GetValue(ordinal))
        End If
    End Function

    Friend Shared Function GetNullableInt64(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return CLng(reader.GetValue(ordinal))
        End If
    End Function
#End Region

#Region " GetNullableValue "

    ''' <summary>
    ''' Behaves exactly like GetInt64; both return 0 for NULL.
    ''' </summary>
    Friend Shared Function GetLong(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long
        If reader.IsDBNull(ordinal) = True Then
            Return 0
        Else
            Return CLng(reader.GetValue(ordinal))
        End If
    End Function

    Friend Shared Function GetNullableLong(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return CLng(reader.GetValue(ordinal))
        End If
    End Function


    Friend Shared Function GetNullableDouble(ByVal reader As IDataReader, ByVal ordinal As Integer) As Double?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return CDbl(reader.GetValue(ordinal))
        End If
    End Function

    ''' <summary>
    ''' CDate accepts a stored date or text that can be converted to one; any other value throws.
    ''' </summary>
    Friend Shared Function GetNullableDateTime(ByVal reader As IDataReader, ByVal ordinal As Integer) As Date?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            Return CDate(reader.GetValue(ordinal))
        End If
    End Function

    ''' <summary>
    ''' Both NULL and unsupported stored types end up as TimeSpan.Zero here, because Nothing
    ''' converts to the default TimeSpan.
    ''' </summary>
    Friend Shared Function GetTimeSpan(ByVal reader As IDataReader, ByVal ordinal As Integer) As TimeSpan
        Dim timeSpanNullable As TimeSpan? = GetNullableTimeSpan(reader, ordinal)
        If timeSpanNullable.HasValue = True Then
            Return timeSpanNullable.Value
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Accepts three stored shapes: a TimeSpan as is, a DateTime reduced to its time of day, or an
    ''' Int32 read as seconds after a base date, of which only the time-of-day part is kept.
    ''' </summary>
    Friend Shared Function GetNullableTimeSpan(ByVal reader As IDataReader, ByVal ordinal As Integer) As TimeSpan?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        End If

        Dim readerValue As Object = reader.GetValue(ordinal)
        If TypeOf (readerValue) Is TimeSpan Then
            Return CType(readerValue, TimeSpan)

        Else
            Dim dateTimeValue As DateTime
            If TypeOf (readerValue) Is DateTime Then
                dateTimeValue = CDate(readerValue)
                Return dateTimeValue.TimeOfDay
            ElseIf TypeOf (readerValue) Is Int32 Then
                dateTimeValue = New DateTime(621355968000000000) ' = New DateTime(1970, 1, 1)
                ' For example, 90061 seconds is one day, one hour, one minute and one second, so
                ' the result is 01:01:01; whole days are dropped.
                dateTimeValue = dateTimeValue.AddSeconds(CType(readerValue, Int32))
                Return dateTimeValue.TimeOfDay
            Else
                ' Any other type, such as a string, gives Nothing, exactly as NULL does.
                Return Nothing
            End If
        End If
    End Function

    Friend Shared Function GetNullableBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer) As Boolean?
        If reader.IsDBNull(ordinal) = True Then
            Return Nothing
        Else
            ' The default passed here never takes effect, because NULL has already been handled
            ' above.
            Return GetBoolean(reader, ordinal, False)
        End If
    End Function

    ''' <summary>
    ''' NULL reads as False.
    ''' </summary>
    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer) As Boolean
        Return GetBoolean(reader, ordinal, False)
    End Function

    ''' <summary>
    ''' Only NULL returns defaultValue. A non-null value that is not recognized as true returns
    ''' False, not the default.
    ''' </summary>
    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer, ByVal defaultValue As Boolean) As Boolean
        If reader.IsDBNull(ordinal) = True Then
            Return defaultValue
        End If

        Dim readerValue As Object = reader.GetValue(ordinal)
        If TypeOf (readerValue) Is String Then
            ' Strings are matched case-insensitively, so "yes", "Y" and "1" are true, while "0",
            ' "no" or "T" fall through to False.
            Select Case CStr(readerValue).ToUpperInvariant
                Case "TRUE", "YES", "Y", "1"
                    Return True
                Case Else
                    ' Nothing
            End Select
        ElseIf TypeOf (readerValue) Is Boolean Then
            Return CBool(readerValue)
        ElseIf readerValue.ToString = "1" Then
            Return True
        End If

        Return False
    End Function

#End Region

End Class
End Namespace
