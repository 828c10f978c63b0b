Namespace DbCore
    ''' <summary>
    ''' The state kept for one column of a data reader: the function that reads its cells and
    ''' what sampling found about the fractions of seconds in its date and time values.
    ''' </summary>
    Friend Class DbReaderColumnContext
        Implements IDbReaderColumnContext

        ''' <summary>
        ''' The function that turns a cell of the column into the output value.
        ''' </summary>
        Friend Property GetValue As DbReaderValueFunction Implements IDbReaderColumnContext.GetValue

        ''' <summary>
        ''' True once a DateTime or DateTimeOffset value has been sampled, so HasMicroseconds and
        ''' HasMilliseconds hold for the whole column.
        ''' </summary>
        Friend Property DateTimeChecked As Boolean Implements IDbReaderColumnContext.DateTimeChecked

        ''' <summary>
        ''' True once a TimeSpan value has been sampled.
        ''' </summary>
        Friend Property TimeSpanChecked As Boolean Implements IDbReaderColumnContext.TimeSpanChecked

        ''' <summary>
        ''' True when a sampled value has a part below one millisecond.
        ''' </summary>
        Friend Property HasMicroseconds As Boolean Implements IDbReaderColumnContext.HasMicroseconds

        ''' <summary>
        ''' True when a sampled value has a part below one second. Always True with
        ''' HasMicroseconds.
        ''' </summary>
        Friend Property HasMilliseconds As Boolean Implements IDbReaderColumnContext.HasMilliseconds

        ''' <summary>
        ''' Records the fraction of a sampled DateTime. Returns True once microseconds are found,
        ''' as no later value can change the column's flags, so the caller stops sampling.
        ''' </summary>
        Friend Function CheckDateTimeValue(value As DateTime) As Boolean
            DateTimeChecked = True
            CheckTicks(value.Ticks)
            Return HasMicroseconds
        End Function

        ''' <summary>
        ''' As CheckDateTimeValue, on the clock time of the DateTimeOffset.
        ''' </summary>
        Friend Function CheckDateTimeOffsetValue(value As DateTimeOffset) As Boolean
            DateTimeChecked = True
            CheckTicks(value.Ticks)
            Return HasMicroseconds
        End Function

        ''' <summary>
        ''' As CheckDateTimeValue, for TimeSpan columns.
        ''' </summary>
        Friend Function CheckTimeSpanValue(value As TimeSpan) As Boolean
            TimeSpanChecked = True
            CheckTicks(value.Ticks)
            Return HasMicroseconds
        End Function

        ''' <summary>
        ''' The flags only ever turn on, so one sampled value with a fraction sets them for the
        ''' column. A negative TimeSpan gives a negative remainder, hence the comparison with zero.
        ''' </summary>
        Private Sub CheckTicks(ticks As Long)
            If ticks Mod TimeSpan.TicksPerMillisecond <> 0 Then
                HasMicroseconds = True
                HasMilliseconds = True
            ElseIf ticks Mod TimeSpan.TicksPerSecond <> 0 Then
                HasMilliseconds = True
            End If
        End Sub

    End Class
End Namespace
