' Turns provider-specific info-message event arguments into one plain Message string, or wraps a
' message passed in directly. The provider is recognised by the full type name of the argument,
' and its members are read late-bound with CallByName, so no provider assembly has to be
' referenced. MySQL errors are joined one per line and the Npgsql notice supplies MessageText. Any
' other type must expose Message, from which SQL Server driver prefixes are stripped.
Imports System.Text

Namespace DbCore
    Friend Class DbInfoMessageEventArgs : Inherits EventArgs

        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Sub New(eventArgs As EventArgs)
            If eventArgs Is Nothing Then
                Return
            End If
            ' If a member is missing or a call gets bad arguments, the exception is swallowed and
            ' Message keeps whatever was already set, which is Nothing if nothing was.
            Try
                Select Case eventArgs.GetType.ToString
                    Case "MySql.Data.MySqlClient.MySqlInfoMessageEventArgs", "MySqlConnector.MySqlInfoMessageEventArgs"
                        ' MySQL reports a list of errors (an array in MySql.Data). Each message
                        ' goes on its own line, so the text ends with a line break.
                        Dim errors As IEnumerable = DirectCast(CallByName(eventArgs, "errors", CallType.Get), IEnumerable)
                        Dim sb As New StringBuilder
                        For Each e As Object In errors
                            sb.AppendLine(CStr(CallByName(e, "Message", CallType.Get)))
                        Next
                        Message = sb.ToString
                    Case "Npgsql.NpgsqlNoticeEventArgs"
                        Dim notice As Object = CallByName(eventArgs, "Notice", CallType.Get)
                        If notice Is Nothing Then
                            Return
                        End If
                        Message = CStr(CallByName(notice, "MessageText", CallType.Get))
                    Case Else
                        Message = CStr(CallByName(eventArgs, "Message", CallType.Get))
                        ' Prefixes are removed only when the marker does not start the text. For
                        ' example, "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]Done"
                        ' becomes "Done".
                        If Message.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then
                            For Each s As String In {
                                            "[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]",
                                            "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]",
                                            "[Microsoft][ODBC SQL Server Driver][SQL Server]",
                                            "[Microsoft][SQL Server Native Client 11.0][SQL Server]",
                                            "[Microsoft][SQL Server Native Client 10.0][SQL Server]"
                                            }
                                Message = Message.Replace(s, "")
                            Next
                        End If
                End Select
            Catch ex As ArgumentException
            Catch ex As MissingMemberException
            End Try
        End Sub

    End Class

End Namespace
