' Looks up ODBC data source settings, trying the Windows registry first (current user, then local
' machine) and then the db2cli.ini file in the user profile. DsnProperty is the common path: it
' strips a leading DSN=, asks DsnRegistryProperty for each candidate name, and reads the same
' names from the INI file only after every name misses there. It reads the INI file through the
' native GetPrivateProfileString wrapper. The Dsn* helpers supply the alternative key names that
' different drivers use. DsnDriver maps a data source to its driver name, and OdbcDriverFile maps
' that name to the driver's file.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports Microsoft.Win32

#End Region ' Imports

Namespace DbCore

    Friend NotInheritable Class OdbcTools
        Private Sub New()
        End Sub

#Region "Const"

        ''' <summary>
        ''' Buffer size in characters handed to GetPrivateProfileString; longer INI values come back
        ''' cut short.
        ''' </summary>
        Private Const MAX_ENTRY As Integer = 32768

#End Region ' Const

#Region "Public Methods"

        Friend Shared Function DsnServer(dsnName As String) As String
            ' Candidate names are tried in this order, and any non-empty registry value wins over
            ' all INI values.
            Dim val As String = DsnProperty(dsnName, New String() {"Server", "DBAlias", "DBQ", "ServerName", "Hostname"})
            If Not String.IsNullOrEmpty(val) Then Return val

            ' Check Informix alias syntax
            val = DsnProperty(dsnName, New String() {"Dbname"})
            ' A Dbname such as sales@ifx01 yields ifx01 here. The @ must come after at least one
            ' character, so @ifx01 gives Nothing.
            If val IsNot Nothing AndAlso val.IndexOf("@"c) > 0 Then Return val.Substring(val.IndexOf("@"c) + 1)

            Return Nothing
        End Function

        Friend Shared Function DsnDatabase(dsnName As String) As String
            Dim val As String = DsnProperty(dsnName, New String() {"Database", "DBAlias", "Initial Catalog"})
            If Not String.IsNullOrEmpty(val) Then Return val

            ' Check Informix alias syntax
            val = DsnProperty(dsnName, New String() {"Dbname"})
            ' For sales@ifx01 this returns sales. A Dbname without a usable @ is returned whole,
            ' and Nothing comes back when it is absent.
            If val IsNot Nothing AndAlso val.IndexOf("@"c) > 0 Then Return val.Substring(0, val.IndexOf("@"c))

            Return val
        End Function

        Friend Shared Function DsnIntegratedSecurity(dsnName As String) As Boolean

            ' Get Entry From Registry
            For Each entry As String In New String() {"Trusted_Connection", "Integrated Security"}
                ' Only the registry is read here. The first entry with a value decides, so
                ' Trusted_Connection=No returns False without checking Integrated Security.
                Dim val As String = DsnRegistryProperty(dsnName, entry)
                If Not String.IsNullOrEmpty(val) Then
                    ' Yes, True and T in any case count as enabled; any other text is False.
                    Return String.Equals(val, "YES", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(val, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(val, "T", StringComparison.OrdinalIgnoreCase)
                End If
            Next

            Return False
        End Function

        Friend Shared Function DsnAuthentication(dsnName As String) As String
            Return DsnProperty(dsnName, New String() {"Authentication"})
        End Function

        Friend Shared Function DsnUserName(dsnName As String) As String
            Return DsnProperty(dsnName, New String() {"UID", "User ID", "UserID", "UserName", "LastUser", "User"})
        End Function

        Friend Shared Function DsnPassword(dsnName As String) As String

            ' Check Password
            For Each entry As String In New String() {"PWD", "Password"}
                Dim val As String = DsnRegistryProperty(dsnName, entry)
                If Not String.IsNullOrEmpty(val) Then Return val
            Next

            ' The INI fallback uses only the PWD key, while the registry pass also tries Password.
            Return DsnDB2Property(dsnName, "PWD")
        End Function

        Friend Shared Function DsnProperty(dsnName As String, propertyNames() As String) As String

            ' Get Value From DSN
            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring("DSN=".Length)

            ' Get Entry From Registry
            Dim ret As String

            For Each propertyName As String In propertyNames
                Dim val As String = DsnRegistryProperty(dsnName, propertyName)
                If Not String.IsNullOrEmpty(val) Then Return val
            Next

            ' Without a db2cli.ini the lookup ends after the registry pass.
            Dim fileName As String = DB2IniFile()
            If String.IsNullOrEmpty(fileName) Then
                Return Nothing
            End If

            For Each propertyName As String In propertyNames
                ret = IniReadString(fileName, dsnName, propertyName, Nothing)
                If Not String.IsNullOrEmpty(ret) Then
                    Return ret
                End If
            Next

            Return Nothing
        End Function

        Friend Shared Function DsnRegistryProperty(dsnName As String, propertyName As String) As String

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring("DSN=".Length)

            ' Get Entry From Registry
            Dim ret As String = Nothing

            ' On other platforms the registry is not read, so the result is Nothing and
            ' DsnProperty falls through to the INI file.
            If OperatingSystem.IsWindows Then
                ' HKEY_CURRENT_USER is not present in services
                ret = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
                If String.IsNullOrEmpty(ret) Then
                    ' A user-level DSN takes precedence over a machine-level DSN of the same name.
                    ret = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
                End If
            End If

            Return ret
        End Function

        Friend Shared Function DsnDB2Property(dsnName As String, propertyName As String) As String
            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring("DSN=".Length)

            Dim fileName As String = DB2IniFile()
            If String.IsNullOrEmpty(fileName) Then
                Return Nothing
            End If

            Return IniReadString(fileName, dsnName, propertyName, Nothing)
        End Function

        Friend Shared Function DB2IniFile() As String
            ' The path is built with a backslash separator, matching the kernel32 INI reader
            ' below.
            Dim fileName As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\db2cli.ini"
            If File.Exists(fileName) Then
                Return fileName
            End If

            Return Nothing
        End Function

        Friend Shared Function DsnDriver(dsnName As String) As String

            ' Get Entry From Registry
            If String.IsNullOrEmpty(dsnName) Then
                Return Nothing
            Else
                If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring("DSN=".Length)

                Dim val As String = Nothing

                If OperatingSystem.IsWindows Then
                    ' The ODBC Data Sources key lists each DSN as a value name whose data is the
                    ' driver's name.
                    val = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
                    If String.IsNullOrEmpty(val) Then
                        val = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
                    End If
                End If

                Return val
            End If
        End Function

        Friend Shared Function OdbcDriverFile(dsnName As String) As String
            ' The argument is used as a key under ODBCINST.INI, which is keyed by driver name, so
            ' a name from DsnDriver fits here; its Driver value is the driver's file path.
            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring("DSN=".Length)

            ' Get Entry From Registry
            Dim ret As String = Nothing
            If OperatingSystem.IsWindows Then
                ret = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
                If String.IsNullOrEmpty(ret) Then
                    ' Wow6432Node holds registrations made for 32-bit drivers on a 64-bit system.
                    ret = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
                End If
            End If
            Return ret
        End Function

#End Region ' Public Methods

#Region "Inner Classes"

        Private NotInheritable Class NativeMethods
            Private Sub New()
            End Sub

            ''' <summary>
            ''' CharSet Unicode binds to the wide-character entry point, so the StringBuilder
            ''' receives UTF-16 text.
            ''' </summary>
            <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
            Friend Shared Function GetPrivateProfileString(
                                                          lpApplicationName As String,
                                                          lpKeyName As String,
                                                          lpDefault As String,
                                                          lpReturnedString As StringBuilder,
                                                          nSize As Integer,
                                                          lpFileName As String) As Integer
            End Function

        End Class

#End Region ' Inner Classes

#Region "Private Methods"

        Private Shared Function IniReadString(fileName As String, section As String, key As String, defVal As String) As String
            Dim sb As New StringBuilder(MAX_ENTRY)
            ' The API returns the count of characters copied. Zero covers both a missing key and
            ' an empty value, and both map to String.Empty, which callers treat as a miss.
            If NativeMethods.GetPrivateProfileString(section, key, defVal, sb, MAX_ENTRY, fileName) = 0 Then
                Return String.Empty
            Else
                Return sb.ToString()
            End If
        End Function

#End Region ' Private Methods

    End Class

End Namespace
