' Times database commands and writes each command's text, the finish time and the elapsed
' milliseconds to Trace, but only while the TraceSQL switch is enabled. Each instance keeps its
' own stopwatch and command text, so StartTrace must come before FinishTrace on the same instance.
' The lock is shared, so output from different instances does not interleave.
Imports System.Data.Common
Imports System.Globalization

Namespace DbCore

    Friend Class DbConnectTrace

#Region " TraceSQL Switch "
        Friend Shared Property TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL commands")
#End Region

#Region " Start/Finish Trace "
        Private Shared ReadOnly TraceLock As New Object
        Private ReadOnly TraceStopWatch As New Stopwatch
        Private TraceCommand As String

        Friend Sub StartTrace(command As DbCommand)
            StartTrace(command.CommandText)
        End Sub

        Friend Sub StartTrace(message As String)
            If TraceSQL.Enabled Then
                TraceStopWatch.Restart()
                TraceCommand = message
            End If
        End Sub

        Friend Sub FinishTrace(command As DbCommand)
            ' A FinishTrace with no running stopwatch writes nothing. That covers a missing
            ' StartTrace and a switch that was enabled only after StartTrace ran.
            If TraceSQL.Enabled AndAlso TraceStopWatch.IsRunning Then
                TraceStopWatch.Stop()
                ' When StartTrace got an empty message, the finished command's own text is written
                ' instead.
                If String.IsNullOrEmpty(TraceCommand) AndAlso command IsNot Nothing Then
                    TraceCommand = command.CommandText
                End If
                SyncLock TraceLock
                    Try
                        Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0}{1}{2:HH:mm:ss.fff} {3} ms", TraceCommand, vbCrLf, Date.Now, TraceStopWatch.ElapsedMilliseconds))
                        Trace.Flush()
                    Catch ex As Exception
                        ' A failed trace write turns the shared switch off, so later commands on
                        ' every instance are no longer traced.
                        TraceSQL.Enabled = False
                    End Try
                End SyncLock
                TraceCommand = Nothing
            End If
        End Sub
#End Region

    End Class

End Namespace
