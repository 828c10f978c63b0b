' The program's entry point turns the command line into a CommandLineParameters object and runs
' CanContinue, which checks the parameter counts, reports unknown options and handles the help,
' register and auto-update requests. It then dispatches the mode through FirstModes and, if no
' mode there matches, through SecondModes, after loading HTML cleaner settings and running a
' silent update check. The helper methods list providers and saved connections, print connection
' details, generate format, schema, bulk and select files for text data, delete fetched files that
' are HTML or blank, and start helper programs. Results go to the console and to
' Environment.ExitCode: 1 after help, 2 for wrong input or a deleted file, and 3 for failures or
' for a required version newer than the running assembly.
Imports Galtario.Data
Imports System.Configuration
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Imports Galtario.Data.DbCore
Imports Galtario.Helpers
Imports Galtario.RegisterProduct

Namespace Global.Galtario.gsqlcmd

''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class gsqlcmd
    ''' <summary>
    ''' Base name of the compiled help file; FindHelpFile also tries a variant made by replacing "."
    ''' with "-ru.", which gives "gsqlcmd-ru.chm".
    ''' </summary>
    Private Const HelpFileName As String = "gsqlcmd.chm"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prints one default connection string per provider that is both shown in the wizard and
    ''' installed; a server of type Unknown disables the server-type filter, so every such provider
    ''' is printed.
    ''' </summary>
    Friend Shared Sub ListProviders(server As DbServer)
        DynamicAssemblyLoader.RegisterFactories()

        For Each provider As DbProvider In DbProviders.ProviderList()
            If provider.ShowInConnectionWizard AndAlso provider.Installed Then
                If server.ServerType = DbServerType.Unknown OrElse server.ServerType = provider.ServerType Then
                    Console.WriteLine(provider.DefaultConnectionString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expands All into Local, User and App in that order; the ini set skips a file already listed
    ''' when two locations resolve to the same path, and files that do not exist are skipped without
    ''' output.
    ''' </summary>
    Friend Shared Sub ListConnections(location As CommandLineParameters.ConnectionLocations, server As DbServer)
        Dim ini As New HashSet(Of String)
        Dim list As New List(Of CommandLineParameters.ConnectionLocations)
        If location = CommandLineParameters.ConnectionLocations.All Then
            list.Add(CommandLineParameters.ConnectionLocations.Local)
            list.Add(CommandLineParameters.ConnectionLocations.User)
            list.Add(CommandLineParameters.ConnectionLocations.App)
        Else
            list.Add(location)
        End If

        Try
            For Each item In list
                Dim configFile As String
                Select Case item
                    Case CommandLineParameters.ConnectionLocations.Local
                        configFile = AppConfigHelper.GetLocalConfigurationFileName()
                    Case CommandLineParameters.ConnectionLocations.User
                        configFile = SqlExec.GetUserConfigurationFileName()
                    Case CommandLineParameters.ConnectionLocations.App
                        configFile = AppConfigHelper.GetConfigurationFileName()
                    ' Reports the location value that was asked for and stops with exit code 2,
                    ' even if earlier locations were already printed.
                    Case Else
                        Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.UnknownConfigurationName, location.ToString))
                        Environment.ExitCode = 2
                        Exit Sub
                End Select
                If IO.File.Exists(configFile) AndAlso ini.Contains(configFile) = False Then
                    ini.Add(configFile)
                    ' Passes the label "App", "User" or "Local", the last being the fallback for
                    ' any remaining value, as the first output column.
                    ListConnections((If(item = CommandLineParameters.ConnectionLocations.App, "App", If(item = CommandLineParameters.ConnectionLocations.User, "User", "Local"))), configFile, server)
                End If
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Environment.ExitCode = 3
        End Try
    End Sub

    ''' <summary>
    ''' Opens the given file as a mapped exe configuration and prints one line per connection string
    ''' that has a recorded source; because of OrElse, the provider lookup runs only when a
    ''' server-type filter is set.
    ''' </summary>
    Private Shared Sub ListConnections(locationName As String, fileName As String, server As DbServer)
        Dim cm As ConnectionStringsSection = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap() With {.ExeConfigFilename = fileName}, ConfigurationUserLevel.None).ConnectionStrings
        If cm IsNot Nothing Then
            Dim css As ConnectionStringSettingsCollection = cm.ConnectionStrings
            For Each connection As ConnectionStringSettings In css
                If String.IsNullOrEmpty(connection.ElementInformation.Source) = False AndAlso
                        (server.ServerType = DbServerType.Unknown OrElse DbProviders.GetProvider(connection.ProviderName, connection.ConnectionString).ServerType = server.ServerType) Then
                    ' The {0,-15} format left-aligns the label in 15 characters, so "User" is
                    ' followed by 11 spaces before the name.
                    Console.WriteLine("{0,-15} {1}", locationName, connection.Name)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resolves a connection name into a provider and connection string, loads them into a
    ''' DbObjectConnection, and then prints either one named property (when parameter is given) or a
    ''' labeled summary.
    ''' </summary>
    Friend Shared Sub ShowConnection(connectionName As String, parameter As String)
        Dim provider As DbProvider = Nothing
        Dim connString As String = Nothing
        SqlExec.ParseConnectionString(connectionName, provider, connString, True)

        ' A name that does not resolve to a known provider stops here with exit code 2, before any
        ' connection object is built.
        If provider.ProviderType = DbProviderType.Unknown Then
            Console.WriteLine("Provider: Unknown")
            Environment.ExitCode = 2
            Exit Sub
        End If

        Dim oc As New DbObjectConnection
        oc.SetConnectionString(provider.ProviderName, connString)
        Dim server As DbServer = provider.Server
        Dim authentication As DbObjectConnection.AuthenticationType

        ' The property name is matched case-insensitively and only the bare value is printed,
        ' without a label; an unknown name prints the UnknownConfigurationName message and sets
        ' exit code 2.
        If String.IsNullOrEmpty(parameter) = False Then
            Select Case parameter.ToLowerInvariant
                Case "provider"
                    Console.WriteLine(oc.Provider.ProviderID)
                Case "defaultconnectionstring"
                    Console.WriteLine(oc.Provider.DefaultConnectionString)
                Case "connectionstring"
                    Console.WriteLine(oc.ConnectionString)
                Case "servertype"
                    Console.WriteLine(oc.Provider.Server.ServerTypeName)
                Case "server"
                    Console.WriteLine(oc.Server)
                Case "database"
                    Console.WriteLine(oc.Database)
                Case "filename"
                    Console.WriteLine(oc.FileName)
                Case "authentication"
                    authentication = oc.Authentication
                    Console.WriteLine(authentication.ToString)
                Case "username"
                    Console.WriteLine(oc.UserName)
                Case "password"
                    Console.WriteLine(oc.Password)
                Case Else
                    Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.UnknownConfigurationName, parameter))
                    Environment.ExitCode = 2
            End Select
            Exit Sub
        End If

        ' In the summary, Server is printed whenever the server type supports it, even if empty,
        ' while Database, Filename, Username and Password need both support and a non-empty value.
        Console.WriteLine("Connection:     {0}", connectionName)

        If server.IsServerSupported Then Console.WriteLine("Server:         {0}", oc.Server)
        If server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(oc.Database) = False Then Console.WriteLine("Database:       {0}", oc.Database)
        If server.IsFileNameSupported AndAlso String.IsNullOrEmpty(oc.FileName) = False Then Console.WriteLine("Filename:       {0}", oc.FileName)

        authentication = oc.Authentication
        ' Only the three listed authentication types print a line; any other value prints nothing
        ' here.
        Select Case authentication
            Case DbObjectConnection.AuthenticationType.WindowsAuthentication
                Console.WriteLine("Authentication: {0}", "Windows")
            Case DbObjectConnection.AuthenticationType.ActiveDirectoryIntegrated
                Console.WriteLine("Authentication: {0}", "Active Directory Integrated")
            Case DbObjectConnection.AuthenticationType.ActiveDirectoryPassword
                Console.WriteLine("Authentication: {0}", "Active Directory Password")
        End Select

        If server.IsUserNameSupported AndAlso String.IsNullOrEmpty(oc.UserName) = False Then Console.WriteLine("Username:       {0}", oc.UserName)
        If server.IsPasswordSupported AndAlso String.IsNullOrEmpty(oc.Password) = False Then Console.WriteLine("Password:       {0}", oc.Password)
    End Sub

    Private Shared Sub CheckVersion(ver As String)
        If String.IsNullOrEmpty(ver) Then
            Console.WriteLine(RegConfiguration.GetVersionLabel)
            Exit Sub
        End If

        Dim parsedVersion As Version = Nothing
        If Version.TryParse(ver, parsedVersion) = False Then
            Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.IncorrectVersion, ver))
            Environment.ExitCode = 2
            Exit Sub
        End If

        If parsedVersion > Assembly.GetExecutingAssembly.GetName.Version Then
            Environment.ExitCode = 3
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' The second parameter is either a millisecond count or a time or date-time to wait until;
    ''' input that parses as neither leaves ms at 0, so nothing happens.
    ''' </summary>
    Private Shared Sub Sleep(p As CommandLineParameters)
        Dim ms As Integer
        If Integer.TryParse(p(2), NumberStyles.Integer, CultureInfo.InvariantCulture, ms) = False Then
            Dim date1 As Date
            ' NoCurrentDateDefault makes a time-only value come back on Date.MinValue, and that
            ' case is moved to today, so "10:00:30" entered at 10:00:00 gives 30000 ms; a time
            ' already past gives a negative value and no wait.
            If Date.TryParse(p(2), CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, date1) Then
                If date1.Date = Date.MinValue Then
                    date1 = Date.Now.Date.Add(date1.TimeOfDay)
                End If
                ' CInt throws OverflowException for waits longer than Int32.MaxValue milliseconds
                ' (about 24.8 days), which Main reports with exit code 3.
                ms = CInt((date1 - Date.Now).TotalMilliseconds)
            End If
        End If
        ' Waits shorter than 50 ms are skipped, and window settings are applied only when a real
        ' wait follows.
        If ms >= 50 Then
            p.ApplyWindowSettings()
            Thread.Sleep(ms)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when cleaning is requested and writes into the shared static HtmlCleaner settings,
    ''' so it must run before SecondModes. Each option prefers the command-line value and falls back
    ''' to the application configuration; empty values leave the cleaner's current setting
    ''' unchanged.
    ''' </summary>
    Friend Shared Sub LoadHtmlCleanerSettings(p As CommandLineParameters)
        If p.CleanHtml OrElse p.Mode = CommandLineParameters.Modes.CleanHtml Then
            Dim config As AppConfig = AppConfigHelper.OpenExeConfiguration()
            ' If() returns the command-line value unless it is Nothing; CutComments falls back to
            ' False, while CutScripts and CutStyles may stay Nothing when neither source sets
            ' them.
            Converters.Parsers.HtmlCleaner.CutComments = If(p.CutComments, AppConfigHelper.GetAppSettingsBoolean(config, "CutComments", False))
            Converters.Parsers.HtmlCleaner.CutScripts = If(p.CutScripts, AppConfigHelper.GetAppSettingsNullableBoolean(config, "CutScripts", Nothing))
            Converters.Parsers.HtmlCleaner.CutStyles = If(p.CutStyles, AppConfigHelper.GetAppSettingsNullableBoolean(config, "CutStyles", Nothing))

            ' SingleTags and NewLineTags come only from the configuration file and have no
            ' command-line counterpart.
            Dim appSetting As String = AppConfigHelper.GetAppSettingsString(config, "SingleTags", Nothing)
            If String.IsNullOrEmpty(appSetting) = False Then
                Converters.Parsers.HtmlCleaner.SetSingleTags(appSetting)
            End If
            appSetting = AppConfigHelper.GetAppSettingsString(config, "NewLineTags", Nothing)
            If String.IsNullOrEmpty(appSetting) = False Then
                Converters.Parsers.HtmlCleaner.SetNewLineTags(appSetting)
            End If

            If String.IsNullOrEmpty(p.AutoCorrectedTags) = False Then
                Converters.Parsers.HtmlCleaner.SetAutoCorrectedTags(p.AutoCorrectedTags)
            Else
                appSetting = AppConfigHelper.GetAppSettingsString(config, "AutoCorrectedTags", Nothing)
                If String.IsNullOrEmpty(appSetting) = False Then
                    Converters.Parsers.HtmlCleaner.SetAutoCorrectedTags(appSetting)
                End If
            End If

            If String.IsNullOrEmpty(p.CutTags) = False Then
                Converters.Parsers.HtmlCleaner.SetCutTags(p.CutTags)
            Else
                appSetting = AppConfigHelper.GetAppSettingsString(config, "CutTags", Nothing)
                If String.IsNullOrEmpty(appSetting) = False Then
                    Converters.Parsers.HtmlCleaner.SetCutTags(appSetting)
                End If
            End If

            If String.IsNullOrEmpty(p.CutAttributes) = False Then
                Converters.Parsers.HtmlCleaner.SetCutAttributes(p.CutAttributes)
            Else
                appSetting = AppConfigHelper.GetAppSettingsString(config, "CutAttributes", Nothing)
                If String.IsNullOrEmpty(appSetting) = False Then
                    Converters.Parsers.HtmlCleaner.SetCutAttributes(appSetting)
                End If
            End If

            If String.IsNullOrEmpty(p.CutIDs) = False Then
                Converters.Parsers.HtmlCleaner.SetCutIDs(p.CutIDs)
            Else
                appSetting = AppConfigHelper.GetAppSettingsString(config, "CutIDs", Nothing)
                If String.IsNullOrEmpty(appSetting) = False Then
                    Converters.Parsers.HtmlCleaner.SetCutIDs(appSetting)
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Passes the configuration path in quotes; the Replace is case-sensitive, so only an exact
    ''' ".EXE" becomes ".exe", as in "APP.EXE.config" to "APP.exe.config".
    ''' </summary>
    Friend Shared Sub StartConnectionManager(configFileName As String)
        Dim programPath As String = GetConnectionManagerFileName()
        Dim parameter As String = String.Format(CultureInfo.InvariantCulture, """{0}""", configFileName.Replace(".EXE", ".exe"))
        CommandLine.StartProcess(programPath, parameter)
    End Sub


    ''' <summary>
    ''' Looks for the connection manager beside the running assembly and picks the name ending in
    ''' "32.exe" when the assembly's own path ends in "32.exe" (ignoring case).
    ''' </summary>
    Friend Shared Function GetConnectionManagerFileName() As String
        Dim location As String = Assembly.GetExecutingAssembly.Location
        Return Path.Combine(Path.GetDirectoryName(location), "gConnectionManager" & If(location.EndsWith("32.exe", StringComparison.OrdinalIgnoreCase), "32.exe", ".exe"))
    End Function

    ''' <summary>
    ''' Reads each file matched by the mask in full and deletes it if "!doctype" or "&lt;html"
    ''' appears anywhere in it, ignoring case; each deletion sets exit code 2 so a calling script
    ''' can tell that something was removed.
    ''' </summary>
    Friend Shared Sub DeleteIfHtml(fileMask As String)
        Dim s As String
        For Each fileName In CmdTaskReader.GetFileList(fileMask)
            s = File.ReadAllText(fileName, System.Text.Encoding.Default)
            If s.IndexOf("!doctype", System.StringComparison.OrdinalIgnoreCase) >= 0 OrElse s.IndexOf("<html", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                File.Delete(fileName)
                Environment.ExitCode = 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty files are deleted without being read; files under &amp;H64 (100) bytes are read and
    ''' deleted if they hold only whitespace, and larger files are kept, so a file of 200 spaces
    ''' survives.
    ''' </summary>
    Friend Shared Sub DeleteIfEmpty(fileMask As String)
        For Each fileName In CmdTaskReader.GetFileList(fileMask)
            Dim length As Long = New FileInfo(fileName).Length
            If length = 0 OrElse (length < &H64 AndAlso String.IsNullOrEmpty(File.ReadAllText(fileName).Trim)) Then
                File.Delete(fileName)
                Environment.ExitCode = 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' From data.csv it makes data.fmt (only if the format file does not exist yet), data.ini and
    ''' data.create.sql, plus the select variants of the bulk and ace scripts when MsSql is set, and
    ''' the insert variants when a table is also given. The format file comes first because every
    ''' later step reads p.FormatFile.
    ''' </summary>
    Friend Shared Sub MakeFmtPlus(ByVal p As CommandLineParameters)
        If String.IsNullOrEmpty(p.FormatFile) Then p.FormatFile = Path.ChangeExtension(p.Input, ".fmt")
        If File.Exists(p.FormatFile) = False Then MakeFmt(p.Input, p.FormatFile, p)
        MakeIni(p.Input, Path.ChangeExtension(p.Input, ".ini"), p)
        MakeCreate.Make(p.Input, Path.ChangeExtension(p.Input, ".create.sql"), p)
        If p.MsSql Then
            MakeBulk(p.Input, Path.ChangeExtension(p.Input, ".select.bulk.sql"), p, Nothing)
            MakeAce(p.Input, Path.ChangeExtension(p.Input, ".select.ace.sql"), p, Nothing)
            If String.IsNullOrEmpty(p.Table) = False Then
                ' A table name switches the bulk and ace generators from the select form (table
                ' Nothing) to the insert form.
                MakeBulk(p.Input, Path.ChangeExtension(p.Input, ".insert.bulk.sql"), p, p.Table)
                MakeAce(p.Input, Path.ChangeExtension(p.Input, ".insert.ace.sql"), p, p.Table)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other generators, this one reads the input text itself with InputEncoding and
    ''' passes the text rather than the path to the format builder.
    ''' </summary>
    Friend Shared Sub MakeFmt(input As String, output As String, p As CommandLineParameters)
        Dim s As String = Converters.Parsers.FormatFiles.MakeFmt(CommandLine.ReadAllText(input, p.InputEncoding), p.ParserParameters, p.NameCase)
        CommandLine.WriteAllText(output, s, p.OutputEncoding)
    End Sub

    Friend Shared Sub MakeIni(input As String, output As String, p As CommandLineParameters)
        Converters.Parsers.FormatFiles.UpdateSchemaIni(input, p.FormatFile, output, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, True)
    End Sub

    Friend Shared Sub MakeBulk(input As String, output As String, p As CommandLineParameters, table As String)
        Dim s As String = Converters.Parsers.FormatFiles.MakeBulk(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.InsertIdentity, p.Relative)
        CommandLine.WriteAllText(output, s, p.OutputEncoding)
    End Sub

    Friend Shared Sub MakeAce(input As String, output As String, p As CommandLineParameters, table As String)
        Dim s As String = Converters.Parsers.FormatFiles.MakeAce(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.InsertIdentity)
        CommandLine.WriteAllText(output, s, p.OutputEncoding)
    End Sub

    Friend Shared Sub MakeSelect(input As String, output As String, p As CommandLineParameters, table As String)
        Dim s As String = Converters.Parsers.FormatFiles.MakeSelect(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.UsersQuoteChar)
        CommandLine.WriteAllText(output, s, p.OutputEncoding)
    End Sub

    Private Shared Sub OpenRegFile()
    End Sub

    ''' <summary>
    ''' The wizard's file name comes from resources and is looked up in the program folder; if it is
    ''' missing, the user is told and the exit code is 3.
    ''' </summary>
    Private Shared Sub RegisterProduct()
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), My.Resources.RegisterProductWizard)
        If String.IsNullOrEmpty(fileName) OrElse File.Exists(fileName) = False Then
            Console.WriteLine(My.Resources.RegisterProductWizardNotFound)
            Environment.ExitCode = 3
            Exit Sub
        End If
        CommandLine.StartProcess(fileName, Nothing)
    End Sub

    ''' <summary>
    ''' Update options are read from the registry key obtained by replacing "\Registration" with
    ''' "\AutoUpdate" in the user key name. Silent mode starts a check only when one is due, while
    ''' the explicit AutoUpdate mode always launches the updater.
    ''' </summary>
    Private Shared Sub CheckUpdates(silent As Boolean)
        Dim config As RegConfiguration = RegFunctions.Configuration
        AutoUpdateOptions.LoadOptions(RegRegistry.UserKeyName.Replace("\Registration", "\AutoUpdate"))
        If silent Then
            If AutoUpdateOptions.CheckUpdatesRequired Then
                AutoUpdateOptions.StartCheckUpdates()
            End If
        Else
            AutoUpdateOptions.StartExecutable()
        End If
    End Sub

    ''' <summary>
    ''' The bitness reflects the current process, not the operating system.
    ''' </summary>
    Private Shared Function GetVersion() As String
        Return RegFunctions.Configuration.GetVersionEditionLabel & " " & If(Environment.Is64BitProcess, "64-bit", "32-bit")
    End Function

    ''' <summary>
    ''' Level 1 prints short help, level 2 full help and any other value the default text; each
    ''' resource gets the version string as its {0}.
    ''' </summary>
    Private Shared Sub ShowHelp(level As Integer)
        OpenRegFile()
        RegFunctions.Configuration.SetInstallVersion()
        Select Case level
            Case 1
                Console.WriteLine(My.Resources.HelpShort, GetVersion())
            Case 2
                Console.WriteLine(My.Resources.Help, GetVersion())
            Case Else
                Console.WriteLine(My.Resources.HelpDefault, GetVersion())
        End Select
        If RegFunctions.Configuration.IsCodeOk = False AndAlso RegFunctions.Configuration.IsTrialAvaliable Then
            Console.WriteLine()
            Console.WriteLine(My.Resources.UnregisteredVersionActivateTrial)
        End If
        ' Waits for a key only when output goes to a console, so piped or redirected runs never
        ' block here.
        If Console.IsOutputRedirected = False Then
            Console.WriteLine()
            Console.WriteLine(My.Resources.PressAnyKeyToQuit)
            Console.ReadKey(True)
        End If
    End Sub

    ''' <summary>
    ''' Search order: the "-ru" variant in the program folder, the plain name there, then the same
    ''' two names in its "help" subfolder. The last candidate is returned even if it does not exist,
    ''' so callers must check for the file.
    ''' </summary>
    Private Shared Function FindHelpFile() As String
        Dim folder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Dim fileName As String = Path.Combine(folder, HelpFileName.Replace(".", "-ru."))
        If Not File.Exists(fileName) Then
            fileName = Path.Combine(folder, HelpFileName)
        End If
        If Not File.Exists(fileName) Then
            folder = folder & "\help"
            fileName = Path.Combine(folder, HelpFileName.Replace(".", "-ru."))
            If Not File.Exists(fileName) Then
                fileName = Path.Combine(folder, HelpFileName)
            End If
        End If
        Return fileName
    End Function

    Private Shared Sub ShowChmHelp()
        Dim fileName As String = FindHelpFile()
        If File.Exists(fileName) Then
            CommandLine.StartProcess(fileName, Nothing)
        Else
            Console.WriteLine("gsqlcmd.chm not found")
        End If
    End Sub

    ''' <summary>
    ''' Opens the help page through the shell; any failure to start it is swallowed, leaving the
    ''' exit code as CanContinue sets it.
    ''' </summary>
    Private Shared Sub ShowOnlineHelp()
        Dim helpFile As String = FindHelpFile()
        Dim link As String = "https://www.dbtools.example/gsqlcmd_help"
        If helpFile.IndexOf("-ru.") > 0 Then
            link = link.Replace("com", "ru")
        End If
        Try
            Process.Start(New ProcessStartInfo(link) With {.UseShellExecute = True})
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Count and unknown-option errors are collected together, so every problem is printed before
    ''' the single check on ExitCode. Help, Register and AutoUpdate are then handled here and return
    ''' False so Main stops, and an unactivated copy tries AutoActivate before True is returned.
    ''' </summary>
    Private Shared Function CanContinue(parameters As CommandLineParameters) As Boolean
        If parameters.Count < parameters.MinParameterCount Then
            Console.WriteLine(My.Resources.NotEnoughParameters)
            Environment.ExitCode = 2
        ElseIf parameters.MaxParameterCount > 0 Then
            ' Each surplus parameter is reported with its 1-based position i and the value stored
            ' at index i - 1.
            For i As Integer = parameters.MaxParameterCount + 1 To parameters.Count
                Console.WriteLine(My.Resources.ParameterIsNotAllowed, i, parameters(i - 1))
                Environment.ExitCode = 2
            Next
        End If

        For Each unknownOption As String In parameters.UnknownOptions
            ' A "?" or "help" option shows short help and returns at once with exit code 1,
            ' replacing any code 2 already set.
            If unknownOption = "?" OrElse String.Equals(unknownOption, "help", StringComparison.OrdinalIgnoreCase) Then
                gsqlcmd.ShowHelp(1)
                Environment.ExitCode = 1
                Return False
            Else
                Console.WriteLine(My.Resources.UnknownOption, unknownOption)
                Environment.ExitCode = 2
            End If
        Next

        If Environment.ExitCode <> 0 Then
            Return False
        End If

        ' A count of 1 means no arguments beyond the program path, which shows the default help.
        If parameters.Count = 1 Then
            gsqlcmd.ShowHelp(0)
            Environment.ExitCode = 1
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.Help Then
            If String.Equals(parameters(2), "chm", StringComparison.OrdinalIgnoreCase) Then
                ShowChmHelp()
            ElseIf String.Equals(parameters(2), "online", StringComparison.OrdinalIgnoreCase) Then
                ShowOnlineHelp()
            Else
                ShowHelp(2)
            End If
            Environment.ExitCode = 1
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.Unknown Then
            Console.WriteLine(My.Resources.UnknownMode, parameters(1))
            Environment.ExitCode = 2
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.Register Then
            RegisterProduct()
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.AutoUpdate Then
            CheckUpdates(False)
            Return False
        End If

        If RegFunctions.Configuration.IsCodeOk = False Then
            RegFunctions.Configuration.AutoActivate()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles modes that need neither the HTML cleaner settings nor the silent update check; it
    ''' returns False for any other mode so that Main goes on to SecondModes.
    ''' </summary>
    Private Shared Function FirstModes(p As CommandLineParameters) As Boolean
        Select Case p.Mode
            ' The two optional arguments are each either an existing file or a format: the first
            ' existing file supplies its last write time and the other argument the format. "stamp
            ' file yyyy" and "stamp yyyy file" both print the file's year, and a first argument
            ' that is not an existing file is always treated as a format.
            Case CommandLineParameters.Modes.Stamp
                Dim d As DateTime = Date.Now
                Dim format As String = "yyyyMMdd-HHmmss"
                Dim fileOrFormat1 As String = p(2)
                Dim fileOrFormat2 As String = p(3)
                If String.IsNullOrEmpty(fileOrFormat1) = False Then
                    If File.Exists(fileOrFormat1) Then
                        d = File.GetLastWriteTime(fileOrFormat1)
                        If String.IsNullOrEmpty(fileOrFormat2) = False Then
                            format = fileOrFormat2
                        End If
                    Else
                        format = fileOrFormat1
                        If String.IsNullOrEmpty(fileOrFormat2) = False AndAlso File.Exists(fileOrFormat2) Then
                            d = File.GetLastWriteTime(fileOrFormat2)
                        End If
                    End If
                End If
                ' Formats with the invariant culture, so the default pattern always yields 15
                ' characters: eight date digits, a hyphen and six time digits.
                Console.WriteLine(d.ToString(format, CultureInfo.InvariantCulture))
            Case CommandLineParameters.Modes.Version
                CheckVersion(p(2))
            Case CommandLineParameters.Modes.ShowWindow
                CommandLineParameters.DoShowWindow()
            Case CommandLineParameters.Modes.HideWindow
                CommandLineParameters.DoHideWindow()
            Case CommandLineParameters.Modes.MinimizeWindow
                CommandLineParameters.DoMinimizeWindow()
            Case CommandLineParameters.Modes.RestoreWindow
                CommandLineParameters.DoRestoreWindow()
            Case CommandLineParameters.Modes.Sleep
                Sleep(p)
            Case CommandLineParameters.Modes.Exec, CommandLineParameters.Modes.ExecFile
                OpenRegFile()
                p.AllowUnlimitedRows()
                SqlExec.Exec(p)
                p.ExecOpenOutput()
            Case Else
                Return False
        End Select
        Return True
    End Function


    ''' <summary>
    ''' Each matched mode ends with p.ExecOpenOutput, while an unmatched mode returns False without
    ''' it; Main does not use the result.
    ''' </summary>
    Private Shared Function SecondModes(p As CommandLineParameters) As Boolean
        OpenRegFile()
        Select Case p.Mode
            Case CommandLineParameters.Modes.Download
                Convert.Download(p)
            Case CommandLineParameters.Modes.Convert
                Convert.ConvertData(p)
            Case CommandLineParameters.Modes.Import, CommandLineParameters.Modes.Make
                Make.MakeCommands(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.GetSchema
                p.AllowUnlimitedRows()
                SqlExec.GetSchema(p)
            Case CommandLineParameters.Modes.EditConnections
                ' Only User and App are mapped explicitly; any other location, All included, opens
                ' the local configuration file.
                Select Case p.Location
                    Case CommandLineParameters.ConnectionLocations.User
                        StartConnectionManager(SqlExec.GetUserConfigurationFileName())
                    Case CommandLineParameters.ConnectionLocations.App
                        StartConnectionManager(AppConfigHelper.GetConfigurationFileName())
                    Case Else
                        StartConnectionManager(AppConfigHelper.GetLocalConfigurationFileName())
                End Select
            Case CommandLineParameters.Modes.ShowConnections
                Dim location As CommandLineParameters.ConnectionLocations = p.Location
                ListConnections(location, p.Server)
            Case CommandLineParameters.Modes.ShowProviders
                ListProviders(p.Server)
            Case CommandLineParameters.Modes.ShowConnection
                ' The third parameter is the optional property name that ShowConnection prints on
                ' its own.
                ShowConnection(p.ConnectionName, p(3))
            Case CommandLineParameters.Modes.CreateDatabase
                SqlExec.CreateDatabase(p)
            Case CommandLineParameters.Modes.MakeCreate
                MakeCreate.Make(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.MakeFmt
                MakeFmt(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.MakeIni
                MakeIni(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.MakeBulk
                MakeBulk(p.Input, p.Output, p, p.Table)
            Case CommandLineParameters.Modes.MakeSelect
                MakeSelect(p.Input, p.Output, p, p.Table)
            Case CommandLineParameters.Modes.MakeAce
                MakeAce(p.Input, p.Output, p, p.Table)
            Case CommandLineParameters.Modes.MakeFmtPlus
                MakeFmtPlus(p)
            Case CommandLineParameters.Modes.MakeTableSelect
                Make.MakeTableSelect(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.GetAuthCode
                GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.GetAuthCode)
            Case CommandLineParameters.Modes.GetToken
                GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.GetToken)
            Case CommandLineParameters.Modes.RefreshToken
                GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.RefreshToken)
            Case CommandLineParameters.Modes.RevokeToken
                GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.RevokeToken)
            Case CommandLineParameters.Modes.ShowRoots
                Convert.ShowRoots(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.CleanHtml
                Convert.CleanHtml(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.ShowHtmlTables
                Convert.ShowHtmlTables(p.Input, p.Output, p)
            Case CommandLineParameters.Modes.DelIfHtml
                ' The mask is expanded by CmdTaskReader.GetFileList, so one call can check many
                ' files.
                DeleteIfHtml(p.FileNameParameter(2))
            Case CommandLineParameters.Modes.DelIfEmpty
                DeleteIfEmpty(p.FileNameParameter(2))
            Case Else
                Return False
        End Select
        p.ExecOpenOutput()
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the command line as "&gt; name args" using the program name without extension.
    ''' Arguments containing a space are quoted with inner quotes doubled, so exec and select 1 give
    ''' &gt; gsqlcmd exec "select 1"; AppendLine plus WriteLine leaves a blank line after it.
    ''' </summary>
    Private Shared Sub Echo()
        Dim args() As String = Environment.GetCommandLineArgs
        Dim sb As New Text.StringBuilder("> ")
        sb.Append(Path.GetFileNameWithoutExtension(args(0)))
        For i As Integer = 1 To args.Length - 1
            sb.Append(" "c)
            If args(i).IndexOfAny({" "c}) >= 0 Then
                sb.Append(""""c)
                sb.Append(args(i).Replace("""", """"""))
                sb.Append(""""c)
            Else
                sb.Append(args(i))
            End If
        Next
        sb.AppendLine()
        Console.WriteLine(sb.ToString)
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Dim parameters As CommandLineParameters = Nothing
        Try
            ' The code pages that -InputCodePage names come from this provider on .NET.
            Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
            Dim args() As String = Environment.GetCommandLineArgs
            parameters = New CommandLineParameters(args)

            If parameters.Echo Then
                Echo()
            End If

            If CanContinue(parameters) = False Then
                Exit Sub
            End If

            ' These provider switches are set after validation and before any mode runs, so every
            ' mode sees the same provider settings.
            DynamicAssemblyLoader.HideSQLiteMessage = True
            DbProviders.ShowSqlClient = True
            DbProviders.ShowSnowflake = True
            DbProviders.ShowDBF = True
            DbProviders.ShowExcel = True

            ' In ExecDefault mode, a first argument that starts with "SELECT " and contains " FROM
            ' " after position 0 is rerouted to Convert, and UnshiftParameters moves the
            ' parameters to the positions Convert expects.
            If parameters.Mode = CommandLineParameters.Modes.ExecDefault AndAlso
                    parameters(1).StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) AndAlso parameters(1).IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) > 0 Then
                parameters.Mode = CommandLineParameters.Modes.Convert
                parameters.UnshiftParameters()
            End If

            ' A True result means FirstModes ran the mode, so neither the cleaner settings nor the
            ' update check are needed.
            If FirstModes(parameters) Then
                Exit Sub
            End If

            LoadHtmlCleanerSettings(parameters)

            ' Because FirstModes has already returned for Exec, Sleep, Stamp and the window modes,
            ' only SecondModes modes trigger the silent update check.
            CheckUpdates(True)

            SecondModes(parameters)

            Exit Sub
        Catch ex As Exception
            If parameters IsNot Nothing Then
                parameters.RestoreWindowSettings()
            End If
            Environment.ExitCode = 3
            If TypeOf ex Is ArgumentNullException AndAlso ex.Message.Contains(My.Resources.TableRequired) Then
                Console.WriteLine(My.Resources.TableRequired)
            ElseIf TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            ElseIf ex.InnerException IsNot Nothing AndAlso ex.Message <> ex.InnerException.Message Then
                Console.WriteLine(ex.InnerException.Message & Environment.NewLine & ex.Message)
            Else
                Console.WriteLine(ex.Message)
            End If
        Finally
            ' Runs on every exit, including the early Exit Sub paths, so window changes made by
            ' Sleep are undone; under a debugger it also waits for a key so the console stays
            ' open.
            Trace.Flush()
            If parameters IsNot Nothing Then
                parameters.RestoreWindowSettings()
            End If
            If Debugger.IsAttached Then
                Console.ReadKey(True)
            End If
        End Try
    End Sub

End Class

End Namespace
