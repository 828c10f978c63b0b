' Holds the outcome of the most recent database or web call in shared state: a DbExecuteStatus and
' a message, both writable only inside the assembly. SetFromHttpStatusCode fills both from an HTTP
' status code, with GetWebErrorMessage supplying the text. SimplifyMessage collapses a repeated
' leading block of lines into one copy followed by a count.
Imports System.Net
Imports System.Globalization

Namespace DbCore

    Friend NotInheritable Class DbLastExecuteStatus

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Stays NotInitialized until something records a result.
        ''' </summary>
        Private Shared _LastStatus As DbExecuteStatus = DbExecuteStatus.NotInitialized
        Private Shared _LastMessage As String

        Public Shared Property LastStatus As DbExecuteStatus
            Get
                Return _LastStatus
            End Get
            Friend Set(value As DbExecuteStatus)
                _LastStatus = value
            End Set
        End Property

        Public Shared Property LastMessage As String
            Get
                Return _LastMessage
            End Get
            Friend Set(value As String)
                _LastMessage = value
            End Set
        End Property

        ''' <summary>
        ''' True only for SqlError and NoPermission.
        ''' </summary>
        Friend Shared Function IsQueryRelated(status As DbExecuteStatus) As Boolean
            Return status = DbExecuteStatus.SqlError OrElse status = DbExecuteStatus.NoPermission
        End Function

        Friend Shared Function SimplifyMessage(s As String) As String

            If String.IsNullOrEmpty(s) Then
                Return s
            End If
            Dim i As Integer = s.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            If i < 0 Then
                Return s
            End If
            ' Finds the next occurrence of the first line, including its line-break character. The
            ' text from the start up to that point becomes the block to count.
            Dim j As Integer = s.IndexOf(s.Substring(0, i + 1), i + 1, StringComparison.Ordinal)
            If j < 0 Then
                Return s
            End If
            Dim templ As String = s.Substring(0, j)
            Dim k As Integer = 1
            ' Counts only back-to-back copies from the start, because j is recomputed as k times
            ' the block length. Example: "abc\nabc\nabc\nxyz" gives block "abc\n", k = 3, j = 12
            ' and the result "abc (3)\nxyz".
            While j < s.Length AndAlso s.Substring(j).StartsWith(templ, StringComparison.Ordinal)
                k += 1
                j = k * templ.Length
            End While
            If k = 1 Then
                Return s
            End If
            Dim line2 As String = templ.TrimEnd()
            ' The count goes after the block's last line and before its trailing whitespace, which
            ' is kept.
            templ = String.Format(CultureInfo.InvariantCulture, "{0} ({1}){2}", line2, k, If(line2.Length < templ.Length, templ.Substring(line2.Length), ""))
            If j < s.Length Then
                Return templ & s.Substring(j)
            End If
            Return templ
        End Function

        Friend Shared Sub SetFromHttpStatusCode(statusCode As Integer)

            LastMessage = GetWebErrorMessage(statusCode)
            Select Case statusCode
                Case HttpStatusCode.OK
                    LastStatus = DbExecuteStatus.Ok
                Case HttpStatusCode.NotFound
                    LastStatus = DbExecuteStatus.ServerNotFound
                ' BadRequest, Unauthorized and Forbidden are all reported as NoPermission, and
                ' every unlisted code becomes GeneralError.
                Case HttpStatusCode.BadRequest, HttpStatusCode.Unauthorized, HttpStatusCode.Forbidden
                    LastStatus = DbExecuteStatus.NoPermission
                Case Else
                    LastStatus = DbExecuteStatus.GeneralError
            End Select

        End Sub

        Friend Shared Function GetWebErrorMessage(statusCode As Integer) As String
            ' The text is the HttpStatusCode name when one is defined, so 404 gives "NotFound".
            ' Otherwise it is a WebExceptionStatus name, and failing that the plain number, so 999
            ' gives "999".
            If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then
                Return CType(statusCode, HttpStatusCode).ToString()
            End If
            If [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then
                Return CType(statusCode, WebExceptionStatus).ToString()
            End If
            Return statusCode.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
