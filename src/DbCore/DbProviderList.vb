' Builds the list of data sources a user can pick from, as pairs of a connection-string fragment
' (or a provider invariant name) and a display name. GetProviders gathers, in order, the
' registered .NET provider factories, OLE DB providers from the OLE DB root enumerator, ODBC
' drivers, system DSNs and user DSNs. OLE DB and ODBC entries are added only when
' DynamicAssemblyLoader returns a factory for them. The OLE DB enumerator is called by reflection
' on that factory's assembly, and ODBC names are registry value names, read only on Windows.
Imports System.Data.Common
Imports System.Reflection

Namespace DbCore

    Friend NotInheritable Class DbProviderList

        Private Sub New()
        End Sub

        ''' <summary>
        ''' configureDBF and configureExcel choose which variants the Jet and ACE providers expand
        ''' into. With both False, those providers are left out entirely.
        ''' </summary>
        Friend Shared Function GetProviders(configureDBF As Boolean, configureExcel As Boolean) As IList(Of KeyValuePair(Of String, String))

            Dim stringList As New List(Of KeyValuePair(Of String, String))
            Dim netProviderList As IDictionary(Of String, String) = NetProviderFactoryClasses()
            For Each item As KeyValuePair(Of String, String) In netProviderList
                stringList.Add(New KeyValuePair(Of String, String)(item.Key, item.Value))
            Next
            Dim olepList = OleDbProviderDictionary()
            For Each item As KeyValuePair(Of String, String) In olepList
                ' With both flags set, an ACE provider yields three entries: dBASE IV, Excel 12.0,
                ' and delimited text with a header row. Jet gets the same set but with Excel 8.0.
                If String.Equals(item.Key, "Microsoft.Jet.OLEDB.4.0", StringComparison.OrdinalIgnoreCase) OrElse
                        item.Key.StartsWith("Microsoft.ACE.OLEDB.", StringComparison.OrdinalIgnoreCase) Then
                    If configureDBF Then
                        stringList.Add(New KeyValuePair(Of String, String)("Provider=" & item.Key & ";Extended Properties=dBASE IV", item.Value))
                    End If
                    If configureExcel Then
                        stringList.Add(New KeyValuePair(Of String, String)("Provider=" & item.Key & ";Extended Properties=" & If(item.Key.StartsWith("Microsoft.ACE.OLEDB.", StringComparison.OrdinalIgnoreCase), "Excel 12.0", "Excel 8.0"), item.Value))
                        stringList.Add(New KeyValuePair(Of String, String)("Provider=" & item.Key & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""", item.Value))
                    End If
                    ' Skips the plain Provider= entry, so Jet and ACE appear only in their
                    ' file-type variants.
                    Continue For
                End If
                stringList.Add(New KeyValuePair(Of String, String)("Provider=" & item.Key, item.Value))
            Next
            ' Now Odbc
            If Not OdbcAvailable() Then
                Return stringList
            End If
            Dim odbcList As IList(Of String) = OdbcDriverList()
            For Each item As String In odbcList
                ' A driver name containing a semicolon is wrapped in braces so that the semicolon
                ' is not read as a connection-string separator.
                If item.IndexOf(";"c) > 0 Then
                    stringList.Add(New KeyValuePair(Of String, String)("Driver={" & item & "}", item))
                Else
                    stringList.Add(New KeyValuePair(Of String, String)("Driver=" & item, item))
                End If
            Next
            ' System DSNs.
            For Each item As String In OdbcSystemDsnList()
                ' System and user DSNs both become DSN= entries, so a name found in both lists
                ' appears twice.
                stringList.Add(New KeyValuePair(Of String, String)("DSN=" & item, item))
            Next
            ' Now the user DSNs.
            For Each item As String In OdbcUserDsnList()
                stringList.Add(New KeyValuePair(Of String, String)("DSN=" & item, item))
            Next

            Return stringList
        End Function

        Private Shared Function NetProviderFactoryClasses() As IDictionary(Of String, String)

            Dim netProviderDictionary As New Dictionary(Of String, String)
            Try
                ' Any exception, such as a duplicate invariant name rejected by Dictionary.Add,
                ' stops the loop. It is traced, and the entries added so far are returned.
                Dim factoryTable As DataTable = DbProviderFactories.GetFactoryClasses()
                For Each row As DataRow In factoryTable.Rows
                    Dim invariantName As String = CStr(row("InvariantName"))
                    Dim friendlyName As String = CStr(row("Name"))
                    ' An empty registered name is replaced from GetProviderName, which returns
                    ' Nothing for invariant names it does not know.
                    If String.IsNullOrEmpty(friendlyName) Then
                        friendlyName = GetProviderName(invariantName)
                    End If
                    netProviderDictionary.Add(invariantName, friendlyName)
                Next
            Catch ex As Exception
                Trace.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
            End Try
            Return netProviderDictionary

        End Function

        Private Shared Function GetProviderName(invariantName As String) As String
            Select Case invariantName
                Case "System.Data.SqlClient"
                    Return "SqlClient Data Provider"
                Case "Microsoft.Data.SqlClient"
                    Return "Microsoft SqlClient Data Provider"
                Case "System.Data.SQLite"
                    Return "SQLite Data Provider"
                Case "Npgsql"
                    Return "Npgsql Data Provider"
                Case "MySqlConnector"
                    Return "MySqlConnector"
                Case "MySql.Data", "MySql.Data.MySqlClient"
                    Return "MySQL Data Provider"
                Case "Oracle.ManagedDataAccess", "Oracle.ManagedDataAccess.Client"
                    Return "ODP.NET, Managed Driver"
                Case "Oracle.DataAccess", "Oracle.DataAccess.Client"
                    Return "Oracle Data Provider for .NET"
                Case "IBM.Data.DB2.Core"
                    Return "IBM.Data.DB2.Core.DB2Factory"
                Case "IBM.Data.DB2"
                    Return "IBM.Data.DB2.DB2Factory"
                Case "NuoDb.Data.Client", "NuoDb.Data.ClientCore"
                    Return "NuoDB Data Provider"
                Case "Snowflake.Data", "Snowflake.Data.Client"
                    Return "Snowflake Connector for .NET"
                Case "System.Data.SqlServerCe", "System.Data.SqlServerCe.4.0"
                    Return "Microsoft SQL Server Compact Data Provider 4.0"
            End Select
            Return Nothing
        End Function

        Friend Shared Function OleDbProviderDictionary() As IDictionary(Of String, String)

            Dim oleDbDictionary As New Dictionary(Of String, String)
            Dim factoryAssemblyPath As String = Nothing
            Dim factory As DbProviderFactory = DynamicAssemblyLoader.GetFactory("System.Data.OleDb", factoryAssemblyPath)
            ' Without an OleDb factory there is nothing to enumerate, so an empty dictionary is
            ' returned.
            If factory Is Nothing Then
                Return oleDbDictionary
            End If

            ' OleDbEnumerator is looked up in the factory's own assembly, so no compile-time
            ' reference to System.Data.OleDb is needed. The null-conditional call leaves
            ' getRootEnumerator as Nothing when the type is absent.
            Dim providerType As Type = factory.GetType().Assembly.GetType("System.Data.OleDb.OleDbEnumerator")
            Dim getRootEnumerator As MethodInfo = providerType?.GetMethod("GetRootEnumerator")
            If getRootEnumerator Is Nothing Then
                Return oleDbDictionary
            End If

            Using providers As IDataReader = TryCast(getRootEnumerator.Invoke(Nothing, Nothing), IDataReader)
            While providers.Read
                ' Only rows whose SOURCES_TYPE is 1 are kept. The indexer overwrites, so a
                ' repeated SOURCES_NAME keeps its last description.
                If CInt(providers("SOURCES_TYPE")) = 1 Then
                    oleDbDictionary(CStr(providers("SOURCES_NAME"))) = CStr(providers("SOURCES_DESCRIPTION"))
                End If
            End While
            End Using
            Return oleDbDictionary
        End Function

        ''' <summary>
        ''' True when DynamicAssemblyLoader provides a factory for System.Data.Odbc; otherwise
        ''' GetProviders skips all driver and DSN entries.
        ''' </summary>
        Friend Shared Function OdbcAvailable() As Boolean

            Dim factoryAssemblyPath As String = Nothing
            Dim factory As DbProviderFactory = DynamicAssemblyLoader.GetFactory("System.Data.Odbc", factoryAssemblyPath)
            If factory Is Nothing Then
                Return False
            End If
            Return True
        End Function

        Friend Shared Function OdbcDriverList() As IList(Of String)
            Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers")
        End Function

        Friend Shared Function OdbcSystemDsnList() As IList(Of String)
            Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
        End Function

        Friend Shared Function OdbcUserDsnList() As IList(Of String)
            Return RegistryValueList("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources")
        End Function

        ''' <summary>
        ''' Returns the value names, not the data, of a key given as a full path such as
        ''' "HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources". An unknown hive, a
        ''' missing subkey or a non-Windows system yields an empty list.
        ''' </summary>
        Private Shared Function RegistryValueList(key As String) As IList(Of String)

            Dim regValueList As New List(Of String)
            If Not OperatingSystem.IsWindows() Then
                Return regValueList
            End If

            Dim registryArray() As String = key.Split("\"c)
            Dim registryKey As Microsoft.Win32.RegistryKey
            ' UCase makes the hive name match regardless of case.
            Select Case UCase(registryArray(0))
                Case "HKEY_LOCAL_MACHINE"
                    registryKey = Microsoft.Win32.Registry.LocalMachine

                Case "HKEY_CURRENT_USER"
                    registryKey = Microsoft.Win32.Registry.CurrentUser

                Case "HKEY_CLASSES_ROOT"
                    registryKey = Microsoft.Win32.Registry.ClassesRoot

                Case "HKEY_CURRENT_CONFIG"
                    registryKey = Microsoft.Win32.Registry.CurrentConfig

                Case Else
                    Return regValueList
            End Select

            For i As Integer = 1 To registryArray.Length - 1
                Dim subKey As Microsoft.Win32.RegistryKey = registryKey.OpenSubKey(registryArray(i))
                ' Each intermediate subkey is closed once its child is open. The root hive reached
                ' at i = 1 is left open, and the last key is closed in the Finally below.
                If i > 1 Then registryKey.Close()
                registryKey = subKey
                If registryKey Is Nothing Then
                    Return regValueList
                End If
            Next i
            Try
                For Each valueName As String In registryKey.GetValueNames()
                    regValueList.Add(valueName)
                Next
            Finally
                registryKey.Close()
            End Try
            Return regValueList
        End Function

    End Class

End Namespace
