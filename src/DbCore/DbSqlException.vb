' Turns exceptions thrown by many ADO.NET providers into a DbExecuteStatus and a tidied message,
' and separately answers whether an exception is a duplicate-key error. ProcessException is the
' entry point: it cleans the text with ReformatErrorMessage, then picks the error number or code
' by the exception's runtime type name. It reads provider properties late-bound with CallByName or
' reflection, so no provider assembly is referenced. It then hands code and raw message to
' GetExecuteStatus, which maps them per DbProviderType and otherwise falls back on whether a
' connection was being opened. IsPrimaryKeyViolation works alone, keyed by DbServerType. The
' shared ExecutablePath is set by callers and read only for two Oracle error codes.
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore.DbHelper

Namespace DbCore
    ''' <summary>
    ''' The private constructor and all-Shared members mean the class is used only through its
    ''' shared methods, never as an instance.
    ''' </summary>
    Friend NotInheritable Class DbSqlException

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shared by every caller in the process. GetExecuteStatus reads it only for ORA-12154 and
        ''' ORA-06413; when it is Nothing or has no "(", those codes map to ServerNotFound.
        ''' </summary>
        Public Shared Property ExecutablePath As String

        ''' <summary>
        ''' Drops empty lines and collapses each run of identical consecutive lines into one line
        ''' with a run count. Each emitted line ends with a newline. Example "A\nA\nA\nB": the first
        ''' A is appended with lineRepeat 1, the next two raise it to 3, and B closes the run as "A
        ''' (3)" plus newline. The final flush ends B with a newline. The result is "A (3)",
        ''' newline, "B", newline. Known ODBC driver prefixes are then stripped.
        ''' </summary>
        Private Shared Function ReformatErrorMessage(text As String) As String

            ' A Nothing or empty message comes back unchanged, so nothing below has to guard
            ' against it.
            If String.IsNullOrEmpty(text) Then Return text

            ' Splitting on CR and LF separately turns every CRLF into two pieces with an empty one
            ' between them. Skipping empties at the next check means "A\r\nA" still counts as a
            ' run of two A lines.
            Dim lines() As String = text.Split(New Char() {Chr(10), Chr(13)})
            Dim line As String
            Dim linePrevious As String = Nothing
            ' Length of the current run of equal lines; 0 means nothing has been appended yet, so
            ' the first real line must not be preceded by a newline.
            Dim lineRepeat As Integer = 0
            Dim sbResult As New StringBuilder

            For Each line In lines

                If String.IsNullOrEmpty(line) Then
                    ' blank lines are probably a result of Trim and Split
                    ' ignore them

                ElseIf String.Equals(line, linePrevious, StringComparison.Ordinal) Then
                    ' A repeat is only counted, not appended; its text is already in the builder
                    ' from the first line of the run.
                    lineRepeat += 1

                Else
                    ' Closes the previous run before a new, different line starts: the count
                    ' suffix is added only for runs of two or more, and every run ends with a
                    ' newline.
                    If lineRepeat > 1 Then
                        If Not String.IsNullOrEmpty(linePrevious) Then
                            sbResult.AppendFormat(CultureInfo.InvariantCulture, " ({0})", lineRepeat)
                        End If
                        sbResult.AppendLine()
                    ElseIf lineRepeat <> 0 Then
                        sbResult.AppendLine()
                    End If
                    ' Starts a new run with this line; the comparison is ordinal, so lines
                    ' differing only in case or culture form separate runs.
                    linePrevious = line
                    lineRepeat = 1
                    sbResult.Append(line)
                End If
            Next

            ' Same closing step as inside the loop, for the last run. If every line was empty, the
            ' builder is still empty and "" is returned.
            If lineRepeat > 1 Then
                If Not String.IsNullOrEmpty(linePrevious) Then
                    sbResult.AppendFormat(CultureInfo.InvariantCulture, " ({0})", lineRepeat)
                End If
                sbResult.AppendLine()
            ElseIf lineRepeat <> 0 Then
                sbResult.AppendLine()
            End If

            ' SQL Server ODBC
            If text.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then
                ' Only these exact driver prefixes are removed; messages from other drivers keep
                ' their bracketed prefixes.
                Dim odbcPrefixes() As String = {"[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]",
                    "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]",
                    "[Microsoft][ODBC SQL Server Driver][SQL Server]",
                    "[Microsoft][SQL Server Native Client 11.0][SQL Server]",
                    "[Microsoft][SQL Server Native Client 10.0][SQL Server]"}
                For Each odbcPrefix As String In odbcPrefixes
                    sbResult.Replace(odbcPrefix, "")
                Next
            End If

            Return sbResult.ToString()
        End Function

        ''' <summary>
        ''' Results come back through the ByRef parameters. message starts as the reformatted text
        ''' and status starts as GeneralError; each stays that way unless a branch below changes it.
        ''' GetExecuteStatus receives the raw ex.Message (or an inner error's message), not the
        ''' reformatted one, so its prefix tests see the provider's original text.
        ''' </summary>
        Friend Shared Sub ProcessException(ex As Exception, providerType As DbProviderType, IsConnectionOpening As Boolean, ByRef message As String, ByRef status As DbExecuteStatus)
            message = DbSqlException.ReformatErrorMessage(ex.Message)
            status = DbExecuteStatus.GeneralError

            ' Matching is on the short type name only, so a provider exception class of that name
            ' in any namespace is handled here without a compile-time reference. Types with other
            ' names go to Case Else.
            Select Case ex.GetType().Name
                Case "SqlException"
                    ' Number is read by name at run time. CInt turns the returned object into the
                    ' Integer that the provider mapping expects.
                    Dim errorNumber As Integer = CInt(CallByName(ex, "Number", CallType.Get))
                    Dim errorMsg As String = ex.Message
                    status = DbSqlException.GetExecuteStatus(providerType, errorNumber, errorMsg, IsConnectionOpening)

                Case "OdbcException" ' odbc /.net framework
                    Dim errorNumber As Integer = 0
                    Dim errorMsg As String = Nothing

                    ' Takes NativeError from the first entry of the Errors collection only (Exit
                    ' For). When the collection is missing, empty or reports 0, the exception's
                    ' ErrorCode is used instead.
                    Dim errors As ICollection = CType(CallByName(ex, "Errors", CallType.Get), ICollection)
                    If errors IsNot Nothing Then
                        For Each e In errors
                            errorNumber = CInt(CallByName(e, "NativeError", CallType.Get))
                            Exit For
                        Next
                    End If
                    If errorNumber = 0 Then errorNumber = CInt(CallByName(ex, "ErrorCode", CallType.Get))
                    ' This branch never fills errorMsg from the error entries, so the mapping
                    ' always sees ex.Message here.
                    If String.IsNullOrEmpty(errorMsg) Then errorMsg = ex.Message
                    status = DbSqlException.GetExecuteStatus(providerType, errorNumber, errorMsg, IsConnectionOpening)
                    ' Hints are added only when both the mapped status and a known phrase in the
                    ' cleaned message agree. The phrase must appear after the first character, and
                    ' TrimEnd removes the trailing newline left by ReformatErrorMessage before the
                    ' hint is appended.
                    If status = DbExecuteStatus.NoPermission AndAlso message.IndexOf("Operation must use an updateable query.", StringComparison.Ordinal) > 0 Then
                        message = message.TrimEnd() & " Add ReadOnly=0 to the connection string."
                    ElseIf status = DbExecuteStatus.EncryptionNotSupported AndAlso message.IndexOf("External table is not in the expected format.", StringComparison.Ordinal) > 0 Then
                        message = message.TrimEnd() & " (The workbook is password protected.)"
                    End If

                Case "OleDbException" ' oledb /.net framework
                    Dim errorNumber As Integer = 0
                    Dim errorMsg As String = Nothing
                    ' Same as the ODBC case, except the first error entry's Message is also taken
                    ' and, when not empty, is matched instead of ex.Message.
                    Dim errors As ICollection = CType(CallByName(ex, "Errors", CallType.Get), ICollection)
                    If errors IsNot Nothing Then
                        For Each e In errors
                            errorNumber = CInt(CallByName(e, "NativeError", CallType.Get))
                            errorMsg = CStr(CallByName(e, "Message", CallType.Get))
                            Exit For
                        Next
                    End If
                    If errorNumber = 0 Then errorNumber = CInt(CallByName(ex, "ErrorCode", CallType.Get))
                    If String.IsNullOrEmpty(errorMsg) Then errorMsg = ex.Message
                    status = DbSqlException.GetExecuteStatus(providerType, errorNumber, errorMsg, IsConnectionOpening)

                Case "MySqlException"
                    Dim errorNumber As Integer = CInt(CallByName(ex, "Number", CallType.Get))
                    ' A zero Number on the outer exception is replaced by the inner exception's
                    ' Number, but only one level deep and only when the inner exception has the
                    ' same type name.
                    If errorNumber = 0 AndAlso ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType().Name = "MySqlException" Then
                        errorNumber = CInt(CallByName(ex.InnerException, "Number", CallType.Get))
                    End If
                    Dim errorMsg As String = ex.Message
                    status = DbSqlException.GetExecuteStatus(providerType, errorNumber, errorMsg, IsConnectionOpening)

                Case "NuoDbSqlException" ' NuoDB .Net
                    ' The Code property returns an object whose own Code property holds the
                    ' integer. When it is Nothing, 0 is passed, and for NuoDb provider types the
                    ' mapping then decides from message prefixes.
                    Dim errorNumber As Object = CallByName(ex, "Code", CallType.Get)
                    Dim errorCode As Integer = 0
                    If errorNumber IsNot Nothing Then
                        errorCode = CInt(CallByName(errorNumber, "Code", CallType.Get))
                    End If
                    status = DbSqlException.GetExecuteStatus(providerType, errorCode, ex.Message, IsConnectionOpening)

                Case "DB2Exception" ' DB2
                    ' The cast to DbException gives ErrorCode without late binding. For the
                    ' DB2Net, DB2Odbc and Db2OdbcDataDirect provider types, GetExecuteStatus looks
                    ' only at the message.
                    status = DbSqlException.GetExecuteStatus(providerType, DirectCast(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)

                Case "NpgsqlException" ' PostreSQL .NET
                    Dim errorCode As Object = Nothing
                    ' The GetProperty check avoids a late-bound failure when the exception has no
                    ' Code property. In that case Nothing is passed, which the PostgreSQL mapping
                    ' treats as an unmatched code.
                    If ex.GetType().GetProperty("Code") IsNot Nothing Then
                        errorCode = CallByName(ex, "Code", CallType.Get)
                    End If
                    status = DbSqlException.GetExecuteStatus(providerType, errorCode, ex.Message, IsConnectionOpening)

                Case "PostgresException" ' PostreSQL ODBC
                    Dim errorCode As Object = Nothing
                    ' SqlState is read through reflection. A missing property leaves the code
                    ' Nothing, so only the message prefix test in GetExecuteStatus can still
                    ' match.
                    Dim propInfo As Reflection.PropertyInfo = ex.GetType().GetProperty("SqlState")
                    If propInfo IsNot Nothing Then
                        errorCode = propInfo.GetValue(ex, Nothing)
                    End If
                    status = DbSqlException.GetExecuteStatus(providerType, errorCode, ex.Message, IsConnectionOpening)

                Case "SQLiteException"
                    status = DbSqlException.GetExecuteStatus(providerType, DirectCast(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)
                    If status = DbExecuteStatus.EncryptionNotSupported Then
                        ' The reformatted provider text is discarded entirely here and replaced
                        ' with a fixed two-part message.
                        message = "Encryption is not supported." & Microsoft.VisualBasic.vbCrLf & Microsoft.VisualBasic.vbCrLf & "Remove the password."
                    End If

                Case "SnowflakeDbException"
                    status = DbSqlException.GetExecuteStatus(providerType, DirectCast(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)

                Case "SqlCeException"
                    ' For this type the mapping uses NativeError rather than Number.
                    Dim errorNumber As Integer = CInt(CallByName(ex, "NativeError", CallType.Get))
                    Dim errorMsg As String = ex.Message
                    status = DbSqlException.GetExecuteStatus(providerType, errorNumber, errorMsg, IsConnectionOpening)

                Case Else
                    ' The order of tests matters. Any DbException not named above is still mapped
                    ' through its ErrorCode. Because SystemException is in the ignore list, only
                    ' exceptions outside it and outside the earlier types reach the PostgreSqlNet
                    ' check and the UnhandledException fallback.
                    If TypeOf ex Is System.Data.Common.DbException Then
                        status = DbSqlException.GetExecuteStatus(providerType, DirectCast(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)
                    ElseIf TypeOf ex Is System.Net.Sockets.SocketException Then
                        status = DbExecuteStatus.ServerNotFound
                    ElseIf TypeOf ex Is System.ArgumentException Then
                        ' An ArgumentException counts as a bad connection string only while
                        ' opening; at other times the status stays GeneralError.
                        If IsConnectionOpening Then
                            status = DbExecuteStatus.BadConnectionString
                        End If
                    ElseIf TypeOf ex Is System.Runtime.InteropServices.ExternalException Then
                        If ex.Message.StartsWith("Failed", StringComparison.OrdinalIgnoreCase) Then
                        End If
                    ElseIf TypeOf ex Is System.InvalidCastException OrElse TypeOf ex Is System.InvalidOperationException _
                        OrElse TypeOf ex Is System.NotImplementedException OrElse TypeOf ex Is System.SystemException _
                        OrElse TypeOf ex Is System.AccessViolationException OrElse TypeOf ex Is System.IO.FileNotFoundException Then
                        ' ignore
                    ElseIf providerType = DbProviderType.PostgreSqlNet Then
                        ' The hint is added only when "System.Exception" appears after the start
                        ' of the reformatted text. The status becomes BadConnectionString either
                        ' way.
                        If ex.Message.IndexOf("System.Exception", StringComparison.Ordinal) > 0 Then
                            message &= Environment.NewLine & "Possible reason:" & Environment.NewLine & "SSPI authentication configured and required for all users"
                        End If
                        status = DbExecuteStatus.BadConnectionString
                    Else
                        ' Reached only for exceptions of none of the types tested above, while the
                        ' provider type is anything except PostgreSqlNet.
                        status = DbExecuteStatus.UnhandledException
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Maps a provider error to a status. Depending on the provider group, errorCode is read as
        ''' an Integer (CInt), as a string (CStr), or ignored in favour of the message. Codes a
        ''' group does not list fall out of the Select to the final fallback, except in groups that
        ''' return on every path. An unlisted provider type throws NotImplementedException.
        ''' </summary>
        Private Shared Function GetExecuteStatus(providerType As DbProviderType, errorCode As Object, message As String, IsConnectionOpening As Boolean) As DbExecuteStatus
            Select Case providerType

                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore, DbProviderType.SqlServerMsOleDbSql,
                         DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11,
                         DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13, DbProviderType.SqlServerOdbcDataDirect
                    ' Example: SqlServerNet with 4060 returns DatabaseNotFound. An unlisted number
                    ' such as 50000 matches nothing here and ends at the fallback, giving
                    ' BadConnectionString while opening and SqlError otherwise.
                    Select Case CInt(errorCode)
                        Case 2, 17, 53 ' Server Not Found
                            Return DbExecuteStatus.ServerNotFound
                        Case 4060 ' cannot connect to db
                            Return DbExecuteStatus.DatabaseNotFound
                        Case 18456, 184569 ' Login failed - OLEDB
                            Return DbExecuteStatus.LoginNotFound
                        Case 18487, 18488
                            Return DbExecuteStatus.PasswordExpired
                        Case 229 'SELECT permission denied
                            Return DbExecuteStatus.NoPermission
                        Case 2627
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case -2146232009 'Login failed - ADO
                            Return DbExecuteStatus.LoginNotFound
                        Case -2146893019 'Encryption type not supported by the server.
                            Return DbExecuteStatus.EncryptionNotSupported
                            ' Encryption type not supported by the server.
                            ' Caused by SQLNCLI(64).DLL: SQL Server Native Client 11.0
                        Case -2146762481 'A certificate chain processed, but was terminated in a root certificate which is not trusted by the trust provider.
                            Return DbExecuteStatus.CertificateNotTrusted
                    End Select

                Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                    Select Case CInt(errorCode)
                        Case 25016
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case -2147217843, 25028 ' invalid userid
                            Return DbExecuteStatus.LoginNotFound
                        Case 28609 'The target principal name is incorrect.
                            Return DbExecuteStatus.BadConnectionString
                        Case 25046 'Login Failed
                            Return DbExecuteStatus.LoginNotFound
                        Case -2147467259 'Database "xxxxxxxx" could not be opened. The database either does not exist or you do not have permissions to access it.
                            Return DbExecuteStatus.DatabaseNotFound
                    End Select

                Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS,
                         DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS, DbProviderType.OracleOdbcDataDirect
                    ' Messages shorter than ten characters return SqlError at once, so in this
                    ' case the IsConnectionOpening fallback is never applied.
                    If message.Length < 10 Then
                        Return DbExecuteStatus.SqlError
                    End If

                    Dim oraError As String = String.Empty
                    If message.IndexOf("ORA-", StringComparison.Ordinal) >= 0 Then
                        ' Takes the nine characters starting at the first "ORA-", so "ORA-12154:
                        ' ..." yields "ORA-12154". A message with no "ORA-" leaves the key empty
                        ' and goes to the fallback.
                        oraError = message.Substring(message.IndexOf("ORA-", StringComparison.Ordinal), 9)
                    End If
                    Select Case oraError
                        Case "ORA-12154" 'ORA-12154 cannot open database
                            ' BracketsNotSupported is returned only for the one provider type
                            ' named in each of these two cases, and only when ExecutablePath
                            ' contains "(". Every other case reports ServerNotFound.
                            If providerType = DbProviderType.OracleOleDb AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.IndexOf("("c) >= 0 Then
                                Return DbExecuteStatus.BracketsNotSupported
                            Else
                                Return DbExecuteStatus.ServerNotFound
                            End If
                        Case "ORA-06413"
                            If providerType = DbProviderType.OracleOleDbMS AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.IndexOf("("c) >= 0 Then
                                Return DbExecuteStatus.BracketsNotSupported
                            Else
                                Return DbExecuteStatus.ServerNotFound
                            End If
                        Case "ORA-12504", "ORA-12514"
                            Return DbExecuteStatus.DatabaseNotFound
                        Case "ORA-01017"
                            Return DbExecuteStatus.LoginNotFound
                        Case "ORA-01005"
                            Return DbExecuteStatus.LoginNotFound
                        Case "ORA-28009"
                            Return DbExecuteStatus.SysNotSupported
                        Case "ORA-00001" 'unique index violated
                            Return DbExecuteStatus.PrimaryKeyViolation
                    End Select

                Case DbProviderType.DB2OleDb
                    ' DB2OleDb is matched on the integer code, whereas the managed and ODBC DB2
                    ' types below are matched on message text.
                    Select Case CInt(errorCode)
                        Case -1336 'db2 does not existent
                            Return DbExecuteStatus.ServerNotFound
                        Case -30061 'db2 does not existent
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -30082 'Database Login failed.
                            Return DbExecuteStatus.LoginNotFound
                        Case -119
                            Return DbExecuteStatus.SqlError
                    End Select

                Case DbProviderType.DB2Net, DbProviderType.DB2Odbc, DbProviderType.Db2OdbcDataDirect
                    ' Matching is by substring, and the first hit in this order wins. A message
                    ' carrying none of these tokens goes to the fallback.
                    If message.Contains("SQL1336N") Then
                        ' Database name could not be found in the directory services.
                        Return DbExecuteStatus.ServerNotFound
                    ElseIf message.Contains("SQL30061N") Then
                        Return DbExecuteStatus.DatabaseNotFound
                    ElseIf message.Contains("SQL30082N") Then
                        Return DbExecuteStatus.LoginNotFound
                    ElseIf message.Contains("SQL0119N") Then
                        ' SQL0119N: An expression starting with "xxx" specified in a HAVING clause is not valid. 
                        Return DbExecuteStatus.SqlError
                    ElseIf message.Contains("SQL0803N") Then
                        Return DbExecuteStatus.PrimaryKeyViolation
                        ' [IBM][CLI Driver] SQL0803N  One or more values in the INSERT statement, UPDATE statement, or foreign key update caused by a DELETE statement are not valid because the primary key, unique constraint or unique index identified by "1" constrains table "XXX" from having duplicate values for the index key.  SQLSTATE=23505
                    End If

                Case DbProviderType.DB2OleDbMS
                    ' Same target statuses as the other DB2 groups, but with this provider's own
                    ' integer codes.
                    Select Case CInt(errorCode)
                        Case 10057
                            Return DbExecuteStatus.ServerNotFound
                        Case -360 'db2 does not existent
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -1000 'Database Login failed.
                            Return DbExecuteStatus.LoginNotFound
                    End Select

                Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc, DbProviderType.MySqlOdbcDataDirect
                    ' MySQL error numbers, taken from Number or from the inner exception when
                    ' Number was 0.
                    Select Case CInt(errorCode)
                        Case 1042 'This Connector/Net version only supports version 4.1 and newer database servers.
                            Return DbExecuteStatus.ServerNotFound
                        Case 1044, 1049
                            Return DbExecuteStatus.DatabaseNotFound
                        Case 1045
                            Return DbExecuteStatus.LoginNotFound
                        Case 1062
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case 2005, 2017 'already thrown in tcp portion
                            Return DbExecuteStatus.ServerNotFound
                    End Select

                Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                    Select Case CInt(errorCode)
                        Case -50, -49, -4
                            Return DbExecuteStatus.SqlError
                        Case -1 ' database not found
                            Return DbExecuteStatus.SqlError
                        Case -27 ' 23505 The operation failed because the primary key, unique constraint or unique index identified by 'tm_token_type_pkey' constrains table 'tm_token_type' from having duplicate values for the index key
                            Return DbExecuteStatus.PrimaryKeyViolation
                        ' Code 0 is also what ProcessException passes when the exception had no
                        ' Code object. The status then depends on the message prefix, and anything
                        ' else goes to the fallback.
                        Case 0
                            If message.StartsWith("Authentication failed for database", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.LoginNotFound
                            ElseIf message.StartsWith("No such database:", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.DatabaseNotFound
                            End If
                        Case -41, -2
                            Return DbExecuteStatus.SqlError ' connection.open: Invalid DBname in Options string
                        Case -13
                            ' NoPermission requires the message both to start and to end with the
                            ' given phrases; any other -13 is treated as a login failure.
                            If message.StartsWith("requested access to", StringComparison.Ordinal) AndAlso message.EndsWith("is denied", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.NoPermission
                            Else
                                Return DbExecuteStatus.LoginNotFound
                            End If
                    End Select

                Case DbProviderType.PostgreSqlNet, DbProviderType.PostgreSqlOdbc, DbProviderType.PostgreSqlOdbcDataDirect
                    ' PostgreSQL codes are SQLSTATE strings, so they are compared as text; for
                    ' example "23505" maps to PrimaryKeyViolation.
                    Select Case CStr(errorCode)
                        Case "01007"
                            Return DbExecuteStatus.NoPermission
                        Case "42P13", "42601"
                            Return DbExecuteStatus.SqlError
                        Case "28P01" 'password authentication failed
                            Return DbExecuteStatus.LoginNotFound
                        Case "3D000" 'database does not exist
                            Return DbExecuteStatus.DatabaseNotFound
                        Case "23505" 'duplicate key value violates unique constraint ***
                            Return DbExecuteStatus.PrimaryKeyViolation

                        Case Else
                            ' Any other or missing SQLSTATE is recognised only by this message
                            ' prefix; otherwise it goes to the fallback.
                            If message.StartsWith("Failed to establish a connection to", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.ServerNotFound
                            End If
                    End Select

                Case DbProviderType.SQLiteNet, DbProviderType.SQLiteOleDb, DbProviderType.SQLiteOdbc
                    ' The integer ErrorCode is compared as its string form, so 26 becomes "26".
                    ' That value gives EncryptionNotSupported, which makes ProcessException
                    ' replace the whole message for SQLite exceptions.
                    Select Case CStr(errorCode)
                        Case "1"
                            Return DbExecuteStatus.SqlError
                        Case "26" ' file is not a database
                            Return DbExecuteStatus.EncryptionNotSupported
                        Case "14", "3D000" ' unable to open database file
                            Return DbExecuteStatus.DatabaseNotFound
                        Case "19"
                            Return DbExecuteStatus.PrimaryKeyViolation

                        Case Else
                            If message.StartsWith("Failed to establish a connection to", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.ServerNotFound
                            End If
                    End Select

                Case DbProviderType.SnowflakeNet, DbProviderType.SnowflakeOdbc
                    ' Message prefixes are checked before the numeric code, so a message with a
                    ' known prefix decides the status even when the code would map differently.
                    If message.StartsWith("ERROR [HY000]", StringComparison.Ordinal) Then
                        'Request failed with status code: Forbidden
                        Return DbExecuteStatus.ServerNotFound
                    ElseIf message.StartsWith("ERROR [28000]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.LoginNotFound
                    ElseIf message.StartsWith("ERROR [22000]", StringComparison.Ordinal) Then
                        'Numeric value '30a' is not recognized
                        Return DbExecuteStatus.SqlError
                    ElseIf CInt(errorCode) = 3 Then
                        Return DbExecuteStatus.ServerNotFound
                    ElseIf CInt(errorCode) = 31 OrElse CInt(errorCode) = 32 Then
                        Return DbExecuteStatus.LoginNotFound
                    End If

                Case DbProviderType.VfpOleDb, DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                    ' This group returns on every path, so IsConnectionOpening never affects it;
                    ' everything except the two driver-manager prefixes becomes SqlError.
                    If message.StartsWith("ERROR [IM002]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.ProviderNotInstalled
                    ElseIf message.StartsWith("ERROR [IM014]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.ProviderNotInstalled
                        ' ERROR [IM014] [Microsoft][ODBC Driver Manager] The specified DSN contains an architecture mismatch between the Driver and Application
                    Else
                        Return DbExecuteStatus.SqlError
                    End If

                Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
                    ' The Case Else means this group never reaches the fallback. Code 63 gives
                    ' EncryptionNotSupported, which ProcessException's ODBC branch combines with
                    ' the "External table" phrase to add the workbook hint.
                    Select Case CInt(errorCode)
                        Case -65668075
                            Return DbExecuteStatus.EmptyConnectionString
                        Case -1023, -1305
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -3035 'locked for exclusive use
                            Return DbExecuteStatus.NoPermission
                        Case 63 ' ADODB	The Microsoft Office Access database engine cannot find the input table or query     AND ERROR [IM002] [Microsoft][ODBC Excel Driver]Data source name not found and no default driver specified
                            Return DbExecuteStatus.EncryptionNotSupported
                        Case Else
                            Return DbExecuteStatus.SqlError
                    End Select

                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                    ' Unlisted codes are also decided here rather than by the fallback: an
                    ' "[IM002]" anywhere in the message gives BadConnectionString, and anything
                    ' else gives SqlError.
                    Select Case CInt(errorCode)
                        Case -65668075
                            Return DbExecuteStatus.EmptyConnectionString
                        Case -2147217904, -3010 'ADODB  Too few parameters. Expected 1.
                            Return DbExecuteStatus.SqlError
                        Case -1023, -1305
                            Return DbExecuteStatus.DatabaseNotFound
                        Case Else
                            If message.IndexOf("[IM002]") >= 0 Then
                                ' ODBC ERROR [IM002] [Microsoft][ODBC Driver Manager] Data source name not found and no default driver specified
                                Return DbExecuteStatus.BadConnectionString
                            Else
                                Return DbExecuteStatus.SqlError
                            End If
                    End Select

                Case Else
                    ' Every provider type must appear in one of the cases above; a new enum member
                    ' reaching this method throws instead of silently getting a status.
                    Throw New NotImplementedException(String.Format(CultureInfo.InvariantCulture, "GetExecuteStatus: unknown provider type '{0}'", providerType.ToString()))
            End Select

            ' Shared fallback for codes a group does not list. The same unknown error reads as a
            ' connection-string problem while opening and as a statement error afterwards.
            If IsConnectionOpening Then
                Return DbExecuteStatus.BadConnectionString
            Else
                Return DbExecuteStatus.SqlError
            End If
        End Function

        ''' <summary>
        ''' Answers only for the server types listed below, by one code or message token per server.
        ''' Any other server type returns False. Overflow, format and cast exceptions return False
        ''' before any late-bound property read is tried.
        ''' </summary>
        Friend Shared Function IsPrimaryKeyViolation(ex As Exception, serverType As DbServerType) As Boolean
            If TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException Then Return False

            Dim exName As String = ex.GetType().Name
            Select Case serverType
                Case DbServerType.SqlServer
                    Dim errorNumber As Integer
                    Try
                        ' For ODBC on SQL Server the number is looked for as text in the message,
                        ' and it must appear after the first character; the null-conditional call
                        ' makes a Nothing message compare as not greater than 0.
                        If exName = "OdbcException" Then
                            If ex.Message?.IndexOf("2627") > 0 Then
                                Return True
                            Else
                                Return False
                            End If
                        ElseIf exName = "SqlTypeException" Then
                            Return False
                            'Brazil has cnpj to Integer 14195944000182
                        Else
                            ' Reading Number late-bound may fail for exception types without it.
                            ' ArgumentException and MissingMemberException from that read are
                            ' turned into False by the filter below.
                            errorNumber = CInt(CallByName(ex, "Number", CallType.Get))
                        End If
                    Catch e As Exception When TypeOf e Is ArgumentException OrElse TypeOf e Is MissingMemberException
                        Return False
                    End Try
                    If errorNumber = 2627 Then
                        Return True
                    End If
                Case DbServerType.SqlServerCE
                    Dim errorNumber As Integer
                    Try
                        ' Only ArgumentException is caught here, so other failures of the
                        ' NativeError read reach the caller.
                        errorNumber = CInt(CallByName(ex, "NativeError", CallType.Get))
                    Catch e As ArgumentException
                        Return False
                    End Try
                    If errorNumber = 25016 Then
                        Return True
                    End If
                Case DbServerType.Oracle
                    ' The search includes the colon and ignores case, so "ORA-00001:" anywhere in
                    ' the message counts.
                    If ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If
                Case DbServerType.DB2
                    ' The token must have a space on each side, so it is not matched at the very
                    ' start or end of the message.
                    If ex.Message IsNot Nothing AndAlso ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If
                Case DbServerType.MySQL
                    Dim errorNumber As Integer
                    Try
                        errorNumber = CInt(CallByName(ex, "Number", CallType.Get))
                    Catch e As Exception When TypeOf e Is ArgumentException OrElse TypeOf e Is MissingMemberException
                        Return False
                    End Try
                    If errorNumber = 1062 Then
                        Return True
                    End If
                Case DbServerType.NuoDB
                    ' Either the nested code -27 or the message phrase is enough. The phrase test
                    ' also runs for exception types with other names.
                    If exName = "NuoDbSqlException" Then
                        Dim code As Object = CallByName(ex, "Code", CallType.Get)
                        Dim errorCode As Integer = 0
                        If code IsNot Nothing Then
                            errorCode = CInt(CallByName(code, "Code", CallType.Get))
                        End If
                        If errorCode = -27 Then
                            Return True
                        End If
                    End If

                    If ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("duplicate value in unique index ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If
                Case DbServerType.PostgreSQL
                    If exName = "NpgsqlException" Then
                        ' The Code property is read only if it exists, and it is compared as a
                        ' string with the SQLSTATE "23505".
                        Dim sqlstate As String = If(ex.GetType().GetProperty("Code") IsNot Nothing, CType(CallByName(ex, "Code", CallType.Get), String), Nothing)
                        If sqlstate = "23505" Then ' postgres
                            Return True
                        End If
                    ElseIf exName = "PostgresException" Then
                        Dim sqlstate As Object = Nothing
                        ' Same SQLSTATE test, but through the SqlState property read by
                        ' reflection. A missing property or Nothing value gives False.
                        Dim propInfo As Reflection.PropertyInfo = ex.GetType().GetProperty("SqlState")
                        If propInfo IsNot Nothing Then
                            sqlstate = propInfo.GetValue(ex, Nothing)
                        End If
                        If sqlstate IsNot Nothing Then
                            Dim errorCode As String = CStr(sqlstate)
                            If errorCode = "23505" Then ' postgres
                                Return True
                            End If
                        End If
                    End If
            End Select

            ' Reached when no server-specific test above returned True, including for server types
            ' with no case.
            Return False
        End Function
    End Class
End Namespace
